''' <summary>
''' Serializable enum of four field value kinds, explicitly numbered one through four.
''' </summary>
<Serializable()> _
Public Enum FieldDataType
    FldString = 1
    FldDateTime = 2
    FldNumber = 3
    FldColumns = 4
End Enum
