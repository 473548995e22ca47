'字段类型
<Serializable()> _
Public Enum FieldDataType

    ''' <summary>
    ''' Value is quoted, or used raw for IN.
    ''' </summary>
    FldString = 1
    FldDateTime = 2
    FldNumber = 3
    ''' <summary>
    ''' Value is inserted unquoted.
    ''' </summary>
    FldColumns = 4
End Enum
