Option Strict On
Imports System.Runtime.InteropServices
''' <summary>
''' These are the P/Invoke entry points into cancomm.dll. Most return a Short status.
''' SetLastError lets Marshal.GetLastWin32Error be read right after a call. LPArray passes a
''' pointer to the managed array with no length, so the tx, rx and confirmation buffers must be
''' at least as large as the native code reads or writes.
''' </summary>
Class CANCOMM
    '** constant taken from CANCOMM.H
    '** constants for the initialization
    'board types
    Public Const COP_k_BAUD_CIA As Integer = 0
    ''' <summary>
    ''' The values come from the native header and must match it. Changing a number changes what
    ''' the driver receives.
    ''' </summary>
    Public Const COP_k_BAUD_STZP As Integer = 1

    'baudrate table
    Public Const COP_k_1000_KB As Integer = 0
    ''' <summary>
    ''' The baudrate codes are table positions, not rates: 1000 kbit/s is 0 and 10 kbit/s is 8,
    ''' so 250 kbit/s is passed as 3.
    ''' </summary>
    Public Const COP_k_800_KB As Integer = 1
    Public Const COP_k_500_KB As Integer = 2
    Public Const COP_k_250_KB As Integer = 3
    Public Const COP_k_125_KB As Integer = 4
    Public Const COP_k_100_KB As Integer = 5
    Public Const COP_k_50_KB As Integer = 6
    Public Const COP_k_20_KB As Integer = 7
    Public Const COP_k_10_KB As Integer = 8

    '* API definitions
    'initialization and configuration
    'call to library DLL function <QD_InitBoard>
    '(output; board handle), (input; board type), (input; board base address), (input; irq number), (input; with or without opload)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_InitBoard(ByRef boardhdl As UInt16, ByVal board_type As UInt16, _
                                          ByVal base_address As UInt16, ByVal irq_num As Byte, ByVal o_download As Byte) As Short
    End Function

    'call to library DLL function <QD_ReleaseBoard>
    '(input; board handle)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Sub QD_ReleaseBoard(ByVal boardhdl As UInt16)
    End Sub

    '(input; board handle), (input; baudrate table), (input; baudrate)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_InitInterface(ByVal boardhdl As UInt16, ByVal baudtable As Byte, ByVal baudrate As Byte) As Short
    End Function

    '(input; board handle), (input; node number), (input; profile type), (input; device type), (input; guardtime), (input; lifetime factor)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_AddNode(ByVal boardhdl As UInt16, ByVal node_no As Byte, ByVal profil As UInt16, ByVal dev_type As UInt16, _
                                        ByVal guardtime As UInt16, ByVal lifetime As UInt16) As Short
    End Function

    '(input; board handle), (input; node number)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_SearchNode(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function

    '(input; board handle), (input; node number)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_DeleteNode(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function

    '(input; board handle), (input; node number)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_SetOperational(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function

    '(input; board handle), (input; node number)
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_SetPreOperational(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function

    '* service data object
    '(input; board handle), (input; node number), (input; sdo slot number), (input; object index), (input; object subindex), (input; number of bytes of txdata),
    '(input; transmission data), (output; sdo confirmation data)

    'called by this Qd_WriteSDO routine
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_WriteSDO(ByVal boardhdl As UInt16, ByVal node_no As Integer, ByVal sdo_no As Byte, ByVal idx As UInt16, _
                                         ByVal subidx As UInt16, ByVal txlen As UInt16, <MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> ByVal p_txdata() As Byte, <MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Short
    End Function
    '(input; board handle), (input; node number), (input; sdo slot number), (input; object index), (input; object subindex), 
    '(output; number of received databytes), (output; ptr to address for received data), (output; sdo confirmation data)

    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_ReadSDO(ByVal boardhdl As UInt16, ByVal node_no As Byte, ByVal sdo_no As Byte, ByVal idx As UInt16, _
                                        ByVal subidx As UInt16, ByRef p_rxlen As UInt16, <MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> ByVal p_rxdat() As Byte, <MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Short
    End Function

    ''' <summary>
    ''' This takes no board handle. The unit of the returned Double is set by the driver.
    ''' </summary>
    <DllImport("cancomm.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function QD_TimeStamp() As Double
    End Function
End Class
