'比较符号
<Serializable()> _
Public Enum CompareOp
    '**  消息： 0016000 -- 等于
    Equal = 1
    '**  消息： 0016001 -- 大于 
    GreaterThan = 2
    '**  消息： 0016002 -- 小于 
    LessThan = 3
    '**  消息： 0016003 -- 大于等于 
    GreaterThanEqual = 4
    '**  消息： 0016004 -- 小于等于 
    LessThanEqual = 5
    '**  消息： 0016005 -- 模糊等于 
    [Like] = 6
    '**  消息： 0016006 -- 不等于 
    NotEqual = 7
    '**  消息： 0016007 -- 包括于 
    [In] = 8
    '**  消息： 0016008 -- 包括于 
    NotIn = 9
    '**  消息： 0016009 -- 不像 
    NotLike = 10
    '空值按空串比较：等于
    IsNull = 11
    '空值按空串比较：不等于
    NotEquNull = 12
End Enum
