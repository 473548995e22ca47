<Serializable()> _
Public Enum LogicOp
    [And] = 1
    [Or] = 2
End Enum
