Imports System.Data.SqlClient
Imports System.Data


''' <summary>
''' Shared helpers for SQL Server access. The data methods read the connection string from
''' sysParams(2) and open their own SqlConnection for each call, closing it in a Finally block.
''' GetDataReader is the exception: it hands the open connection to the reader it returns.
''' </summary>
Public NotInheritable Class DbUtil
    '**  消息： 0016200 -- 数据库执行SQL语句时发生错误！
    '**  消息： 0016201 -- 提交数据库时发生错误！
    '**  消息： 0016202 -- 表{1}的数据已经被其他人更新过，请重新查询后再修改！
    '**  消息： 0016203 -- 数据库执行存储过程时发生错误！错误信息{1}
    Private Sub New()
    End Sub
    '得到数据库联结字符串(如包含密码等信息)
    Public Shared Function GetBaseDbConStr(ByVal sysParams As String()) As String
        ' The connection string is built by ServerConfig; this method only passes sysParams
        ' through and returns the result.
        Dim connStr As String = ServerConfig.GetBaseDbConStr(sysParams)

        Return connStr
    End Function

    '功能：支持一般insert、update(无数据冲突检查)、delete SQL语句的执行
    '参数：
    'SysParams:系统信息
    'sql:insert、update(无数据冲突检查)、delete SQL语句
    '返回：0：插入、修改或删除不成功 >0：插入、修改或删除成功
    '**  消息： 0016200 -- 数据库执行SQL语句时发生错误！
    Public Shared Function ExecuteSql(ByVal sysParams As String(), ByVal sql As String) As Integer
        '建立数据库连接
        Dim connStr As String = sysParams(2)
        ' Each call opens a fresh connection from sysParams(2) and closes it before returning, so
        ' no connection is shared between calls.
        Dim conn As SqlConnection = New SqlConnection(connStr)
        Dim cmd As SqlCommand
        Dim result As Integer

        ' The Finally checks State because Open may fail and leave the connection closed.
        Try
            '打开数据库
            conn.Open()
            '建立命令对象
            cmd = New SqlCommand(sql, conn)
            '执行插入、修改或删除操作           
            result = cmd.ExecuteNonQuery
        Finally
            '关闭数据库
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try

        ' This is the affected-row count from ExecuteNonQuery; for statements other than INSERT,
        ' UPDATE or DELETE, SqlClient reports -1.
        Return result
    End Function

    Public Shared Function ExecuteScalar(ByVal sysParams As String(), ByVal sql As String) As Object
        '建立数据库连接
        Dim connStr As String = sysParams(2)
        Dim conn As SqlConnection = New SqlConnection(connStr)
        Dim cmd As SqlCommand
        Dim result As Object

        Try
            '打开数据库
            conn.Open()
            '建立命令对象
            cmd = New SqlCommand(sql, conn)
            ' ExecuteScalar gives the first column of the first row, Nothing when no row comes
            ' back, and DBNull when that value is NULL.
            result = cmd.ExecuteScalar
        Finally
            '关闭数据库
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try

        Return result
    End Function

    Public Shared Function GetDataSet(ByVal sysParams As String(), _
        ByVal sql As String, ByVal tableName As String, _
        ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet

        ' Debug.WriteLine runs only in builds with DEBUG defined.
        Debug.WriteLine(sql)
        Dim connStr As String = sysParams(2) '数据库连接字符串
        Dim ds As DataSet = New DataSet
        ' Zero-based index of the page's first row: pageSize 20, pageNo 3 gives 40, so Fill keeps
        ' rows 40 to 59. The query still runs in full, and the adapter skips the earlier rows as
        ' it reads.
        Dim recordIndex As Integer = pageSize * (pageNo - 1)

        '建立数据库连接
        Dim conn As SqlConnection = New SqlConnection(connStr)
        Try
            conn.Open()
            '建立数据库适配器
            Dim da As SqlDataAdapter = New SqlDataAdapter(sql, conn)
            da.Fill(ds, recordIndex, pageSize, tableName)
        Finally
            '关闭数据库
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function

    Public Shared Function GetDataSetPage(ByVal sysParams As String(), _
        ByVal ds As DataSet, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        ' Only the first table is paged. An empty table returns the same DataSet instance, not a
        ' copy.
        Dim recordCount As Integer = ds.Tables(0).Rows.Count
        If recordCount = 0 Then
            Return ds
        End If

        ' Clone copies the schema of every table but none of the rows.
        Dim newDS As DataSet = ds.Clone
        Dim recordIndex As Integer = pageSize * (pageNo - 1)
        Dim dr As DataRow
        Dim endIndex As Integer

        ' Last index of the page, capped at the last row. With 25 rows, pageSize 10 and pageNo 3,
        ' the product 30 exceeds 25, so endIndex is 24 and rows 20 to 24 are copied. With pageNo
        ' 4, recordIndex is 30, the loop never runs, and an empty clone is returned.
        endIndex = IIf(pageSize * pageNo > recordCount, recordCount - 1, pageSize * pageNo - 1)
        For i As Integer = recordIndex To endIndex
            dr = newDS.Tables(0).NewRow
            ' Values are copied through ItemArray into a row owned by newDS, because a DataRow can
            ' belong to only one table.
            dr.ItemArray = ds.Tables(0).Rows(i).ItemArray
            newDS.Tables(0).Rows.Add(dr)
        Next
        Return newDS
    End Function

    '功能：取得查询得到的结果集
    '参数：
    'SysParams：系统信息
    'sql:select语句
    '返回结果集
    Public Shared Function GetDataSet(ByVal sysParams As String(), ByVal sql As String, _
    ByVal tName As String) As DataSet
        Dim ds As DataSet = New DataSet
        Dim strConn As String

        ' Debug.Assert is checked only in debug builds.
        Debug.Assert(sysParams(2) <> "")
        strConn = sysParams(2).ToString
        Dim conn As SqlConnection = New SqlConnection(strConn)
        Try
            conn.Open()
            Dim adp As SqlDataAdapter = New SqlDataAdapter(sql, conn)
            ' The first result set is named tName; further result sets from the same SQL become
            ' tName1, tName2 and so on.
            adp.Fill(ds, tName)
        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function

    Public Shared Function GetDataSet(ByVal SysParams As String(), ByVal SQL As String) As DataSet
        Dim connstr As String = SysParams(2)
        '创建conn对象
        Dim conn As SqlConnection = New SqlConnection(connstr)
        Dim ds As DataSet

        Try
            ds = New DataSet
            conn.Open()
            Dim da As SqlDataAdapter = New SqlDataAdapter(SQL, conn)
            ' With no table name given, the adapter names the tables Table, Table1 and so on.
            da.Fill(ds)
        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
        Return ds
    End Function

    Public Shared Function GetDataSetTable(ByVal sysParams As String(), ByVal sql As String, ByVal tName As String) As DataSet
        ' Alias of the three-argument GetDataSet.
        Return GetDataSet(sysParams, sql, tName)
    End Function

    Public Shared Function GetDataSetSql(ByVal sysParams As String(), ByVal sql As String) As DataSet
        ' Alias of the two-argument GetDataSet.
        Return GetDataSet(sysParams, sql)
    End Function

    '功能：执行以"|"分隔的多条语句，结果依次放入以"|"分隔的表名中
    Public Shared Function GetDataSetSql(ByVal sysParams As String(), ByVal sql As String, ByVal tName As String) As DataSet
        ' Statement i is loaded into table tNames(i), so tName needs at least as many
        ' '|'-separated parts as sql. For example, "SELECT a|SELECT b" with "T1|T2" fills T1 and
        ' T2. A '|' inside a statement's text also splits it.
        Dim sqls() As String = sql.Split("|"c)
        Dim tNames() As String = tName.Split("|"c)
        Dim ds As DataSet = New DataSet
        Dim conn As SqlConnection = New SqlConnection(sysParams(2))
        Try
            ' All statements run in turn on this one open connection.
            conn.Open()
            For i As Integer = 0 To sqls.Length - 1
                Dim adp As SqlDataAdapter = New SqlDataAdapter(sqls(i), conn)
                adp.Fill(ds, tNames(i))
            Next
        Finally
            ' Close is harmless on a connection that never opened.
            conn.Close()
        End Try
        Return ds
    End Function

    '**  消息： 0017201 -- 提交数据库时发生错误！
    Public Shared Function GetDataReader(ByVal sysParams As String(), ByVal sql As String) As IDataReader
        '建立数据库连接
        Dim connStr As String = sysParams(2)
        Dim Conn As SqlConnection = New SqlConnection(connStr)
        Dim Cmd As SqlCommand = New SqlCommand(sql, Conn)

        '打开数据库
        Conn.Open()
        Dim ds As IDataReader
        Try
            ' With CloseConnection, closing the reader also closes the connection, so the caller
            ' owns the reader and must close it. If ExecuteReader throws, the connection is closed
            ' here and the error is rethrown.
            ds = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            Conn.Close()
            Throw
        End Try
        Return ds
    End Function

    Public Shared Function ExecuteSP(ByVal sysParams As String(), ByVal spName As String, ByVal paramCol As SqlParameter()) As Boolean
        '建立数据库连接、建立命令对象
        Dim connStr As String = sysParams(2)
        Dim conn As SqlConnection = New SqlConnection(connStr)
        Dim cmd As SqlCommand = New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = spName
        cmd.Connection = conn
        ' A SqlParameter can sit in only one parameter collection at a time. Output parameter
        ' values are readable through paramCol after the call.
        For Each parm As SqlParameter In paramCol
            cmd.Parameters.Add(parm)
        Next

        Try
            conn.Open()
            cmd.ExecuteNonQuery()
        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
        ' Failures surface as exceptions, so a normal return is always True.
        Return True
    End Function

    Public Shared Function CreateSPDataSet(ByVal SysParams As String(), ByVal mySPName As String, _
    ByVal paramCol As SqlParameter()) As DataSet

        Dim connstr As String = SysParams(2)
        '创建conn对象
        Dim conn As SqlConnection = New SqlConnection(connstr)
        conn.Open()

        '创建da对象
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        '创建cmd对象，设置属性
        Dim cmd As SqlCommand = New SqlCommand(mySPName, conn)
        cmd.CommandType = CommandType.StoredProcedure
        '存储过程的输入参数
        For Each parm As SqlParameter In paramCol
            cmd.Parameters.Add(parm)
        Next
        ' Fill runs this stored-procedure command. Because the connection is already open, Fill
        ' leaves it open, and the Finally closes it.
        da.SelectCommand = cmd

        '创建DataSet
        Dim ds As DataSet = New DataSet

        Try
            da.Fill(ds)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Shared Function CreateSPDataSet(ByVal SysParams As String(), ByVal mySPName As String, _
        ByVal paramCol As SqlParameter(), ByVal tableName As String, ByVal pageSize As Integer, _
        ByVal pageNo As Integer _
    ) As DataSet
        Dim connstr As String = SysParams(2)
        '创建conn对象
        Dim conn As SqlConnection = New SqlConnection(connstr)
        conn.Open()

        '创建da对象
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        '创建cmd对象，设置属性
        Dim cmd As SqlCommand = New SqlCommand(mySPName, conn)
        cmd.CommandType = CommandType.StoredProcedure
        '存储过程的输入参数
        For Each parm As SqlParameter In paramCol
            cmd.Parameters.Add(parm)
        Next
        da.SelectCommand = cmd

        ' Same paging arithmetic as GetDataSet: pageSize 10 and pageNo 2 start at row 10.
        Dim recordIndex As Integer = pageSize * (pageNo - 1)

        '创建DataSet
        Dim ds As DataSet = New DataSet


        Try
            ' Only the page's rows are loaded into tableName, but the procedure still runs in
            ' full.
            da.Fill(ds, recordIndex, pageSize, tableName)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    '功能：支持dataSet中的数据插入新数据到数据库表中、更新、删除数据
    '参数：
    'SysParams:系统信息
    'dataSet中包括表名称、修改前数据、修改后数据、修改标志
    '返回值：True：记录更新成功False：更新失败
    Public Shared Function CommonManipulate(ByVal sysParams As String(), ByVal ds As DataSet) As Boolean
        Dim dbError As DBConcurrencyException

        Dim connStr As String = sysParams(2) '数据库连接字符串
        Dim dt As System.Data.DataTable
        Dim selectSql As String
        Dim tName As String
        ' Each table is saved on its own connection with no shared transaction, so tables handled
        ' before a failure keep their changes.
        For Each dt In ds.Tables()
            tName = dt.TableName
            selectSql = "SELECT "
            For Each col As DataColumn In dt.Columns
                selectSql += col.ColumnName + ","
            Next
            ' Drops the trailing comma. Columns ID and NAME give "SELECT ID,NAME FROM T WHERE
            ' 1=2", which returns the schema but no rows.
            selectSql = selectSql.Substring(0, selectSql.Length - 1)
            selectSql += " FROM " + tName + " WHERE 1=2"

            '建立数据库连接
            Dim conn As SqlConnection = New SqlConnection(connStr)
            '建立数据库适配器
            Dim da As SqlDataAdapter = New SqlDataAdapter()
            '建立命令对象
            Dim cmd As System.Data.SqlClient.SqlCommand = New SqlCommand(selectSql, conn)
            da.SelectCommand = cmd
            '生成Insert语句、删除语句和Update语句
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
            da.InsertCommand = cb.GetInsertCommand
            da.UpdateCommand = cb.GetUpdateCommand
            da.DeleteCommand = cb.GetDeleteCommand
            '建立数据表内容
            Dim changeDs As DataSet = New DataSet()
            ' Fill opens and closes the connection itself and loads an empty table with the
            ' database schema.
            da.Fill(changeDs, tName)
            '合并数据表内容
            changeDs.Merge(ds)
            Try
                '使用DataAdapter更新数据库，并检查数据冲突
                conn.Open()
                ' Update applies each row by its RowState. When an update or delete changes no
                ' row, the adapter raises DBConcurrencyException, which is reported as message
                ' 01.001.00005.
                da.Update(changeDs, tName)
                '更新成功
            Catch ex As DBConcurrencyException
                dbError = ex
                Throw New ACException(sysParams, "01.001.00005") '表{1}的数据已经被其他人更新过，请重新查询后再修改！
            Finally
                da.Dispose()
                conn.Close()
            End Try
        Next '针对提交的每个表，都进行数据更新
        '更新成功
        Return True
    End Function

    ''' <summary>
    ''' Doubles single quotes and wraps the text in quotes: it's becomes 'it''s'. A Nothing argument
    ''' throws.
    ''' </summary>
    Public Shared Function SqlStr(ByVal stringValue As String) As String
        stringValue = stringValue.Replace("'", "''")
        Return "'" + stringValue + "'"
    End Function

    ''' <summary>
    ''' Only quotes the value, with no % added, so the caller includes any wildcards.
    ''' </summary>
    Public Shared Function SqlLike(ByVal stringValue As String) As String
        Return SqlStr(stringValue)
    End Function

    ''' <summary>
    ''' Returns the text unchanged, so the caller supplies the whole parenthesised list, such as
    ''' (1,3,4).
    ''' </summary>
    Public Shared Function SqlIn(ByVal stringValue As String) As String
        Return stringValue
    End Function

    '功能：根据查找条件集合，生成一个子Sql语句
    Public Shared Function BuildSqlByConditionCollection(ByVal sysParams As String(), ByVal conCol As ConditionCollection) As String
        Dim fullSearchSql As String = ""
        Dim sSearchSql As String = ""
        For Each conItem As ConditionItem In conCol
            sSearchSql = BuildSqlWhereByConditionItem(sysParams, conItem)
            If sSearchSql.Trim.Equals("=") Then
                sSearchSql = " 1=1 "
            End If
            fullSearchSql += sSearchSql
        Next
        If Not fullSearchSql.Trim.Equals("") Then
            fullSearchSql = fullSearchSql.Substring(4, fullSearchSql.Length - 5)
        Else
            ' An empty collection yields an always-true predicate, so the caller can still append
            ' it after WHERE.
            fullSearchSql = " 1=1 "
        End If
        Return fullSearchSql
    End Function

    '根据查询条件得到的带where的查询语句
    '
    '根据查找条件生成一个sql查询语句
    '规则：比如有下面的查询语句
    '1=1 and 
    '( 1.col1 = 1
    'or
    '2.col2 > 121
    'and
    '3.col3<>100
    'or
    '4.col4 in(1,3,4,5)
    'and
    '5.col5 = 1
    ')
    '用(...)去掉第一行的 1=1 and
    '
    Private Shared Function BuildSqlWhereByConditionItem(ByVal sysParams As String(), ByVal conItem As ConditionItem) As String
        Dim result As String = ""

        result = GetLogicString(conItem.LogicOp)
        result += GetLeftBracket(conItem.LeftBracket)
        ' IsNull and NotEquNull compare ISNULL(field,'') with the value, so NULL counts as an
        ' empty string. IsNull with value "" therefore matches both NULL and '' rows.
        If conItem.CompareOp = CompareOp.IsNull OrElse conItem.CompareOp = CompareOp.NotEquNull Then
            result += "ISNULL(" & conItem.FldName & ",'')"
        Else
            result += conItem.FldName
        End If
        result += GetCompareString(conItem.CompareOp)
        ' sFormat picks the quoting rule applied in GetFieldValue.
        Dim sFormat As String = ""
        If conItem.CompareOp = CompareOp.Like Then
            sFormat = "Like"
        End If
        If conItem.CompareOp = CompareOp.NotLike Then
            sFormat = "NotLike"
        End If
        If conItem.CompareOp = CompareOp.In Then
            sFormat = "In"
        End If
        If conItem.CompareOp = CompareOp.NotIn Then
            sFormat = "NotIn"
        End If
        result += GetFieldValue(conItem.FldDataType, conItem.FldValue, sFormat)
        result += GetRightBracket(conItem.RightBracket)

        Return result
    End Function

    '得到左括号
    Private Shared Function GetLeftBracket(ByVal leftBracket As LeftBracketOp) As String
        Dim result As String = ""
        Dim intLeftBracket As Integer
        ' The enum value is the bracket count: Two gives " (( ", and Zero gives two spaces.
        intLeftBracket = CType(leftBracket, Integer)
        For i As Integer = 0 To intLeftBracket - 1
            result += "("
        Next
        result = " " + result + " "
        Return result
    End Function

    '得到右括号
    Private Shared Function GetRightBracket(ByVal rightBracket As RightBracketOp) As String
        Dim result As String = ""
        Dim intRightBracket As Integer
        intRightBracket = CType(rightBracket, Integer)
        For i As Integer = 0 To intRightBracket - 1
            result += ")"
        Next
        result = " " + result + " "
        Return result
    End Function

    '得到逻辑运算符
    Private Shared Function GetLogicString(ByVal op As LogicOp) As String
        Dim result As String = ""
        Select Case op
            ' None is treated as AND. Both strings are five characters long, which the cut in
            ' BuildSqlByConditionCollection depends on. Any other value gives "".
            Case LogicOp.And, LogicOp.None
                result = " AND "
            Case LogicOp.Or
                result = "  OR "
        End Select
        Return result
    End Function

    Private Shared Function GetCompareString(ByVal op As CompareOp) As String
        Dim result As String = ""
        Select Case op
            Case CompareOp.Equal
                result = " = "
            Case CompareOp.GreaterThan
                result = " > "
            Case CompareOp.GreaterThanEqual
                result = " >= "
            Case CompareOp.LessThan
                result = " < "
            Case CompareOp.LessThanEqual
                result = " <= "
            Case CompareOp.Like
                result = " LIKE "
            Case CompareOp.NotLike
                result = " NOT LIKE "
            Case CompareOp.NotEqual
                ' NotEqual uses !=, while NotEquNull uses <>; both mean inequality in SQL Server.
                ' Any operator not listed gives "".
                result = " != "
            Case CompareOp.In
                result = " IN "
            Case CompareOp.NotIn
                result = " Not IN "
            Case CompareOp.IsNull
                result = " = "
            Case CompareOp.NotEquNull
                result = " <> "
        End Select
        Return result
    End Function

    '得到一个字段值
    Private Shared Function GetFieldValue(ByVal fldType As FieldDataType, ByVal fldValue As String, ByVal sFormat As String) As String
        ' Dates and numbers are quoted like strings: "12" becomes '12'. FldColumns text is
        ' inserted unquoted, so it is read as SQL, such as another column's name. An unlisted type
        ' gives "".
        Dim result As String = ""
        Select Case fldType
            Case FieldDataType.FldDateTime
                result = DBUtil.SqlStr(fldValue)
            Case FieldDataType.FldString
                ' LIKE and NOT LIKE values are only quoted. IN and NOT IN values are inserted as
                ' given.
                If sFormat = "Like" Then
                    result = SqlLike(fldValue)
                ElseIf sFormat = "NotLike" Then
                    result = SqlLike(fldValue)
                ElseIf sFormat = "In" Then
                    result = SqlIn(fldValue)
                ElseIf sFormat = "NotIn" Then
                    result = SqlIn(fldValue)
                Else
                    result = SqlStr(fldValue)
                End If
            Case FieldDataType.FldNumber
                result = SqlStr(fldValue)
            Case FieldDataType.FldColumns

                result = fldValue
        End Select
        Return result
    End Function

    ' 生成and fld1="val1" and fld2="val2" 字符串
    Public Shared Function BuildAndSqlWhere(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As String
        Return BuildAndSqlWhere(sysParams, fldCol, "=")
    End Function

    ' 生成and fld1!="val1" and fld2!="val2" 字符串
    Public Shared Function BuildAndSqlWhereNotEqual(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As String
        Return BuildAndSqlWhere(sysParams, fldCol, "!=")
    End Function

    Private Shared Function BuildAndSqlWhere(ByVal sysParams As String(), ByVal fldCol As FieldCollection, ByVal op As String) As String
        Dim fldStr As New Text.StringBuilder(100)
        For Each fld As Field In fldCol
            ' The operator is inserted without spaces. Fields A (string "x") and B (number "2")
            ' with "=" give "A='x' AND B='2'" once Remove drops the leading " AND ".
            fldStr.Append(" AND ")
            fldStr.Append(fld.FldName)
            fldStr.Append(op)
            fldStr.Append(GetFieldValue(fld.FldDataType, fld.FldValue.ToString, ""))
        Next
        ' An empty collection leaves the builder empty, and Remove then throws, so callers pass at
        ' least one field.
        fldStr.Remove(0, 5)
        Return fldStr.ToString.Trim
    End Function

    Public Shared Function GetDbDateTime(ByVal sysParams As String()) As DateTime
        Dim dr As IDataReader = Nothing
        Dim dbDateTime As Date
        Try
            ' This reads the server clock. If no row comes back, the local clock is used instead.
            dr = GetDataReader(sysParams, "SELECT GetDate()")
            If dr.Read Then
                dbDateTime = dr.GetDateTime(0)
            Else
                dbDateTime = DateTime.Now
            End If
        Finally
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                ' Closing the reader also closes its connection through CloseConnection.
                dr.Close()
            End If
        End Try
        Return dbDateTime
    End Function
End Class
