Imports System.Data.SqlClient
Imports System.Transactions
Imports DBCommon
Imports Xunit

' The SQL Server stand-in (stubs/SqlServer) through DBCommon's DbUtil; each test has a table of its own.
Public Class SqlServerTests

    ''' <summary>
    ''' Drops and recreates the named table, so each test starts empty and sees no other test's
    ''' rows. It returns the name for building the SQL.
    ''' </summary>
    Private Shared Function NewTable(ByVal name As String) As String
        DbUtil.ExecuteSql(Sys.Params(), "DROP TABLE IF EXISTS " & name)
        DbUtil.ExecuteSql(Sys.Params(), "CREATE TABLE " & name & " (ID varchar(10) NOT NULL PRIMARY KEY, QTY int NULL, AMT decimal(10,2) NULL, ON_DATE datetime NULL)")
        Return name
    End Function

    <Fact>
    Public Sub ExecuteSqlCountsRowsAndExecuteScalarReadsOneValue()
        Dim t As String = NewTable("TST_EXEC")
        ' Two INSERTs run in one batch, and the returned count covers the rows of both, 1 + 1.
        Assert.Equal(2, DbUtil.ExecuteSql(Sys.Params(), "INSERT INTO " & t & " (ID, QTY) VALUES ('a', 1); INSERT INTO " & t & " (ID, QTY) VALUES ('b', 2)"))
        Assert.Equal(1, DbUtil.ExecuteSql(Sys.Params(), "UPDATE " & t & " SET QTY = 5 WHERE ID = 'b'"))
        ' The SUM of QTY over 1 and the updated 5 is 6, read back boxed as an Integer.
        Assert.Equal(CObj(6), DbUtil.ExecuteScalar(Sys.Params(), "SELECT SUM(QTY) FROM " & t))
    End Sub

    <Fact>
    Public Sub GetDataSetReadsOnePageWithSqlServerTypes()
        Dim t As String = NewTable("TST_PAGE")
        For Each id As String In {"a", "b", "c", "d", "e"}
            DbUtil.ExecuteSql(Sys.Params(), "INSERT INTO " & t & " VALUES ('" & id & "', 1, 2.5, '2024-3-1')")
        Next
        ' Page 2 at size 2, over a to e, is c and d.
        Dim table As DataTable = DbUtil.GetDataSet(Sys.Params(), "SELECT * FROM " & t & " ORDER BY ID", t, 2, 2).Tables(t)
        Assert.Equal({"c", "d"}, table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ID"))))
        ' Column types follow the SQL types: varchar gives String, int gives Integer, decimal
        ' gives Decimal and datetime gives DateTime.
        Assert.Equal({GetType(String), GetType(Integer), GetType(Decimal), GetType(DateTime)}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.DataType))
        ' '2024-3-1' is stored as midnight of that day.
        Assert.Equal(CObj(New DateTime(2024, 3, 1)), table.Rows(0)("ON_DATE"))
    End Sub

    <Fact>
    Public Sub CommonManipulateSavesAnInsertAChangeAndADelete()
        Dim t As String = NewTable("TST_SAVE")
        DbUtil.ExecuteSql(Sys.Params(), "INSERT INTO " & t & " VALUES ('a', 1, 1.5, '2024-3-1'); INSERT INTO " & t & " VALUES ('b', 2, 2.5, NULL)")
        Dim ds As DataSet = DbUtil.GetDataSet(Sys.Params(), "SELECT * FROM " & t & " ORDER BY ID", t)
        Dim rows As DataRowCollection = ds.Tables(t).Rows
        rows(0)("QTY") = 10
        rows(1).Delete()
        rows.Add("c", 3, 3.25D, New DateTime(2024, 5, 6, 7, 8, 9))
        ' A single call saves the change to a, the delete of b and the insert of c.
        Assert.True(DbUtil.CommonManipulate(Sys.Params(), ds))
        Dim back As DataRowCollection = DbUtil.GetDataSet(Sys.Params(), "SELECT * FROM " & t & " ORDER BY ID", t).Tables(t).Rows
        ' The delete of b and the insert of c leave a and c. Row a keeps its AMT of 1.5 beside the
        ' new QTY of 10.
        Assert.Equal(2, back.Count)
        Assert.Equal("a", back(0)("ID"))
        Assert.Equal(CObj(10), back(0)("QTY"))
        Assert.Equal(CObj(1.5D), back(0)("AMT"))
        Assert.Equal("c", back(1)("ID"))
        Assert.Equal(CObj(New DateTime(2024, 5, 6, 7, 8, 9)), back(1)("ON_DATE"))
    End Sub

    <Fact>
    Public Sub DuplicateKeyNamesThePrimaryKey()
        Dim t As String = NewTable("TST_DUP")
        DbUtil.ExecuteSql(Sys.Params(), "INSERT INTO " & t & " (ID) VALUES ('a')")
        ' Through DbUtil the raw SqlException comes back, while the AppDB calls above raise an
        ' ACException.
        Dim ex = Assert.Throws(Of SqlException)(Function() DbUtil.ExecuteSql(Sys.Params(), "INSERT INTO " & t & " (ID) VALUES ('a')"))
        Assert.Contains("PRIMARY KEY", ex.Message)
    End Sub

    <Fact>
    Public Sub ScopeWithoutCompleteLeavesNoRow()
        Dim t As String = NewTable("TST_SCOPE")
        Dim enlisted() As String = Sys.Params()
        ' Sys.Db carries Enlist=false. Removing it lets both connections join the
        ' TransactionScope.
        enlisted(2) = enlisted(2).Replace(";Enlist=false", "")
        Try
            ' Leaving the scope without Complete rolls back both INSERTs.
            Using scope As New TransactionScope()
                DbUtil.ExecuteSql(enlisted, "INSERT INTO " & t & " (ID) VALUES ('a')")
                DbUtil.ExecuteSql(enlisted, "INSERT INTO " & t & " (ID) VALUES ('b')")
            End Using
        Catch ex As ObjectDisposedException
            ' Mono 6.8: SqlClient's transaction clone, disposed while its rollback runs, rolls back again.
        End Try
        ' The count uses the params that do not enlist, and runs outside the scope.
        Assert.Equal(CObj(0), DbUtil.ExecuteScalar(Sys.Params(), "SELECT COUNT(*) FROM " & t))
    End Sub

    <Fact>
    Public Sub SqlServerDialectRunsUnchanged()
        Dim t As String = NewTable("TST_DIALECT")
        ' Bracketed schema names, N'' literals and two date formats are all accepted.
        DbUtil.ExecuteSql(Sys.Params(), "INSERT INTO [dbo].[" & t & "] VALUES (N'Ab', 1, 1, '2024-03-01 10:00:00'); INSERT INTO " & t & " VALUES ('cd', 2, 2, '2024-3-5')")
        ' 'cd' sorts above 'Ab', so TOP 1 with DESC gives cd, and ISNULL with + gives cd-x.
        Assert.Equal(CObj("cd-x"), DbUtil.ExecuteScalar(Sys.Params(), "SELECT TOP 1 ISNULL(ID, '') + '-x' FROM " & t & " ORDER BY ID DESC"))
        ' 'AB' matches the stored 'Ab' because the comparison ignores case, and the string '1' is
        ' converted for the int QTY.
        Assert.Equal(CObj(1), DbUtil.ExecuteScalar(Sys.Params(), "SELECT COUNT(*) FROM " & t & " WHERE ID = 'AB' AND ON_DATE >= '2024-3-01' AND YEAR(ON_DATE) = 2024 AND MONTH(ON_DATE) = 3 AND QTY = '1'"))
        ' DELETE without FROM and GETDATE() both work. The 2024 row lies in the past, so Ab is
        ' removed.
        Assert.Equal(1, DbUtil.ExecuteSql(Sys.Params(), "DELETE " & t & " WHERE ON_DATE < GETDATE() AND ID = 'ab'"))
    End Sub

End Class
