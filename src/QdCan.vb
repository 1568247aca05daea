' Wraps a CAN board driver behind one shared object that reads and writes CANopen SDO entries on
' numbered nodes, converting between raw byte buffers and typed .NET values. Callers get the
' object through Instance, which tries to open the board once. If that fails, or the driver DLL is
' missing, Instance substitutes a nested simulating subclass whose bus calls succeed without
' traffic. Each read or write first registers its node through AddNode, then loops up to
' numAttempts times around the driver call; ErrorString both decides whether to retry and builds
' the text of the CANException thrown after the last attempt. Outgoing values pass through
' DataToByteArray and incoming buffers through ByteArrayToData, which GetValueFromDomain reuses to
' pull single fields out of a larger domain, while the ConvertDomain helpers map a whole buffer
' onto a structure or array.
Imports System.Runtime.InteropServices
Imports System.Text


''' <summary>
''' Instances are obtained through the shared Instance function rather than by callers constructing
''' their own, so every caller shares one board handle and one record of registered nodes.
''' </summary>
<System.CLSCompliant(True)>
Friend Class QdCan
    Private i As Integer
    ''' <summary>
    ''' Passed as the board argument to every CANCOMM call made by this class.
    ''' </summary>
    Public BrdHandle As Short
    ''' <summary>
    ''' Passed as the same fixed argument to every SDO read and write.
    ''' </summary>
    Private Const CC_SDO_Num As Byte = 1
    Private Shared ThisInstance As QdCan
    ''' <summary>
    ''' Indexed by node ID, with valid indices 0 through 32. Any other ID makes AddNode throw
    ''' IndexOutOfRangeException before any bus call is made.
    ''' </summary>
    Private NodeAdded(32) As Boolean

    ''' <summary>
    ''' Optional callback run before and after every SDO transfer attempt, so a caller can keep
    ''' other work going during slow transfers; when Nothing, it is skipped.
    ''' </summary>
    Public MyDoEventsMethod As MyDoEventsDelegate = Nothing

    ''' <summary>
    ''' Set only by the SimulatingQDCan constructor, so it is True exactly when Instance fell back
    ''' to simulation.
    ''' </summary>
    Private iIsSimulating As Boolean = False

    ''' <summary>
    ''' Used for STR values in both directions: decoding in ByteArrayToData and encoding in
    ''' DataToByteArray.
    ''' </summary>
    Private UTF8Enc As New UTF8Encoding()


    Public Sub New()
    End Sub

    Public Property printErrors As Boolean = True

    Public ReadOnly Property IsSimulating As Boolean
        Get
            Return iIsSimulating
        End Get
    End Property

    ''' <summary>
    ''' Use QdCan.Instance to get current single instance
    ''' </summary>
    ''' <returns>Current instance if already exists, else create new instance</returns>
    Public Shared Function Instance() As QdCan
        ' Lazy creation means the board is opened on the first call only; later calls return the
        ' same object, whether real or simulating.
        If ThisInstance Is Nothing Then
            ThisInstance = New QdCan
            If ThisInstance.InitializeCan() = False Then
                ' The simulating object's constructor never calls InitializeCan, so no further
                ' board access is attempted once the fallback is chosen.
                ThisInstance = New SimulatingQDCan
            End If
        End If

        Return ThisInstance
    End Function

    Protected Function InitializeCan() As Boolean
        Dim retVal As Short
        Try
            ' A zero return from the board initialisation is the only path to True; a nonzero code
            ' or a missing driver DLL both yield False, and Instance then switches to simulation.
            retVal = CANCOMM.QD_InitBoard(BrdHandle, 0, 0, 0, 0)

            If retVal = 0 Then
                ' The interface is configured at a fixed CiA bit rate of 1000 kbit/s right after
                ' the board opens.
                CANCOMM.QD_InitInterface(BrdHandle, CANCOMM.COP_k_BAUD_CIA, CANCOMM.COP_k_1000_KB)
                Return True
            End If

            Return False
        Catch ex As DllNotFoundException
            Return False
        End Try
    End Function

    Public Sub AddNode(ByVal NodeID As Integer)
        ' A node is probed on the bus only the first time it is seen; once it is marked, later
        ' reads and writes skip the probe entirely.
        If NodeAdded(NodeID) = False Then
            If TestNode(NodeID) = True Then
                NodeAdded(NodeID) = True
            Else
                ' Failure leaves the node unmarked, so the next call for the same ID probes it
                ' again.
                Throw New CANException(String.Format("Could Not Add Node {0} in AddNode()", NodeID))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overridable so the simulating subclass can report every node as present. The node is first
    ''' added and then searched for, and both driver calls must return 0 for True.
    ''' </summary>
    Public Overridable Function TestNode(ByVal NodeID As Integer) As Boolean
        Dim iRes As Integer
        iRes = CANCOMM.QD_AddNode(BrdHandle, CType(NodeID, Byte), 401, 0, 500, 3)
        If iRes = 0 Then
            iRes = CANCOMM.QD_SearchNode(BrdHandle, CType(NodeID, Byte))
            If iRes = 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    Public ReadOnly Property Version() As Long
        Get
            Return CLng(Split("$Rev: 28897 $", " ")(1))
        End Get
    End Property

    ''' <summary>
    ''' Unlike attempts, this setter stores the value unchanged. A value below 1 makes the For loops
    ''' in WriteSDO and ReadSDO run zero times, so no transfer happens and no error is raised.
    ''' </summary>
    Public Property numberOfAttempts() As Int32
        Get
            Return numAttempts
        End Get
        Set(ByVal value As Int32)
            numAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' Shared backing field for both numberOfAttempts and attempts. It bounds the retry loops, and
    ''' its default of 1 means a single try with no waiting.
    ''' </summary>
    Private numAttempts As Int32 = 1

    ''' <summary>
    ''' Clamps to at least 1, so a value of 0 or -5 is stored as 1 and every transfer is tried at
    ''' least once.
    ''' </summary>
    Public Property attempts() As Int32
        Get
            Return numAttempts
        End Get
        Set(ByVal value As Int32)
            numAttempts = value
            If numAttempts < 1 Then numAttempts = 1
        End Set
    End Property

    ''' <summary>
    ''' Set as a side effect of each ErrorString call, and read by WriteSDO and ReadSDO right after
    ''' the call made with the driver's return code.
    ''' </summary>
    Private bRetry As Boolean

    ''' <summary>
    ''' Returns readable text for an SDO abort code and sets bRetry. Parameter, access, mapping,
    ''' datatype and internal errors are final; the remaining listed codes, and any unlisted code,
    ''' are retried.
    ''' </summary>
    Private Function ErrorString(ByVal errNum As Long, Optional ByVal bRead As Boolean = False) As String
        '//All of these error return codes are taken from Page 3-2
        '//in the Galil ICD 8011 18-08002 Rev 1

        bRetry = False

        Select Case errNum
            Case &H503_0000
                ErrorString = "unspecified error occurred"
                bRetry = True
            Case &H800_0000
                ErrorString = "CAN Open internal error"
            Case &H609_0011
                ErrorString = "subindex does not exist"
            Case &H601_0000
                ErrorString = "unsupported access to an object"
            Case &H601_0001
                ErrorString = "attempt to read a write only object"
            Case &H601_0002
                ErrorString = "attempt to write a read only object"
            Case &H609_0031
                ErrorString = "value of parameter too high"
            Case &H609_0032
                ErrorString = "value of parameter too low"
            Case &H607_0010
                ErrorString = "datatype does not match, length of service parameter does not match"
            Case &H607_0012
                ErrorString = "datatype does not match, length of service parameter too high"
            Case &H607_0013
                ErrorString = "datatype does not match, length of service parameter too low"
            Case &H604_0041
                ErrorString = "object cannot be mapped to the appeal"
            Case &H604_0042
                ErrorString = "the number and length of the ojects to be mapped would exceed PDO length"
            Case &H604_0043
                ErrorString = "general parameter incompatibility error"
            Case &H602_0000
                ErrorString = "object does not exist in object directory"
                bRetry = True
            Case &H800_0021
                ErrorString = "data cannot be transferred of stored to the application because of local control"
                bRetry = True
            Case &H800_0022
                ErrorString = "data cannot be transferred or stored to the application because of the present device state"
                bRetry = True
            Case &H606_0000
                ' bRead only changes the wording for this one code, so the same table serves both
                ' reads and writes.
                If bRead Then
                    ErrorString = "load failed due to hardware error"
                Else
                    ErrorString = "save failed due to hardware error"
                End If
                bRetry = True
            Case &H604_0047
                ErrorString = "general interrupt error"
                bRetry = True
            Case &H60A_0023
                ErrorString = "resource not available"
                bRetry = True
            Case &H800_0020
                ErrorString = "data cannot be transferred or stored to the application"
                bRetry = True
            Case &H609_0030
                ErrorString = "value range of parameter exceeded"
                bRetry = True
            Case &H504_0003
                ErrorString = "invalid sequence number"
                bRetry = True
            Case &H504_0002
                ErrorString = "invalid block size"
                bRetry = True
            Case &H504_0004
                ErrorString = "CRC checksum error"
                bRetry = True
            Case &H504_0001
                ErrorString = "client/server command specifier not valid or unknown"
                bRetry = True
            Case &H504_0005
                ErrorString = "out of memory"
                bRetry = True
            Case Else
                ' Unknown codes fall back to their hexadecimal value, so 4660 becomes "error
                ' 0x1234".
                ErrorString = String.Format("error 0x{0}", Hex(errNum))
                bRetry = True

        End Select
    End Function

    Public Delegate Sub MyDoEventsDelegate()

    'Waits for (sec) seconds
    Private Sub Wait(ByVal TimeSec As Double)
        ' Blocks the calling thread: 1 second becomes 1000 ms. It is used between retry attempts.
        System.Threading.Thread.Sleep(CInt(TimeSec * 1000))
    End Sub

    ''' <summary>
    ''' A return of 0 means "no fixed size". STR, Bin and unknown, along with any other type, all
    ''' get 0, and callers then use the available bytes or an explicit length.
    ''' </summary>
    Private Function LengthOfCANType(ByVal type As TCanType) As Integer
        ' convert TCanType to read/write, used by other functions to determine the 
        ' length of the variable expected when the is no explicit length supplied as
        ' in writeSDO or readSDO

        Select Case type
            Case TCanType.S32, TCanType.U32, TCanType.F32
                Return 4

            Case TCanType.S64, TCanType.U64, TCanType.F64
                Return 8

            Case TCanType.S16, TCanType.U16
                Return 2

            Case TCanType.S8, TCanType.U8
                Return 1

            Case Else
                Return 0

        End Select
    End Function


    Private Function ByteArrayToData(ByVal sdoData As Byte(), ByVal dataType As TCanType, Optional ByVal startOffset As Integer = 0, Optional ByVal swapByteOrder As Boolean = False) As Object
        Dim dataLen As Integer
        dataLen = LengthOfCANType(dataType)

        'truncate data to start at startOffset (if any)
        If (startOffset > 0) Then
            ' Skip builds a new array, so the offset is applied without touching the caller's
            ' buffer.
            sdoData = sdoData.Skip(startOffset).ToArray()
        End If

        ' BitConverter follows host byte order, which is little-endian on x86 and x64 Windows.
        ' Reversing the first dataLen bytes therefore decodes big-endian data. For example,
        ' {&H12, &H34} as S16 gives 13330 without swapping and 4660 with it. When dataLen is
        ' 0, the whole remaining array is reversed. A copy is reversed, never the caller's array.
        If (swapByteOrder) Then
            If (dataLen > 0) And (sdoData.Length > dataLen) Then
                sdoData = sdoData.Take(dataLen).ToArray()
            Else
                sdoData = CType(sdoData.Clone(), Byte())
            End If

            Array.Reverse(sdoData)
        End If

        ' Only fixed-size types can fail here. Variable types have dataLen 0, so even an empty
        ' array passes and decodes to an empty string or empty array.
        If (sdoData.Length < dataLen) Then
            Throw New CANException(String.Format("ByteArrayToData returned error: passed an insufficient number of bytes ({0}) for specified type ({1}, {2} bytes)", sdoData.Length, dataType.ToString(), dataLen))
        End If

        Try
            Select Case dataType
                Case TCanType.S8
                    ' Going through a hex string reinterprets the byte as two's complement, so the
                    ' byte 255 becomes "FF" and then -1.
                    Return Convert.ToSByte(sdoData(0).ToString("X"), 16)

                Case TCanType.U8
                    Return sdoData(0)

                Case TCanType.S16
                    Return BitConverter.ToInt16(sdoData, 0)

                Case TCanType.U16
                    ' The signed value's hex form carries the raw bit pattern, so bytes {255, 255}
                    ' read as Int16 -1, format as "FFFF", and parse as 65535. U32 and U64 below
                    ' work the same way.
                    Return Convert.ToUInt16(BitConverter.ToInt16(sdoData, 0).ToString("X"), 16)

                Case TCanType.S32
                    Return BitConverter.ToInt32(sdoData, 0)

                Case TCanType.U32
                    Return Convert.ToUInt32(BitConverter.ToInt32(sdoData, 0).ToString("X"), 16)

                Case TCanType.S64
                    Return BitConverter.ToInt64(sdoData, 0)

                Case TCanType.U64
                    Return Convert.ToUInt64(BitConverter.ToInt64(sdoData, 0).ToString("X"), 16)

                Case TCanType.F32
                    Return BitConverter.ToSingle(sdoData, 0)

                Case TCanType.F64
                    Return BitConverter.ToDouble(sdoData, 0)

                Case TCanType.STR
                    ' Only the first null character and anything after it are dropped, so a
                    ' zero-padded buffer such as ReadSDO's 256-byte one yields just the text
                    ' before its padding.
                    Dim str As String = UTF8Enc.GetString(sdoData)
                    If str.Contains(vbNullChar) Then
                        str = str.Substring(0, str.IndexOf(ChrW(0)))
                    End If
                    Return str

                Case TCanType.unknown, TCanType.Bin
                    ' Raw types come back as the byte array itself, already shortened by any
                    ' offset and reversed if swapping was requested.
                    Return sdoData

                Case Else
                    Return Nothing

            End Select

        Catch ex As Exception
            ' Conversion failures are rewrapped so that callers only have to catch CANException.
            Throw New CANException(String.Format("ByteArrayToData returned error: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Produces the host-order (little-endian) bytes that WriteSDO sends. Each numeric case
    ''' converts the value first, so values out of range for the conversion raise an
    ''' OverflowException from that conversion.
    ''' </summary>
    Private Function DataToByteArray(ByVal data As Object, ByVal dataType As TCanType) As Byte()
        ' we know that this cannot be TCanType.Automatic. the Calling function should
        ' have already figured out the datatype in that case

        Select Case dataType
            Case TCanType.U8
                Dim result(0) As Byte
                ' Widening to Short and keeping byte 0 gives the value itself, so 200 becomes
                ' {200}; in the S8 case, -1 becomes {255}.
                result(0) = BitConverter.GetBytes(CShort(CByte(data)))(0)
                Return result

            Case TCanType.S8
                Dim result(0) As Byte
                result(0) = BitConverter.GetBytes(CShort(CSByte(data)))(0)
                Return result

            Case TCanType.U16
                Dim val As UInt16
                val = CInt(data)
                Return BitConverter.GetBytes(val)

            Case TCanType.S16
                Dim val As Int16
                val = CInt(data)
                Return BitConverter.GetBytes(val)

            Case TCanType.U32
                Dim val As UInt32
                val = CUInt(data)
                Return BitConverter.GetBytes(val)

            Case TCanType.S32
                Dim val As Int32
                val = CInt(data)
                Return BitConverter.GetBytes(val)

            Case TCanType.U64
                Dim val As UInt64
                val = CULng(data)
                Return BitConverter.GetBytes(val)

            Case TCanType.S64
                Dim val As Int64
                val = CLng(data)
                Return BitConverter.GetBytes(val)

            Case TCanType.F32
                Return BitConverter.GetBytes(CType(data, Single))

            Case TCanType.F64
                Return BitConverter.GetBytes(CType(data, Double))

            Case TCanType.STR
                Return UTF8Enc.GetBytes(CType(data, String))

        End Select

        ' Bin, unknown and any other unhandled type fall through here, and the object is returned
        ' as is. It must already be a Byte array for the conversion to the return type to succeed.
        Return data

    End Function


    ''' <summary>
    ''' Packs the four addressing values into one SDO_Object, so that an entry can be defined once
    ''' and passed to WriteSDO_Obj or ReadSDO_Obj.
    ''' </summary>
    Public Function BuildSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As SDO_Object
        Dim sdoObj As SDO_Object
        sdoObj.nodeID = nodeID
        sdoObj.sdIndex = sdIndex
        sdoObj.sdSubIndex = sdSubIndex
        sdoObj.valType = valType

        Return sdoObj
    End Function


    ''' <summary>
    ''' Overridable so the simulating subclass can turn writes into no-ops. The value is encoded,
    ''' capped at 240 bytes, sent after its node is registered, and retried according to
    ''' ErrorString's verdict on the driver's return code.
    ''' </summary>
    Public Overridable Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal value As Object, ByVal valType As TCanType)
        Dim iRes As Integer
        Dim i As Integer
        Dim data() As Byte

        data = DataToByteArray(value, valType)

        Dim numOfBytes As Integer = data.Length
        ' Longer payloads are silently cut to their first 240 bytes before sending.
        If (numOfBytes > 240) Then
            ReDim Preserve data(239)
            numOfBytes = 240
        End If

        ' An empty payload, such as an empty string, returns without registering the node or
        ' touching the bus.
        If (numOfBytes > 0) Then
            Dim retryNote As String
            Dim retBuffer() As Byte = {0, 0, 0, 0}
            Dim errCode As UInteger = 0

            AddNode(nodeID)

            For i = 1 To numAttempts
                If MyDoEventsMethod IsNot Nothing Then
                    MyDoEventsMethod()
                End If
                iRes = CANCOMM.QD_WriteSDO( _
                                            BrdHandle, _
                                            nodeID, _
                                            CC_SDO_Num, _
                                            sdIndex, _
                                            sdSubIndex, _
                                            numOfBytes, _
                                            data, _
                                            retBuffer)

                ' The four bytes the driver leaves in retBuffer are decoded as a U32 code, and
                ' only that code is used for the message text.
                errCode = ByteArrayToData(retBuffer, TCanType.U32)

                If MyDoEventsMethod IsNot Nothing Then
                    MyDoEventsMethod()
                End If
                If iRes <> 0 Then
                    ErrorString(iRes)
                    ' bRetry must be read here, before the message is built, because the
                    ' ErrorString(errCode) calls below overwrite it.
                    If bRetry Then
                        If i < numAttempts Then
                            retryNote = " - retrying..."
                            ' With numAttempts 3 and a retryable error every time, attempts 1 and
                            ' 2 each wait one second, and attempt 3 throws with " - giving up!".
                            Wait(1)
                        Else
                            retryNote = " - giving up!"
                        End If
                    Else
                        retryNote = "" ' don't attempt a retry for these errors
                        ' Forcing the loop counter to its last value makes the check below throw
                        ' at once and ends the loop, so final errors are reported without any
                        ' wait.
                        i = numAttempts
                    End If

                    Dim msg As String
                    If valType = TCanType.Bin Then
                        msg = String.Format("WriteSDO returned error ""{0}"" while writing binary data as {1} to {2}: 0x{3}, 0x{4}{5}", _
                                            ErrorString(errCode), _
                                            valType.ToString(), _
                                            nodeID, _
                                            Hex(sdIndex), _
                                            Hex(sdSubIndex), _
                                            retryNote)
                    Else
                        msg = String.Format("WriteSDO returned error ""{0}"" while writing ""{1}"" as {2} to {3}: 0x{4}, 0x{5}{6}", _
                                            ErrorString(errCode), _
                                            value, _
                                            valType.ToString(), _
                                            nodeID, _
                                            Hex(sdIndex), _
                                            Hex(sdSubIndex), _
                                            retryNote)
                    End If
                    If printErrors Then
                    End If
                    ' Earlier failed attempts only build a message; the exception is raised on the
                    ' last permitted attempt alone.
                    If i = numAttempts Then
                        Throw New CANException(msg)
                    End If
                Else
                    ' this is actually for success as iRes is false (zero)
                    i = numAttempts
                End If
            Next
        End If
    End Sub

    Public Sub WriteSDO_Obj(ByVal sdoObj As SDO_Object, ByVal value As Object)
        WriteSDO(sdoObj.nodeID, sdoObj.sdIndex, sdoObj.sdSubIndex, value, sdoObj.valType)
    End Sub

    ''' <summary>
    ''' Overridable for the same reason as WriteSDO, and it follows the same retry and message
    ''' rules. The driver fills a 256-byte buffer, which is decoded only after the loop ends without
    ''' an exception.
    ''' </summary>
    Public Overridable Function ReadSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As Object
        Dim iRes As Integer
        Dim data(256 - 1) As Byte
        Dim retBuffer() As Byte = {0, 0, 0, 0}

        Dim errCode As Integer = 0
        Dim i As Integer
        Dim shPassBytes As Integer


        AddNode(nodeID)
        For i = 1 To numAttempts
            If MyDoEventsMethod IsNot Nothing Then
                MyDoEventsMethod()
            End If
            ' The node, index and subindex are narrowed to Byte and UInt16 for the driver call, so
            ' callers must pass values that fit those ranges.
            iRes = CANCOMM.QD_ReadSDO( _
                                        BrdHandle, _
                                        CType(nodeID, Byte), _
                                        CC_SDO_Num, _
                                        CType(sdIndex, UInt16), _
                                        CType(sdSubIndex, UInt16), _
                                        shPassBytes, _
                                        data, _
                                        retBuffer)
            errCode = ByteArrayToData(retBuffer, TCanType.U32)

            If MyDoEventsMethod IsNot Nothing Then
                MyDoEventsMethod()
            End If
            If iRes <> 0 Then
                Dim msg As String
                Dim retryNote As String
                ErrorString(iRes)
                If bRetry Then
                    If i < numAttempts Then
                        retryNote = " - retrying..."
                        Wait(1)
                    Else
                        retryNote = " - giving up!"
                    End If
                Else
                    retryNote = "" ' don't attempt a retry for these errors
                    i = numAttempts
                End If

                msg = String.Format("ReadSDO returned error ""{0}"" while reading {1}: 0x{2}, 0x{3}{4}", ErrorString(errCode, True), nodeID, Hex(sdIndex), Hex(sdSubIndex), retryNote)
                If printErrors Then
                End If
                If i = numAttempts Then
                    Throw New CANException(msg)
                End If
            Else
                ' this is for success, as a ZERO return means success (0=false)
                i = numAttempts
            End If
        Next

        ' The whole 256-byte buffer is decoded. Fixed types read only their leading bytes, STR
        ' stops at the first null, and Bin or unknown return all 256 bytes.
        Return ByteArrayToData(data, valType)
    End Function

    Public Function ReadSDO_Obj(ByVal sdoObj As SDO_Object) As Object
        Return ReadSDO(sdoObj.nodeID, sdoObj.sdIndex, sdoObj.sdSubIndex, sdoObj.valType)
    End Function

    ''' <summary>
    ''' A state change is sent once, with no retry and no AddNode step; any nonzero driver result
    ''' becomes a CANException naming the node.
    ''' </summary>
    Public Overridable Sub SetPreOperational(ByVal nodeID As Long)
        Dim iRes As Integer
        iRes = CANCOMM.QD_SetPreOperational(BrdHandle, CType(nodeID, Byte))
        If iRes <> 0 Then
            Throw New CANException(String.Format("Error in SetPreOperational({0})", nodeID))
        End If
    End Sub

    Public Overridable Sub SetOperational(ByVal nodeID As Long)
        Dim iRes As Integer
        iRes = CANCOMM.QD_SetOperational(BrdHandle, CType(nodeID, Byte))
        If iRes <> 0 Then
            Throw New CANException(String.Format("Error in SetOperational({0})", nodeID))
        End If
    End Sub


    ''' <summary>
    ''' Reads one field out of a larger domain buffer at startOffset. Fixed types use their own
    ''' size, while variable types take length, or everything to the end when length is 0.
    ''' </summary>
    Public Function GetValueFromDomain(ByVal sdoData As Byte(), _
                            ByVal startOffset As Integer, _
                            ByVal valType As TCanType, _
                            Optional ByVal length As Integer = 0, _
                            Optional ByVal swapBytes As Boolean = False) As Object

        Dim dataLen As Integer
        dataLen = LengthOfCANType(valType)

        If (dataLen = 0) And (length > 0) Then
            dataLen = length
        End If

        ' For example, a 10-byte domain read as U32 at offset 8 needs bytes 8 through 11, and 12 >
        ' 10 throws.
        If (startOffset + dataLen > sdoData.Length) Then
            Throw New CANException(String.Format("GetValueFromDomain returned error: reading past end of data (offset: {0}, length: {1}, source data length: {2})", startOffset, dataLen, sdoData.Length))
        End If

        ' if type was TCanType.AsciiStr then dataLen will be 0 here. If it was TCanType.unknown then
        ' the passed length is assumed to be correct. For these cases, if there are less bytes
        ' available in sdoData than required then it will be resized/truncated automatically
        ' by ByteArrayToData

        If LengthOfCANType(valType) = 0 And dataLen > 0 Then
            ' ReDim Preserve builds a shorter array local to this call, so the caller's buffer is
            ' untouched. For example, 20 bytes, offset 4 and STR length 6 keep 10 bytes, and
            ' ByteArrayToData then skips 4 and decodes 6.
            ReDim Preserve sdoData(startOffset + dataLen - 1)
        End If

        Return ByteArrayToData(sdoData, valType, startOffset, swapBytes)
    End Function

    ''' <summary>
    ''' Maps a raw domain onto a structure whose fields are laid out sequentially or explicitly. The
    ''' bytes are copied to unmanaged memory and read back in field order, using host byte order.
    ''' </summary>
    Public Function ConvertDomainToStructure(ByVal sdoData As Byte(), ByVal structType As System.Type) As Object
        Dim ptrToExtData As IntPtr
        Dim result As Object = Nothing

        If (structType.StructLayoutAttribute.Value = LayoutKind.Auto) Then
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: structure declaration for {0} is using <StructLayout(LayoutKind.Auto)> rather than <StructLayout(LayoutKind.Sequential)> or <StructLayout(LayoutKind.Explicit)>", structType.Name))
        End If

        ' Size is measured on a default instance of the type. Longer domains are accepted, and
        ' their trailing bytes are ignored.
        If (sdoData.Length < Marshal.SizeOf(Activator.CreateInstance(structType))) Then
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: domain too short ({0} bytes) for selected structure ({1}, {2} bytes)", _
                                                 sdoData.Length, structType.Name, Marshal.SizeOf(Activator.CreateInstance(structType))))
        End If

        Try
            ptrToExtData = Marshal.AllocHGlobal(sdoData.Length)
            Marshal.Copy(sdoData, 0, ptrToExtData, sdoData.Length)
            result = Marshal.PtrToStructure(ptrToExtData, structType)

            Return result
        Catch ex As Exception
            Throw New CANException(String.Format("ConvertDomainToStructure returned error: {0}", ex.Message))
        Finally
            ' The unmanaged copy is released on both the success and the failure path.
            Marshal.FreeHGlobal(ptrToExtData)
        End Try
    End Function

    ''' <summary>
    ''' Splits a domain into equal-sized elements of a primitive type. For example, 12 bytes of
    ''' Int32 give 3 elements, while 10 bytes are rejected because 10 mod 4 is 2.
    ''' </summary>
    Public Function ConvertDomainToArray(ByVal sdoData As Byte(), ByVal elementType As System.Type) As Object
        If (sdoData.Length Mod Marshal.SizeOf(Activator.CreateInstance(elementType)) > 0) Then
            Throw New CANException(String.Format("ConvertDomainToArray returned error: domain size ({0} bytes) not an integer multiple of the specified element size ({1}, {2} bytes)", _
                                                 sdoData.Length, elementType.Name, Marshal.SizeOf(Activator.CreateInstance(elementType))))
        End If

        Dim result As Object = Array.CreateInstance(elementType, sdoData.Length \ Marshal.SizeOf(Activator.CreateInstance(elementType)))

        Try
            ' Buffer.BlockCopy works only on arrays of primitive types, so any other element type
            ' fails here and is rewrapped as a CANException.
            Buffer.BlockCopy(sdoData, 0, CType(result, Array), 0, sdoData.Length)
        Catch ex As Exception
            Throw New CANException(String.Format("ConvertDomainToArray returned error: {0}", ex.Message))
        End Try

        Return result
    End Function


    Private Class SimulatingQDCan
        Inherits QdCan

        Public Sub New()
            iIsSimulating = True
        End Sub

        Public Overrides Function TestNode(ByVal NodeID As Integer) As Boolean
            Return True
        End Function

        Public Overrides Function ReadSDO(ByVal nodeID As Long, ByVal sdIndex As Long, ByVal sdSubIndex As Long, ByVal valType As TCanType) As Object
            ' Even when simulating, node IDs outside 0 through 32 still throw from AddNode.
            AddNode(nodeID)
            Select Case valType
                Case TCanType.S8, _
                     TCanType.U8, _
                     TCanType.S16, _
                     TCanType.U16, _
                     TCanType.S32, _
                     TCanType.U32, _
                     TCanType.S64, _
                     TCanType.U64, _
                     TCanType.F32, _
                     TCanType.F64
                    ' Numeric types all return a boxed Integer 0 rather than a value of the
                    ' requested type, so callers that cast to the exact type can see a different
                    ' runtime type than in real use.
                    Return 0

                Case TCanType.unknown, TCanType.Bin
                    Return New Byte() {0}

                Case TCanType.STR
                    Return ""

                Case Else
                    ' Any type not listed returns this text as its value instead of raising an
                    ' error.
                    Return "Unexpected data type for SDORead"
            End Select
        End Function

        Public Overrides Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal value As Object, ByVal valType As TCanType)
            Return
        End Sub

        Public Overrides Sub SetPreOperational(ByVal nodeID As Long)
            Return
        End Sub

        Public Overrides Sub SetOperational(ByVal nodeID As Long)
            Return
        End Sub

    End Class

End Class


''' <summary>
''' Exception type QdCan raises for bus failures, conversion failures and structure-layout failures.
''' It carries only a message, with no error code attached.
''' </summary>
<System.CLSCompliant(True)>
Public Class CANException
    Inherits ApplicationException

    Public Sub New(ByVal messageValue As String)
        MyBase.New(messageValue)
    End Sub
End Class
