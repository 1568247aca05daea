Option Explicit On

''' <summary>
''' WCF sends these by member name, so renaming one breaks existing clients; members after unknown
''' are numbered 1 to 12 in order.
''' </summary>
Public Enum TCanType

    ''' <summary>
    ''' Zero is the default value, so an SDO_Object whose valType is never set reads as unknown.
    ''' </summary>
    unknown = 0

    ' Standard unnamed scalar types
    S8   ' single-byte signed integer
    U8   ' single-byte unsigned integer
    S16  ' two-byte, 0xAA = MSB, 0x55 = LSB
    U16
    S32
    U32
    S64  ' eight-byte signed integer
    U64  ' eight-byte unsigned integer
    F32  ' four-byte 'single precision' floating point
    F64  ' eight-byte 'double precision' floating point

    ' Other scalar types
    STR ' byte array with first byte = number of chars in the string
    Bin ' array of bytes, each may be zero
End Enum


Friend Enum TCanAttr
    RW ' A parameter of this type can be read or written
    RO ' A parameter can be read but not written to
    WO ' A parameter can only be written
    WhoCares  ' any type of access is legal
End Enum


Structure SDO_Object
    Dim nodeID As Int64
    Dim sdIndex As Int64
    Dim sdSubIndex As Int64
    Dim valType As TCanType
End Structure
