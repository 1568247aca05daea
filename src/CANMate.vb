''' <summary>
''' unknown is 0, so a default value means no type; the rest count from 1.
''' </summary>
Public Enum TCanType
    unknown = 0
    S8
    U8
    S16
    U16
    S32
    U32
    S64
    U64
    F32
    F64
    STR
    Bin
End Enum

Friend Structure SDO_Object
    Public nodeID As Int64
    Public sdIndex As Int64
    Public sdSubIndex As Int64
    Public valType As TCanType
End Structure

Friend Enum TCanAttr
    RW = 0
    RO = 1
    WO = 2
    WhoCares = 3
End Enum
