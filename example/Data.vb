' DBCommon's and DBBase's jobs D1-D12 (see README), on tables of db/ or of example/data/demo.sql.
Imports DBCommon
Imports DBBase

Module Data

    ''' <summary>
    ''' Returns False for a job it does not know, so that Program.Main can try the next module, and
    ''' True once the job has run; sp comes fresh from Program.SysParams on every call.
    ''' </summary>
    Function Run(ByVal job As String, ByVal args() As String) As Boolean
        Dim sp() As String = Program.SysParams()
        ' D10 takes the real job from its first argument and shifts the rest, so "D10 D1 select
        ' ..." runs D1 with sp(6) set to "1"; D10 therefore needs at least one argument.
        If job = "D10" Then
            ' The same AppDB calls through the data web service (C/S mode).
            sp(6) = "1"
            job = args(0).ToUpper()
            args = args.Skip(1).ToArray()
        End If
        Select Case job
            Case "D1"
                ' Text that starts with SELECT after trimming, in any case, is run as a query;
                ' anything else goes to ExecuteSql, which prints the affected row count.
                If args(0).Trim().ToUpper().StartsWith("SELECT") Then
                    ' Given two more numbers, the same page is fetched in two ways: by GetDataSet
                    ' with table name "T", and by paging a full result through GetDataSetPage.
                    If args.Length > 2 Then
                        Show(DbUtil.GetDataSet(sp, args(0), "T", CInt(args(1)), CInt(args(2))))
                        Show(DbUtil.GetDataSetPage(sp, DbUtil.GetDataSet(sp, args(0)), CInt(args(1)), CInt(args(2))))
                    Else
                        Show(DbUtil.GetDataSet(sp, args(0)))
                    End If
                    Console.WriteLine("scalar: " & Convert.ToString(DbUtil.ExecuteScalar(sp, args(0))))
                    ' Using disposes the reader; only the first column of the first row is
                    ' printed.
                    Using dr As IDataReader = DbUtil.GetDataReader(sp, args(0))
                        Console.WriteLine("reader: " & If(dr.Read(), Convert.ToString(dr(0)), "(no row)"))
                    End Using
                Else
                    Console.WriteLine("rows: " & DbUtil.ExecuteSql(sp, args(0)))
                End If
                Console.WriteLine("db time: " & DbUtil.GetDbDateTime(sp).ToString("yyyy-MM-dd"))
            Case "D2"
                ' <table> <key column> key=col:value... ; a value "-" deletes the row
                Dim ds As DataSet = DbUtil.GetDataSet(sp, "SELECT * FROM " & args(0), args(0))
                For Each change As String In args.Skip(2)
                    ' The key is the text before the first '='. The value is everything after that
                    ' '=', so "7=NAME:Ann,AGE:3" gives key "7" and value "NAME:Ann,AGE:3".
                    Dim key As String = change.Split("="c)(0)
                    ' The key is compared to the key column as a quoted string literal; only the
                    ' first matching row is used.
                    Dim rows() As DataRow = ds.Tables(0).Select(args(1) & " = '" & key & "'")
                    Dim row As DataRow = If(rows.Length > 0, rows(0), Nothing)
                    Dim value As String = change.Substring(key.Length + 1)
                    If value = "-" Then
                        row.Delete()
                        Continue For
                    End If
                    ' An unknown key adds a new row with only its key column set before the pairs
                    ' are applied.
                    If row Is Nothing Then
                        row = ds.Tables(0).NewRow()
                        row(args(1)) = key
                        ds.Tables(0).Rows.Add(row)
                    End If
                    ' Each comma-separated col:value pair sets one column. Only the piece between
                    ' the first and second ':' is stored, so a value containing a colon is cut
                    ' short.
                    For Each pair As String In value.Split(","c)
                        row(pair.Split(":"c)(0)) = pair.Split(":"c)(1)
                    Next
                Next
                AppDB.CommonManipulate(sp, ds)
                Show(DbUtil.GetDataSet(sp, "SELECT * FROM " & args(0)))
            Case "D3"
                ' Prints as many new IDs as the optional second argument asks for, one by default.
                For i As Integer = 1 To If(args.Length > 1, CInt(args(1)), 1)
                    Console.WriteLine(IDGenerator.GenerateID(sp, args(0)))
                Next
            Case "D4"
                ' <table> <key columns> col=value...
                Show(AppDB.AddNew(sp, args(0), args(1), Pairs(args.Skip(2))))
            Case "D5"
                ' update <table> <where> col=value... | delete <table> <column> <value>
                If args(0) = "update" Then
                    Show(AppDB.UpdateData(sp, args(1), args(2), Pairs(args.Skip(3))))
                Else
                    Console.WriteLine("deleted: " & AppDB.DelData(sp, args(1), args(2), args(3)))
                End If
            Case "D6"
                ' <table> col=value... (equal conditions joined by AND)
                Dim cc As New ConditionCollection()
                For Each pair As String In args.Skip(1)
                    ' Each col=value becomes an equality condition typed as a string; all of them
                    ' are joined with AND.
                    cc.Add(New ConditionItem() With {.FldName = pair.Split("="c)(0), .FldValue = pair.Split("="c)(1), .CompareOp = CompareOp.Equal, .FldDataType = FieldDataType.FldString, .LogicOp = LogicOp.And})
                Next
                Show(AppDB.QueryData(sp, cc, args(0)))
                Show(AppDB.GetStruct(sp, args(0)))
            Case "D7"
                ' <script file> with GO batches
                Console.WriteLine("script: " & AppDB.ExecuteGoSql(sp, IO.File.ReadAllText(args(0))))
            Case "D8"
                ' <table> add col=value... | get key=value | delete key=value | bdelete key=value | list
                Dim biz As New DBase(args(0))
                Select Case args(1)
                    Case "add" : Show(biz.Add(sp, WithRow(biz.GetStruct(sp), args.Skip(2))))
                    Case "get" : Show(biz.GetItemByKey(sp, Fields(args(2))))
                    Case "delete" : Console.WriteLine("deleted: " & biz.Delete(sp, Fields(args(2))))
                    Case "bdelete" : Console.WriteLine("business deleted: " & biz.BusinessDelete(sp, Fields(args(2))))
                End Select
                Show(biz.GetList(sp))
                Console.WriteLine("count: " & biz.GetRecordCount(sp))
            Case "D9"
                ' <table> [page size] [page no] | add col=value... | delete key=value: DBBase's DalBase, then the table's audit log
                Dim dal As New DBBase.DalBase(args(0), sp)
                Select Case If(args.Length > 1, args(1), "")
                    Case "add" : Show(dal.Add(sp, WithRow(dal.GetStruct(sp), args.Skip(2))))
                    Case "delete" : Console.WriteLine("deleted: " & dal.Delete(sp, Fields(args(2))))
                End Select
                ' The list is paged only when the second argument is numeric and a third exists.
                ' "add" and "delete" are not numeric, so after them the full list prints.
                Show(If(args.Length > 2 AndAlso IsNumeric(args(1)), dal.GetList(sp, CInt(args(1)), CInt(args(2))), dal.GetList(sp)))
                Console.WriteLine("count: " & dal.GetRecordCount(sp))
                Console.WriteLine("audit log (TSYS_LOG):")
                ' Reads the audit entries TSYS_LOG holds for this table, ordered by SYS_LOG_ID.
                Dim log As New ConditionCollection()
                log.Add(New ConditionItem() With {.FldName = "SYS_LOG_TABLE", .FldValue = args(0), .CompareOp = CompareOp.Equal, .FldDataType = FieldDataType.FldString, .LogicOp = LogicOp.And})
                Show(AppDB.QueryData(sp, log, "TSYS_LOG", "SYS_LOG_ID, SYS_LOG_ACTION, SYS_LOG_USER", "", "ORDER BY SYS_LOG_ID"))
            Case "D11"
                ' Two ACException instances are built from the same text: one only to print its
                ' Message, the other to pass to WriteToFile.
                Console.WriteLine(New ACException(sp, args(0)).Message)
                ApplicationLog.WriteToFile(sp, New ACException(sp, args(0)), "example D11")
                Console.WriteLine("logged to " & Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE"))
            Case "D12"
                ' With no argument, the BaseDbConnectionString setting is read.
                Console.WriteLine(ServerConfig.ReadSysConfig(sp, If(args.Length > 0, args(0), "BaseDbConnectionString")))
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Every '=' in each argument becomes 〓, the pair form AddNew and UpdateData take here, so
    ''' "NAME=a=b" becomes "NAME〓a〓b".
    ''' </summary>
    Private Function Pairs(ByVal args As IEnumerable(Of String)) As String()
        Return args.Select(Function(a) a.Replace("=", "〓")).ToArray()
    End Function

    ''' <summary>The table's structure with one row of the given col=value pairs added.</summary>
    Private Function WithRow(ByVal ds As DataSet, ByVal pairs As IEnumerable(Of String)) As DataSet
        ' Only the piece between the first and second '=' is stored, so values containing '=' are
        ' cut; the row is added to the structure DataSet that is returned.
        Dim row As DataRow = ds.Tables(0).NewRow()
        For Each pair As String In pairs
            row(pair.Split("="c)(0)) = pair.Split("="c)(1)
        Next
        ds.Tables(0).Rows.Add(row)
        Return ds
    End Function

    ''' <summary>
    ''' Builds a one-field, string-typed condition from key=value for DBase and DalBase lookups and
    ''' deletes.
    ''' </summary>
    Private Function Fields(ByVal pair As String) As FieldCollection
        Dim fc As New FieldCollection()
        fc.Add(New Field() With {.FldName = pair.Split("="c)(0), .FldValue = pair.Split("="c)(1), .FldDataType = FieldDataType.FldString})
        Return fc
    End Function

    ''' <summary>
    ''' Prints every table in the DataSet, each row as col=value joined by " | "; Convert.ToString
    ''' turns DBNull into an empty string.
    ''' </summary>
    Sub Show(ByVal ds As DataSet)
        For Each t As DataTable In ds.Tables
            Console.WriteLine("[" & t.TableName & "] " & t.Rows.Count & " row(s)")
            For Each r As DataRow In t.Rows
                Console.WriteLine("  " & String.Join(" | ", t.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & "=" & Convert.ToString(r(c)))))
            Next
        Next
    End Sub

End Module
