<Serializable()> _
Public Enum LogicOp
    '未指定，按 And 处理
    None = 0
    [And] = 1
    [Or] = 2
End Enum
