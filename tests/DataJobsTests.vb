Imports DBCommon
Imports DBBase
Imports Xunit

' D1-D10: the data layers' jobs on a table the tests make with a GO script (D7), with its TDM and TIDF rows.
Public Class DataJobsTests

    ''' <summary>
    ''' These sysParams are built once and shared by every test and by Count. Their mode "0" is the
    ''' default of Sys.Params, and with it the calls go to the database directly rather than through
    ''' the web service.
    ''' </summary>
    Private Shared ReadOnly sp() As String = Sys.Params()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It drops TTEST
    ''' and rebuilds it empty, and puts back its TDM and TIDF rows, so the TT_ID counter starts
    ''' again at 7 and NO_SUCH_COL has no counter row. The separators appear as "GO", "go" and " GO
    ''' ", and ExecuteGoSql takes each of them as a separator. The last batch holds two INSERTs with
    ''' no separator between them. TDM marks TT_ID as the key, TT_CODE as the business key and
    ''' TT_ACTIVE as the 'AC' column that BusinessDelete sets to 'N'.
    ''' </summary>
    Public Sub New()
        Assert.True(AppDB.ExecuteGoSql(sp, "DROP TABLE IF EXISTS TTEST" & vbLf & "GO" & vbLf &
            "CREATE TABLE TTEST (TT_ID varchar(20) NOT NULL PRIMARY KEY, TT_CODE varchar(20) NOT NULL, TT_QTY int NULL, TT_ACTIVE char(1) NULL)" & vbLf & "go" & vbLf &
            "DELETE FROM TDM WHERE DM_TABLE = 'TTEST'; DELETE FROM TIDF WHERE IDF_COL IN ('TT_ID', 'NO_SUCH_COL')" & vbLf & " GO " & vbLf &
            "INSERT INTO TDM (DM_TABLE, DM_COL, DM_COL_TYPE, DM_KEY, DM_BUSINESS_KEY, DM_ESPECIAL_COL) VALUES ('TTEST', 'TT_ID', 'S', 1, 0, NULL), ('TTEST', 'TT_CODE', 'S', 0, 1, NULL), ('TTEST', 'TT_ACTIVE', 'S', 0, 0, 'AC')" & vbLf &
            "INSERT INTO TIDF (IDF_SITE, IDF_COL, IDF_TABLE, IDF_PREFIX, IDF_SUFFIX, IDF_LENGTH, IDF_VALUE, IDF_STEP) VALUES ('S0001', 'TT_ID', 'TTEST', 'T', 'X', 5, 7, 3)"))
    End Sub

    ''' <summary>
    ''' Counts the TTEST rows that match a raw condition pasted after WHERE. The default "1=1"
    ''' counts every row.
    ''' </summary>
    Private Shared Function Count(Optional ByVal where As String = "1=1") As Integer
        Return CInt(DbUtil.ExecuteScalar(sp, "SELECT COUNT(*) FROM TTEST WHERE " & where))
    End Function

    <Fact>
    Public Sub ReadsPagesReadersAndTheServerDate()
        DbUtil.ExecuteSql(sp, "INSERT INTO TTEST (TT_ID, TT_CODE) VALUES ('a', 'A'), ('b', 'B'), ('c', 'C')")
        ' Page 2 at 2 rows per page, over the ordered rows a, b and c, holds only c.
        Dim page As DataSet = DbUtil.GetDataSetPage(sp, DbUtil.GetDataSet(sp, "SELECT * FROM TTEST ORDER BY TT_ID"), 2, 2)
        Assert.Equal("c", page.Tables(0).Rows.Cast(Of DataRow).Single()("TT_ID"))
        Using dr As IDataReader = DbUtil.GetDataReader(sp, "SELECT TT_CODE FROM TTEST WHERE TT_ID = 'b'")
            Assert.True(dr.Read())
            Assert.Equal("B", dr(0))
        End Using
        ' This compares the server's date with the local date, so it holds only while both clocks
        ' are on the same day.
        Assert.Equal(Date.Today, DbUtil.GetDbDateTime(sp).Date)
    End Sub

    <Fact>
    Public Sub StaleRowRaisesItsCodedError()
        DbUtil.ExecuteSql(sp, "INSERT INTO TTEST (TT_ID, TT_CODE, TT_QTY) VALUES ('a', 'A', 1)")
        Dim ds As DataSet = DbUtil.GetDataSet(sp, "SELECT * FROM TTEST", "TTEST")
        ' The DataSet still holds TT_QTY 1 as the row's original value. This direct UPDATE makes
        ' that value stale.
        DbUtil.ExecuteSql(sp, "UPDATE TTEST SET TT_QTY = 2")
        ds.Tables(0).Rows(0)("TT_QTY") = 3
        ' The save of 3 is refused with the coded message, whose {1} stays unfilled.
        Dim ex = Assert.Throws(Of ACException)(Function() DbUtil.CommonManipulate(sp, ds))
        Assert.Equal("表{1}的数据已经被其他人更新过，请重新查询后再修改！", ex.Message)
        ' The refused save writes nothing, so the row keeps the 2 from the direct UPDATE.
        Assert.Equal(1, Count("TT_QTY = 2"))
    End Sub

    <Fact>
    Public Sub IdsTakePrefixPaddingStepAndSuffix()
        ' The TIDF rule moves the counter 7 on by the step 3 before using it, giving 10. That is
        ' padded to length 5 as 00010 and placed between prefix T and suffix X. The next call
        ' gives 10 + 3 = 13.
        Assert.Equal("T00010X", IDGenerator.GenerateID(sp, "TT_ID"))
        Assert.Equal("T00013X", IDGenerator.GenerateID(sp, "TT_ID"))
        ' A column without a rule gets the step after 1, padded to four, and goes on from there.
        Assert.Equal("0002", IDGenerator.GenerateID(sp, "NO_SUCH_COL"))
        Assert.Equal("0003", IDGenerator.GenerateID(sp, "NO_SUCH_COL"))
    End Sub

    <Fact>
    Public Sub AddNewGeneratesKeysAndMendsTheCounterAfterADuplicate()
        ' The Nothing entry and the entry without 〓 do not stop the add. The key comes from the
        ' TIDF rule, and the returned DataSet carries the new row with T00010X.
        Dim ds As DataSet = AppDB.AddNew(sp, "TTEST", "TT_ID", New String() {"TT_CODE〓A", "TT_QTY〓5", Nothing, "ignored"})
        Assert.Equal("T00010X", ds.Tables(0).Rows(0)("TT_ID"))
        ' Rows by fields, and (for ReDim Preserve) fields by rows.
        AppDB.AddNew(sp, "TTEST", "TT_ID", New String(,) {{"TT_CODE〓B", "TT_QTY〓1"}, {"TT_CODE〓C", "TT_QTY〓2"}})
        ' Each new row takes the next step: B gets T00013X and C gets T00016X. The single row
        ' built from D and 3 gets T00019X.
        AppDB.AddNewReDim(sp, "TTEST", "TT_ID", New String(,) {{"TT_CODE〓D"}, {"TT_QTY〓3"}})
        ' The four rows are A, B, C and D.
        Assert.Equal(4, Count())
        Assert.Equal(1, Count("TT_ID = 'T00016X' AND TT_CODE = 'C'"))
        Assert.Equal(1, Count("TT_ID = 'T00019X' AND TT_QTY = 3"))
        ' A key that is taken already: the error says so, and the counter is set from the table.
        DbUtil.ExecuteSql(sp, "INSERT INTO TTEST (TT_ID, TT_CODE) VALUES ('T00022X', 'D')")
        ' The counter stands at 19, so the next key is T00022X, which the direct INSERT has
        ' already taken. The ACException carries the server's PRIMARY KEY text.
        Dim ex = Assert.Throws(Of ACException)(Function() AppDB.AddNew(sp, "TTEST", "TT_ID", New String() {"TT_CODE〓E"}))
        Assert.Contains("PRIMARY KEY", ex.Message)
        ' After the failed add the counter reads 22, the number of the taken key T00022X.
        Assert.Equal(CObj(22), DbUtil.ExecuteScalar(sp, "SELECT IDF_VALUE FROM TIDF WHERE IDF_COL = 'TT_ID'"))
    End Sub

    <Fact>
    Public Sub UpdatesAndDeletesRows()
        DbUtil.ExecuteSql(sp, "INSERT INTO TTEST (TT_ID, TT_CODE, TT_QTY) VALUES ('a', 'A', 1), ('b', 'B', 1)")
        ' This form takes a raw condition for its WHERE. The call below takes a column and a
        ' value, and here updates the row whose TT_ID is b.
        AppDB.UpdateData(sp, "TTEST", "TT_CODE = 'A'", New String() {"TT_QTY〓7"})
        AppDB.UpdateData(sp, "TTEST", "TT_ID", "b", False, New String() {"TT_QTY〓8"})
        Assert.Equal(1, Count("TT_ID = 'a' AND TT_QTY = 7"))
        Assert.Equal(1, Count("TT_ID = 'b' AND TT_QTY = 8"))
        ' DelData returns the number of rows it removed.
        Assert.Equal(1, AppDB.DelData(sp, "TTEST", "TT_ID", "a"))
        Assert.Equal(1, Count())
    End Sub

    <Fact>
    Public Sub QueriesByConditionsAndSeveralStatements()
        DbUtil.ExecuteSql(sp, "INSERT INTO TTEST (TT_ID, TT_CODE, TT_QTY) VALUES ('a', 'A', 1), ('b', 'B', 2), ('c', 'C', 3)")
        Dim cc As New ConditionCollection()
        ' TT_QTY > 1 keeps b and c. The second condition, TT_CODE != 'c', then drops C as well,
        ' because the server compares 'C' and 'c' as equal, which leaves only b.
        cc.Add(New ConditionItem() With {.FldName = "TT_QTY", .FldValue = "1", .CompareOp = CompareOp.GreaterThan, .FldDataType = FieldDataType.FldNumber, .LogicOp = LogicOp.And})
        cc.Add(New ConditionItem() With {.FldName = "TT_CODE", .FldValue = "c", .CompareOp = CompareOp.NotEqual, .FldDataType = FieldDataType.FldString, .LogicOp = LogicOp.And})
        Assert.Equal("b", AppDB.QueryData(sp, cc, "TTEST").Tables(0).Rows.Cast(Of DataRow).Single()("TT_ID"))
        ' Both the statements and the table names are split on "|" and paired in order. The UPDATE
        ' runs before the last SELECT, so ALL shows all three rows at 9.
        Dim ds As DataSet = AppDB.getMulDataSet(sp, "SELECT * FROM TTEST WHERE TT_ID = 'a'|UPDATE TTEST SET TT_QTY = 9|SELECT * FROM TTEST", "A|U|ALL")
        Assert.Equal(1, ds.Tables("A").Rows.Count)
        Assert.Equal(3, ds.Tables("ALL").Select("TT_QTY = 9").Length)
        ' GetStruct gives TTEST's columns in their CREATE TABLE order, so index 3 is TT_ACTIVE.
        Assert.Equal("TT_ACTIVE", AppDB.GetStruct(sp, "TTEST").Tables("TTEST").Columns(3).ColumnName)
    End Sub

    <Fact>
    Public Sub BusinessBaseAddsFindsMarksAndDeletes()
        Dim biz As New DBase("TTEST")
        Dim ds As DataSet = biz.GetStruct(sp)
        ' The values fill TT_ID, TT_CODE, TT_QTY and TT_ACTIVE in order. On Add, the blank key is
        ' replaced by the TIDF key.
        ds.Tables(0).Rows.Add("", "A", 1, "Y")
        Assert.Equal("T00010X", biz.Add(sp, ds).Tables(0).Rows(0)("TT_ID"))
        Dim key As New FieldCollection()
        key.Add(New Field() With {.FldName = "TT_ID", .FldValue = "T00010X", .FldDataType = FieldDataType.FldString})
        Assert.Equal("A", biz.GetItemByKey(sp, key).Tables(0).Rows(0)("TT_CODE"))
        ' A business delete marks the row inactive and keeps it.
        biz.BusinessDelete(sp, key)
        Assert.Equal(1, Count("TT_ACTIVE = 'N'"))
        ' Delete removes the row that BusinessDelete kept.
        biz.Delete(sp, key)
        Assert.Equal(0, biz.GetRecordCount(sp))
    End Sub

    <Fact>
    Public Sub TableAccessPagesAndAuditsAddsAndDeletes()
        ' Row d is the only inactive row.
        DbUtil.ExecuteSql(sp, "INSERT INTO TTEST (TT_ID, TT_CODE, TT_ACTIVE) VALUES ('a', 'A', 'Y'), ('b', 'B', 'Y'), ('c', 'C', 'Y'), ('d', 'D', 'N')")
        Dim dal As New DBBase.DalBase("TTEST", sp)
        ' The constructor does not clear TSYS_LOG, so the log counts are taken before the calls
        ' and compared as differences.
        Dim adds As Integer = CInt(DbUtil.ExecuteScalar(sp, "SELECT COUNT(*) FROM TSYS_LOG WHERE SYS_LOG_TABLE = 'TTEST' AND SYS_LOG_ACTION = 'ADD'"))
        ' The list leaves the inactive row out, and an add after it still takes its key from the TIDF rule.
        Assert.Equal("c", dal.GetList(sp, 2, 2).Tables(0).Rows.Cast(Of DataRow).Single()("TT_ID"))
        Dim ds As DataSet = dal.GetStruct(sp)
        ds.Tables(0).Rows.Add(ds.Tables(0).NewRow())
        ds.Tables(0).Rows(0)("TT_CODE") = "E"
        Assert.Equal("T00010X", dal.Add(sp, ds).Tables(0).Rows(0)("TT_ID"))
        ds.Tables(0).Rows(0)("TT_CODE") = "A"
        ' Adding the same DataSet again, now with TT_CODE A, raises an ACException.
        Assert.Throws(Of ACException)(Function() dal.Add(sp, ds))
        ' Only the first add shows up in the log, so the failed add wrote no ADD row.
        Assert.Equal(adds + 1, CInt(DbUtil.ExecuteScalar(sp, "SELECT COUNT(*) FROM TSYS_LOG WHERE SYS_LOG_TABLE = 'TTEST' AND SYS_LOG_ACTION = 'ADD'")))
        Dim key As New FieldCollection()
        key.Add(New Field() With {.FldName = "TT_ID", .FldValue = "b", .FldDataType = FieldDataType.FldString})
        Dim before As Integer = CInt(DbUtil.ExecuteScalar(sp, "SELECT COUNT(*) FROM TSYS_LOG WHERE SYS_LOG_TABLE = 'TTEST' AND SYS_LOG_ACTION = 'DELETE'"))
        Assert.True(dal.Delete(sp, key))
        ' GetRecordCount also counts the inactive row d: a, c, d and T00010X make 4, while GetList
        ' leaves d out.
        Assert.Equal(4, dal.GetRecordCount(sp))
        ' The log row carries the user from sysParams index 1, U0001.
        Assert.Equal(before + 1, CInt(DbUtil.ExecuteScalar(sp, "SELECT COUNT(*) FROM TSYS_LOG WHERE SYS_LOG_TABLE = 'TTEST' AND SYS_LOG_ACTION = 'DELETE' AND SYS_LOG_USER = 'U0001'")))
    End Sub

    <Fact>
    Public Sub ClientServerModeGoesThroughTheWebService()
        ' Mode "1" sends the calls to the web service at the URL in sysParams index 7.
        Dim cs() As String = Sys.Params("1")
        Dim ws As DBBase.localhost.WebService = Nothing
        ' ws is passed by reference and comes back holding the proxy the call used.
        AppDB.AddNew(cs, "TTEST", "TT_ID", New String() {"TT_CODE〓W"}, True, ws)
        Assert.NotNull(ws)
        Dim ds As DataSet = AppDB.getDataSet(Sys.Params("1"), "SELECT * FROM TTEST")
        Assert.Equal("T00010X", ds.Tables(0).Rows(0)("TT_ID"))
        ' The row written through the service is in the same table that the direct Count reads.
        Assert.Equal(1, Count("TT_CODE = 'W'"))
        ' An error raised by the server's SQL comes back as an ACException that holds the server's
        ' own message.
        Dim ex = Assert.Throws(Of ACException)(Function() AppDB.ExecuteSql(Sys.Params("1"), "UPDATE NO_SUCH_TABLE SET A = 1"))
        Assert.Contains("Invalid object name 'NO_SUCH_TABLE'", ex.Message)
    End Sub

End Class
