''' <summary>
''' S7 data types, underscore-prefixed; _unknown is 0 and thus the default.
''' </summary>
Public Enum S7Types
    _unknown
    _Bit
    _Byte
    _Char
    _Word
    _Int
    _DWord
    _DInt
    _Real
    _Counter
    _Time
End Enum
