'数据类型
<Serializable()> _
Public Enum DataType

    '**  消息： 0015200 -- 部门
    Department = 1

    '**  消息： 0015201 -- 职务
    Headship = 2


    '**  消息： 0015202 -- 方案
    Project = 3


    '**  消息： 0015203 -- 其他
    Other = 4
End Enum
