Option Strict On
#Region "CanVar Class Definition (to read a can vatiable value)"
'CanVar can be used directly or with a CanVarReader.
'This class cannot be used to read a group of canvar. For that use the CanReader
Friend Class CanVar

    'we use the node id, the SDO index, sub-index and type to point to a given item.
    'CanAttribute tells us whether it is write only to avoid inadvertent attempt to read that.
    Protected iNodeId As Integer
    Protected iIndex As Integer
    Protected iSubIndex As Byte
    Protected iCanVarType As TCanType
    Protected iCanAttr As TCanAttr
    ''' <summary>
    ''' The attribute defaults to WhoCares, which neither the getter nor the setter blocks, so
    ''' the variable can be read and written unless RO or WO is given.
    ''' </summary>
    Public Sub New(ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares)
        iNodeId = nodeid
        iIndex = index
        iSubIndex = subindex
        iCanVarType = CanVarType
        iCanAttr = CanAttr
    End Sub
    Public Function Description() As String
        ' Index and subindex are printed in hex, so node 7, index 14, subindex 1 gives
        ' "SDO(node=7):e,1".
        Return String.Format("SDO(node={0:d}):{1:x},{2:x}", iNodeId, iIndex, iSubIndex)
    End Function

    ''' <summary>
    ''' No value is kept here; every Get and Set goes to the bus through QdCan. CanVarReader
    ''' keeps the last value read.
    ''' </summary>
    Public Property CanValue As Object
        Get
            ' This check comes before any bus access, so a write-only object is never read.
            ' The setter below does the same for read-only objects.
            If iCanAttr = TCanAttr.WO Then
                Throw New ApplicationException("Cannot Read a Write-only SDO " & Me.Description())
            Else
                Dim can As QdCan = QdCan.Instance()
                Return can.ReadSDO(iNodeId, iIndex, iSubIndex, iCanVarType)
            End If
        End Get
        Set(value As Object)
            If iCanAttr = TCanAttr.RO Then
                Throw New ApplicationException("Cannot Write a Read-only SDO " & Me.Description())
            Else
                Dim can As QdCan = QdCan.Instance()
                can.WriteSDO(iNodeId, iIndex, iSubIndex, value, iCanVarType)
            End If
        End Set
    End Property
    Public ReadOnly Property Attr As TCanAttr
        Get
            Return iCanAttr
        End Get
    End Property
    Public ReadOnly Property NodeID As Integer
        Get
            Return iNodeId
        End Get
    End Property
End Class
#End Region

#Region "CanVarListDefinition"
' A Can Var List is a collection of can variables that are relevant to a given instrument
' class. The QdPpms definition of a list of CanVar would like this:
' QdPPmsCanList.Add("TemperatureMon",7,14,0,TCanType.I16)
' QdPPmsCanList.Add("TemperatureSet",7,14,1,TCanType.I16)
' These could be retrieved for read using:
' Dim tempmeas as canVar=QdPPmsCanList.NamedItem("TemperatureMon")
' t=tempmeas.CanValue
' for write we would do this:
' tempmeas.CanValue=273.2
Friend Class CanVarList
    Protected SDOList As System.Collections.Hashtable
    Public Sub New()
        SDOList = New Hashtable
    End Sub
    Public Sub Add(ByVal SDOName As String, ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares)
        AddAndReturnCanVar(SDOName, nodeid, index, subindex, CanVarType, CanAttr)
    End Sub
    ''' <summary>
    ''' On a duplicate name the first entry stays, a console line is written and the new CanVar
    ''' is still returned, but NamedItem will not find it. A Nothing name throws
    ''' ArgumentNullException, which is not caught here.
    ''' </summary>
    Public Function AddAndReturnCanVar(ByVal SDOName As String, ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares) As CanVar
        Dim v As New CanVar(nodeid, index, subindex, CanVarType, CanAttr)
        Try
            SDOList.Add(SDOName, v)
        Catch ex As ArgumentException
            Console.WriteLine("Duplicate SDO Name in CanVarList")
        End Try
        Return v 'so that caller can focus on its own variable
    End Function
    ''' <summary>
    ''' Returns Nothing for an unknown name, as the Hashtable indexer does.
    ''' </summary>
    Public Function NamedItem(ByVal IName As String) As CanVar
        Return DirectCast(SDOList(IName), CanVar)
    End Function
    ''' <summary>
    ''' This returns the list's own table, not a copy, so a reader built from it sees later Add
    ''' and Clear calls.
    ''' </summary>
    Public Function GetSDOHashTable() As Hashtable
        Return Me.SDOList
    End Function
    Public Sub Clear()
        SDOList.Clear()
    End Sub
End Class
#End Region

#Region "CanReader Class(to read a group of canvar)"
' 5/29/2011 The class reads all the canvars in a given list. It is normally web service "pulled" by
' by the system to receive the data. It stores them in a hash table for the benefit of the SGI
' class. It is only a "one-way" class that receives instrument state. SGI class is supposed to do
' all the "write" to the instrument.
' The code is developed using the minimgf as an example. See "TEST ROUTINE" in QDChamber.vb, look for GetPPMSVar
Friend Class CanVarReader

    Protected CanList As CanVarList 'list of canvar to read
    Protected SDODefinitions As System.Collections.Hashtable
    Protected CanCache As System.Collections.Hashtable 'An instrument of this class will maintain a hash that stores the last read value into this.

    Public Sub New(ByVal pCanList As CanVarList)
        CanList = pCanList 'a reference, so live
        CanCache = New System.Collections.Hashtable()
        SDODefinitions = pCanList.GetSDOHashTable()
        'initialize the cache with a nothing value. 
        Dim pName As String
        Dim iter As System.Collections.IEnumerator
        ' The cache keys are fixed here. Names added to the list later are still walked by
        ' ReadAll, but ReadIntoCache skips them because they are not in the cache.
        iter = SDODefinitions.Keys.GetEnumerator()
        While iter.MoveNext()
            pName = CType(iter.Current, String)
            CanCache.Add(pName, Nothing)
        End While
    End Sub
    Public Function SDOKeys() As System.Collections.ICollection
        Return SDODefinitions.Keys
    End Function

    Public Sub ReadAll()
        Dim pName As String
        Dim iter As System.Collections.IEnumerator
        iter = SDOKeys.GetEnumerator()
        While iter.MoveNext()
            pName = CType(iter.Current, String)
            ReadIntoCache(pName)
        End While
    End Sub
    'If NodeIDToMatch = 0 then any node can match.
    Public Function ReadIntoCache(ByVal SDOName As String, Optional ByVal NodeIDToMatch As Integer = 0) As Boolean
        If CanCache.Contains(SDOName) Then
            Dim pCanVar As CanVar = CanList.NamedItem(SDOName)
            If pCanVar IsNot Nothing AndAlso pCanVar.Attr <> TCanAttr.WO AndAlso ((NodeIDToMatch = 0) Or NodeIDToMatch = pCanVar.NodeID) Then
                ' If CanValue throws, the assignment does not happen and the previous cached
                ' value stays.
                CanCache(SDOName) = pCanVar.CanValue
                Return True
            Else
                'if this sdo is write only do not re-read (as readsdo may screw up the card) or 
                'if NodeIDToMatch has been specified, check to make sure the CanVar we just found
                'belongs to it before we actually do a read. This is important when another thread
                'is changing the NodeID of the card during a can-reset.
                Return False
            End If
        Else
            'Ignore an SDO that is not in the list.
            Return False
        End If
    End Function
    ''' <summary>
    ''' Nothing means the name is unknown or has never been read. A write-only name is never
    ''' read, so it always gives Nothing.
    ''' </summary>
    Public Function GetLastValue(ByVal SDOName As String) As Object
        If CanCache.Contains(SDOName) Then
            Return CanCache.Item(SDOName)
        Else
            'Ignore an SDO that is not in the list.
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' This reads the bus first, so it blocks for the transfer. For a write-only or unknown
    ''' name no read happens, and the cached value or Nothing is returned.
    ''' </summary>
    Public Function GetCurrentValue(ByVal SDOName As String) As Object
        ReadIntoCache(SDOName)
        If CanCache.Contains(SDOName) Then
            Return CanCache.Item(SDOName)
        Else
            'Ignore an SDO that is not in the list.
            Return Nothing
        End If
    End Function
End Class
#End Region
