<Serializable()> _
Public Enum ControlType
    '**  消息： 0015000 -- 文本框
    TextBox = 1
    '**  消息： 0015001 -- 下拉框
    ComboBox = 2
    '**  消息： 0015002 -- 日期选择框
    DateTimePicker = 3
    '**  消息： 0015003 -- 树
    ComboTree = 4
    '**  消息： 0015004 -- 复选框
    CheckBox = 5
    '**  消息： 0015005 -- 单选框
    Radio = 6
    '**  消息： 0015006 -- 标签
    Lable = 7
    '**  消息： 0015007 -- 关键字
    ID = 8
End Enum
