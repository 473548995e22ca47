Imports DBCommon
Imports Xunit

' D11, D12: coded errors, logs and the server config.
Public Class ErrorAndConfigTests

    <Fact>
    Public Sub CodedErrorShowsItsText()
        ' A known code is looked up in the error resource file under the root folder in sysParams
        ' index 3. An unknown code gives a fixed English text instead.
        Assert.Equal("生成关键字时发生错误！", New ACException(Sys.Params(), "01.001.00008").Message)
        Assert.Equal("The error code is not fount!", New ACException(Sys.Params(), "09.999.99999").Message)
        ' Sys.Params builds a new array on each call, so changing p here leaves every other test's
        ' params as they were.
        Dim p() As String = Sys.Params()
        p(3) = "/nonexistent"
        ' With the root folder pointing nowhere, the resource file is missing, and that gives its
        ' own text whatever the code.
        Assert.Equal("The error resource file is not found!", New ACException(p, "01.001.00008").Message)
    End Sub

    <Fact>
    Public Sub ServerConfigGivesTheConnectionString()
        ' The connection string read from the server config matches sysParams index 2.
        Assert.Equal(Sys.Db, DbUtil.GetBaseDbConStr(Sys.Params()))
        Dim ex = Assert.Throws(Of ACException)(Function() ServerConfig.ReadSysConfig(Sys.Params(), "NoSuchSection"))
        ' The message keeps its {1} and {2} placeholders unfilled, so only its start is checked.
        Assert.StartsWith("系统配置文件{1}没有配置节点段{2}！", ex.Message)
    End Sub

    <Fact>
    Public Sub MissingConfigRaisesItsCode()
        ' ServerConfig.FileName is shared state. It is saved here and put back in Finally, so a
        ' failing assert cannot leave other tests reading the missing file.
        Dim name As String = ServerConfig.FileName
        ServerConfig.FileName = "_Cfg\\Missing.config"
        Try
            Dim ex = Assert.Throws(Of ACException)(Function() ServerConfig.ReadSysConfig(Sys.Params(), "DBConnect"))
            Assert.StartsWith("系统配置文件{1}不存在！", ex.Message)
        Finally
            ServerConfig.FileName = name
        End Try
    End Sub

End Class

' The rules the queries rest on: the SQL that a ConditionCollection and a FieldCollection make.
Public Class SqlBuilderTests

    ''' <summary>
    ''' Builds one condition. Both brackets default to none.
    ''' </summary>
    Private Shared Function Item(ByVal logic As LogicOp, ByVal name As String, ByVal op As CompareOp, ByVal type As FieldDataType, ByVal value As String, Optional ByVal lb As LeftBracketOp = LeftBracketOp.Zero, Optional ByVal rb As RightBracketOp = RightBracketOp.Zero) As ConditionItem
        Return New ConditionItem() With {.LogicOp = logic, .FldName = name, .CompareOp = op, .FldDataType = type, .FldValue = value, .LeftBracket = lb, .RightBracket = rb}
    End Function

    <Fact>
    Public Sub ConditionsBecomeAWhereClause()
        Dim cc As New ConditionCollection()
        ' The first item's And is not written. LeftBracketOp.Two opens "((", and the quote in x'y
        ' is doubled to x''y.
        cc.Add(Item(LogicOp.And, "A", CompareOp.Equal, FieldDataType.FldString, "x'y", LeftBracketOp.Two))
        ' A number value is still written in quotes, as '5'. RightBracketOp.One closes the inner
        ' group.
        cc.Add(Item(LogicOp.Or, "B", CompareOp.GreaterThan, FieldDataType.FldNumber, "5", , RightBracketOp.One))
        cc.Add(Item(LogicOp.And, "C", CompareOp.Like, FieldDataType.FldString, "%z%"))
        ' In and NotIn paste the value as given, brackets included.
        cc.Add(Item(LogicOp.And, "D", CompareOp.In, FieldDataType.FldString, "('a','b')"))
        cc.Add(Item(LogicOp.And, "E", CompareOp.NotIn, FieldDataType.FldString, "(1)"))
        ' NotEqual is written as "!=", for dates as for other types.
        cc.Add(Item(LogicOp.And, "F", CompareOp.NotEqual, FieldDataType.FldDateTime, "2024-3-1"))
        ' FldColumns compares with another column, so H goes in unquoted.
        cc.Add(Item(LogicOp.Or, "G", CompareOp.LessThanEqual, FieldDataType.FldColumns, "H", , RightBracketOp.One))
        ' Runs of whitespace are collapsed, so only the tokens and their order are checked.
        Dim sql As String = Text.RegularExpressions.Regex.Replace(DbUtil.BuildSqlByConditionCollection(Sys.Params(), cc), "\s+", " ").Trim()
        Assert.Equal("(( A = 'x''y' OR B > '5' ) AND C LIKE '%z%' AND D IN ('a','b') AND E Not IN (1) AND F != '2024-3-1' OR G <= H )", sql)
        cc.Clear()
        ' IsNull and NotEquNull wrap the column in ISNULL(col,''). With LogicOp.None the second
        ' item is still joined by AND.
        cc.Add(Item(LogicOp.None, "A", CompareOp.IsNull, FieldDataType.FldString, "N"))
        cc.Add(Item(LogicOp.None, "B", CompareOp.NotEquNull, FieldDataType.FldString, ""))
        sql = Text.RegularExpressions.Regex.Replace(DbUtil.BuildSqlByConditionCollection(Sys.Params(), cc), "\s+", " ").Trim()
        Assert.Equal("ISNULL(A,'') = 'N' AND ISNULL(B,'') <> ''", sql)
        ' An empty collection gives " 1=1 " with its spaces, so a WHERE built on it matches every
        ' row.
        Assert.Equal(" 1=1 ", DbUtil.BuildSqlByConditionCollection(Sys.Params(), New ConditionCollection()))
    End Sub

    <Fact>
    Public Sub FieldsBecomeEqualAndNotEqualPairs()
        Dim fc As New FieldCollection()
        fc.Add(New Field() With {.FldName = "K1", .FldValue = "a", .FldDataType = FieldDataType.FldString})
        fc.Add(New Field() With {.FldName = "K2", .FldValue = "3", .FldDataType = FieldDataType.FldNumber})
        ' Values are quoted whatever their type, so K2's number becomes '3'.
        Assert.Equal("K1='a' AND K2='3'", DbUtil.BuildAndSqlWhere(Sys.Params(), fc))
        Assert.Equal("K1!='a' AND K2!='3'", DbUtil.BuildAndSqlWhereNotEqual(Sys.Params(), fc))
    End Sub

End Class
