''' <summary>
''' Serializable enum of two connectives, And valued 1 and Or valued 2.
''' </summary>
<Serializable()> _
Public Enum LogicOp
    [And] = 1
    [Or] = 2
End Enum
