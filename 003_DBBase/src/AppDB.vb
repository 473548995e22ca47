Imports System.Data.SqlClient
Imports System.Globalization

''' <summary>
''' 基础数据库操作类
''' </summary>
Public Class AppDB

    ''' <summary>
    ''' 添加一行记录，对应的表中自动产生主数据
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Table">表名</param>
    ''' <param name="Key">表中主数据字段的名字，多个key用英文逗号联接</param>
    ''' <param name="FieldAndValue">要添加的字段名和对应的内容，”〓”用来分割字段名和值,赋值与字段顺序无关，只要按”〓”分割成功的才赋值</param>
    ''' <param name="BooSure">是否立即操作数据库，缺省立即操作</param>
    ''' <returns>系统自动生成所加行主键字段的DataSet</returns>
    ''' <remarks>添加一记录，记录中相关的主字段由系统自动生成</remarks>
    Public Shared Function AddNew(ByVal sysParams() As String, ByVal Table As String, ByVal Key As String, _
    ByVal FieldAndValue() As String, Optional ByVal BooSure As Boolean = True, Optional ByRef WS As localhost.WebService = Nothing) _
    As DataSet
        Try
            Dim ds As DataSet = Nothing
            ' sysParams(6) selects the data path: "0" calls DbUtil directly, while "1" and every
            ' other value go through a localhost.WebService proxy. The "1" branch and the final
            ' Else branch run the same calls.
            Dim sFlag As String = sysParams(6)

            If sFlag = "0" Then '直连数据库
                ' The "where 1=2" filter matches no rows, so the returned table has the column
                ' schema of Table but no data. NewRow below depends on ds.Tables(0) having exactly
                ' that schema.
                ds = DbUtil.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
            ElseIf sFlag = "1" Then     'C/S 模式
                ' WS is ByRef. When the caller passes a variable holding Nothing, a proxy is built
                ' here and written back, so the caller can hand the same proxy to later calls. The
                ' write-back step further down in this method also reuses it instead of building a
                ' second one.
                If WS Is Nothing Then
                    ' The setting is assigned before New, so the proxy is constructed while the
                    ' setting holds sysParams(7).
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                End If
            End If
            ' NewRow creates a detached row with the table's columns. It stays detached until
            ' Rows.Add, so an exception while filling it leaves ds.Tables(0) without a half-filled
            ' row.
            Dim dr As DataRow = ds.Tables(0).NewRow()
            If Key <> "" Then
                ' Key is split on commas and empty pieces are skipped, so "ID,CODE," fills two
                ' columns and "" fills none. Each named column gets IDGenerator.GenerateID for
                ' that column name. A name missing from the schema throws and goes to the Catch.
                Dim aryPK() As String = Key.Split(",")
                For j As Integer = 0 To aryPK.Length - 1
                    If aryPK(j) <> "" Then dr(aryPK(j)) = IDGenerator.GenerateID(sysParams, aryPK(j))
                Next
            End If
            ' Entries that are Nothing are skipped, so a partly filled array is accepted. Order
            ' does not matter because each entry names its own column.
            For Each Field As String In FieldAndValue
                If Not Field Is Nothing Then
                    ' An entry is used only when the separator comes after at least one character.
                    ' "NAME〓Tom" sets NAME to "Tom", while "〓Tom" (index 0) and "NAME" (index -1)
                    ' are skipped without error.
                    If Field.IndexOf("〓") > 0 Then
                        Dim Fieldend() As String = Field.Split("〓")
                        ' Only the first two split pieces are used, so "NOTE〓a〓b" stores "a". The
                        ' value is assigned as text and left to the DataColumn to convert. A later
                        ' entry with the same name overwrites an earlier one, including a
                        ' generated key.
                        dr(Fieldend(0)) = CType(Fieldend(1), String)
                    End If
                End If
            Next
            ' Adding the row gives it the Added state, which is the change the write-back call
            ' below receives.
            ds.Tables(0).Rows.Add(dr)
            ' With BooSure False nothing is written. The returned ds still holds the added row, so
            ' it can be passed later to the AddNew(sysParams, ds) overload or to CommonManipulate.
            If BooSure Then
                Dim sDbRun As String = sysParams(6)

                If sDbRun = "0" Then '直连数据库
                    DbUtil.CommonManipulate(sysParams, ds)
                ElseIf sDbRun = "1" Then     'C/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                Else    'B/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                End If
            End If
            Return ds
        Catch ex As Exception
            ' StrMethod is a fixed label passed to the log to mark where the error was raised.
            Dim StrMethod As String = "Public Shared Function AddNew(ByVal sysParams As String(), ByVal Table As String, ByVal Key As String, ByVal FieldAndValue As String(), Optional ByVal BooSure As Boolean = True) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            ' A message containing "PRIMARY KEY" is treated as a clash on a key column. DoWithTIDF
            ' then rewrites the TIDF counters for every column in Key from the table's current
            ' highest values. If DoWithTIDF itself throws, its ACException replaces the one below.
            If ex.Message.IndexOf("PRIMARY KEY") > -1 Then
                DoWithTIDF(sysParams, Table, Key)
            End If
            ' The caller always receives an ACException carrying the original message. The
            ' appended text asks for a retry; for key clashes that retry comes after the TIDF
            ' reset above.
            Throw New ACException(ex.Message & vbCrLf & vbCrLf & "系统已处理，请重试！")
        End Try
    End Function

    ''' <summary>
    ''' 添加多行记录，对应的表中自动产生主数据
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Table">表名</param>
    ''' <param name="Key">表中主数据字段的名字，多个key用英文逗号联接</param>
    ''' <param name="FieldAndValue">字段和值数组的第一维大小等于添加的行数，第二维大小等于表的字段个数，“〓”用来分割字段名和值</param>
    ''' <param name="BooSure">是否立即操作数据库，缺省立即操作</param>
    ''' <returns>增加行后的DataSet</returns>
    ''' <remarks>添加多条记录，记录中相关的主字段由系统自动生成</remarks>
    Public Shared Function AddNew(ByVal sysParams() As String, ByVal Table As String, ByVal Key As String, _
                                  ByVal FieldAndValue(,) As String, Optional ByVal BooSure As Boolean = True, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        ' Same flow as the one-row overload, but FieldAndValue(i, j) is read as row i, field j.
        ' For example, a String(2, 5) array describes three candidate rows of up to six fields
        ' each.
        Try
            Dim ds As DataSet = Nothing
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                End If
            End If
            Dim dr As DataRow = Nothing
            ' GetUpperBound(0) is the last row index, so the loop makes one pass per entry of the
            ' first dimension.
            For i As Integer = 0 To FieldAndValue.GetUpperBound(0)
                Try
                    dr = ds.Tables(0).NewRow()
                    ' Keys are generated before the fields are examined. GenerateID is therefore
                    ' called even for a row that is dropped below for having no usable field.
                    If Key <> "" Then
                        Dim aryPK() As String = Key.Split(",")
                        For j As Integer = 0 To aryPK.Length - 1
                            If aryPK(j) <> "" Then dr(aryPK(j)) = IDGenerator.GenerateID(sysParams, aryPK(j))
                        Next
                    End If
                    ' bFlag records whether any cell of this row had the separator after its first
                    ' character. Rows made only of Nothing, empty or separator-less cells are not
                    ' added, so unused rows in an oversized array produce nothing.
                    Dim bFlag As Boolean = False
                    For j As Integer = 0 To FieldAndValue.GetUpperBound(1)
                        If Not FieldAndValue(i, j) Is Nothing Then
                            Dim Field As String = FieldAndValue(i, j)
                            If Not Field Is Nothing Then
                                If Field.IndexOf("〓") > 0 Then
                                    Dim Fieldend() As String = Field.Split("〓")
                                    ' Unlike the one-row overload, the field name is trimmed, so "
                                    ' NAME 〓Tom" sets NAME. The value keeps any spaces it had.
                                    dr(Fieldend(0).Trim) = CType(Fieldend(1), String)
                                    bFlag = True
                                End If
                            End If
                        End If
                    Next
                    If bFlag Then
                        If Not dr Is Nothing Then ds.Tables(0).Rows.Add(dr)
                    End If
                Catch ex1 As Exception
                    ' An error while building or adding row i is logged under this label and
                    ' rethrown as an ACException. The outer Catch then logs it again and runs the
                    ' PRIMARY KEY check on its message.
                    Dim StrMethod1 As String = "00010101 ds.Tables(0).Rows.Add(dr) error"
                    ApplicationLog.WriteToFile(sysParams, ex1, StrMethod1, Nothing)
                    Throw New ACException(ex1.Message)
                End Try
            Next

            ' BooSure governs the write-back as in the one-row overload. All rows added above go
            ' out together in one CommonManipulate call.
            If BooSure Then
                Dim sFlag1 As String = sysParams(6)
                ' Only "0" is tested here. Every other mode, including "1", takes the proxy
                ' branch, which matches the two identical proxy branches used for the read.
                If sFlag1 = "0" Then '直连数据库
                    DbUtil.CommonManipulate(sysParams, ds)
                Else    'C/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "Public Shared Function AddNew(ByVal sysParams As String(), ByVal Table As String, ByVal Key As String, ByVal FieldAndValue As String(,), Optional ByVal BooSure As Boolean = True) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            If ex.Message.IndexOf("PRIMARY KEY") > -1 Then
                DoWithTIDF(sysParams, Table, Key)
            End If
            Throw New ACException(ex.Message & vbCrLf & vbCrLf & "系统已处理，请重试！")
        End Try
    End Function

    ''' <summary>
    ''' This is the transposed form of the two-dimensional AddNew: FieldAndValue(j, i) is field j of
    ''' row i, so the second dimension counts rows. A String(5, 2) array yields up to three rows of
    ''' up to six fields. Rows can then be appended with ReDim Preserve, which can resize only the
    ''' last dimension.
    ''' </summary>
    Public Shared Function AddNewReDim(ByVal sysParams() As String, ByVal Table As String, ByVal Key As String, _
                                 ByVal FieldAndValue(,) As String, Optional ByVal BooSure As Boolean = True, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        Try
            Dim ds As DataSet = Nothing
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, "select * from " & Table & " where 1=2", Table)
                End If
            End If
            Dim dr As DataRow = Nothing
            ' The outer loop walks the second dimension (rows) and the inner loop walks the first
            ' (fields). Swapping the bounds without swapping the indexes in FieldAndValue(j, i)
            ' would read the wrong cells or go out of range.
            For i As Integer = 0 To FieldAndValue.GetUpperBound(1)
                Try
                    dr = ds.Tables(0).NewRow()
                    If Key <> "" Then
                        Dim aryPK() As String = Key.Split(",")
                        For j As Integer = 0 To aryPK.Length - 1
                            If aryPK(j) <> "" Then dr(aryPK(j)) = IDGenerator.GenerateID(sysParams, aryPK(j))
                        Next
                    End If
                    Dim bFlag As Boolean = False
                    For j As Integer = 0 To FieldAndValue.GetUpperBound(0)
                        If Not FieldAndValue(j, i) Is Nothing Then
                            Dim Field As String = FieldAndValue(j, i)
                            If Not Field Is Nothing Then
                                If Field.IndexOf("〓") > 0 Then
                                    Dim Fieldend() As String = Field.Split("〓")
                                    dr(Fieldend(0).Trim) = CType(Fieldend(1), String)
                                    bFlag = True
                                End If
                            End If
                        End If
                    Next
                    ' Same rule as in AddNew: a row is kept only when at least one of its cells
                    ' held a usable field.
                    If bFlag Then
                        If Not dr Is Nothing Then ds.Tables(0).Rows.Add(dr)
                    End If
                Catch ex1 As Exception
                    Dim StrMethod1 As String = "00010101 ds.Tables(0).Rows.Add(dr) error"
                    ApplicationLog.WriteToFile(sysParams, ex1, StrMethod1, Nothing)
                    Throw New ACException(ex1.Message)
                End Try
            Next

            If BooSure Then
                Dim sFlag1 As String = sysParams(6)
                If sFlag1 = "0" Then '直连数据库
                    DbUtil.CommonManipulate(sysParams, ds)
                Else    'C/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "Public Shared Function AddNew(ByVal sysParams As String(), ByVal Table As String, ByVal Key As String, ByVal FieldAndValue As String(,), Optional ByVal BooSure As Boolean = True) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            ' The error path matches AddNew: log the error, reset the TIDF counters on a "PRIMARY
            ' KEY" message, then rethrow with the retry text.
            If ex.Message.IndexOf("PRIMARY KEY") > -1 Then
                DoWithTIDF(sysParams, Table, Key)
            End If
            Throw New ACException(ex.Message & vbCrLf & vbCrLf & "系统已处理，请重试！")
        End Try
    End Function


    ''' <summary>
    ''' For each non-empty column in Key, reads that column's top value in Table. Its digits are
    ''' stored as idf_value in the TIDF row matching the column, the site in sysParams(0) and the
    ''' table. A column whose table has no rows is left unchanged.
    ''' </summary>
    Public Shared Function DoWithTIDF(ByVal sysParams() As String, ByVal Table As String, ByVal Key As String) As DataSet
        Try
            Dim ds As DataSet = Nothing
            For Each sKey As String In Key.Split(",")
                If sKey = "" Then Continue For
                ' TOP 1 with DESC returns the highest value in the column's own sort order. For a
                ' text column that is string order, so "PO9" sorts above "PO10".
                Dim SQL As String = "select  TOP 1 " & sKey & " from " & Table & " order by " & sKey & " DESC"
                ' getDataSet follows the same sysParams(6) routing as every other call here, so
                ' the reset runs in all modes. No WS is passed, so a proxy mode builds its own
                ' proxy.
                ds = getDataSet(sysParams, SQL)
                If ds.Tables(0).Rows.Count > 0 Then
                    ' GetNumbers keeps only the digit characters. A top value of "PO000123"
                    ' becomes "000123", CLng turns it into 123, and 123 is written to idf_value.
                    Dim iMax As Long = CLng(GetNumbers(ds.Tables(0).Rows(0).Item(sKey).ToString()))
                    ' Single quotes in the key, site and table name are doubled because they sit
                    ' inside string literals. iMax is a Long and is concatenated directly as a
                    ' number.
                    Dim sqlReset As String = "update TIDF set idf_value=" & iMax & " where idf_col ='" & Replace(sKey, "'", "''") & "' and idf_site='" & Replace(sysParams(0), "'", "''") & "' and idf_table='" & Replace(Table, "'", "''") & "'"
                    ExecuteSql(sysParams, sqlReset)
                End If
            Next
            ' The returned ds is the query result for the last non-empty key. When Key has no
            ' non-empty piece it is Nothing.
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "   Private Function DoWithTIDF(ByVal sysParams As String(), ByVal Table As String, ByVal Key As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the numeric characters of p_str in their original order, e.g. "A-12B3" gives "123".
    ''' When p_str is blank the result starts from "0", so "   " gives "0" instead of an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetNumbers(ByVal p_str As String) As String
        Dim strNumber As String = String.Empty
        ' Only the Else branch acts. A non-blank input starts from an empty string and gets no
        ' leading "0".
        If Not p_str Is Nothing AndAlso p_str.Trim <> "" Then
        Else
            strNumber = "0"
        End If
        For Each ch As Char In p_str
            If Char.IsNumber(ch) Then
                strNumber += ch.ToString
            End If
        Next
        Return strNumber
    End Function

    ''' <summary>
    ''' 添加一表数据,主键表中自动添加，注意：此Table中的表名不能用别称
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="ds">要添加的DataSet</param>
    ''' <returns>与ds同结构的增加行后的DataSet</returns>
    ''' <remarks>添加一数据集，记录中相关的主字段由系统自动生成</remarks>
    Public Shared Function AddNew(ByVal sysParams() As String, ByVal ds As DataSet, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        ' Sends ds unchanged to the CommonManipulate of the selected path and returns the same
        ' instance. No keys are generated here; the rows go out with whatever key values they
        ' already hold, such as those filled by AddNew called with BooSure False.
        Try
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                DbUtil.CommonManipulate(sysParams, ds)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    WebSer.CommonManipulate(sysParams, ds)
                    WS = WebSer
                Else
                    WS.CommonManipulate(sysParams, ds)
                End If
            Else    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    WebSer.CommonManipulate(sysParams, ds)
                    WS = WebSer
                Else
                    WS.CommonManipulate(sysParams, ds)
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "Public Shared Function AddNew(ByVal sysParams As String(), ByVal ds As DataSet) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 更改单行数据
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Table">表名</param>
    ''' <param name="KeyField">主键字段名</param>
    ''' <param name="KeyValue">主段值</param>
    ''' <param name="KeyBooNumber">主键是否数字型,是True,否False</param>
    ''' <param name="FieldAndValue">要更新的字段名和对应的内容，”〓”用来分割字段名和值</param>
    ''' <returns>属于Conlnk的从中间层返回的记录集DataSet</returns>
    ''' <remarks>基于主键的记录更新</remarks>
    Public Shared Function UpdateData(ByVal sysParams() As String, ByVal Table As String, ByVal KeyField As String, ByVal KeyValue As String, _
                                      ByVal KeyBooNumber As Boolean, ByVal FieldAndValue() As String, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        Try
            ' The key column and value are wrapped in a one-entry FieldCollection, which
            ' DbUtil.BuildAndSqlWhere turns into the WHERE text. KeyBooNumber picks FldNumber or
            ' FldString as the field's type for that builder.
            Dim fc As New FieldCollection
            Dim fld As New Field
            fld.FldName = KeyField
            If Not KeyBooNumber Then
                fld.FldDataType = FieldDataType.FldString
            Else
                fld.FldDataType = FieldDataType.FldNumber
            End If
            fld.FldValue = KeyValue
            fc.Add(fld)
            Dim sqlWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fc)
            Dim strsql As String = "select * from " & Table & " WHERE " & sqlWhere
            Dim ds As DataSet = Nothing
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetTable(sysParams, strsql, Table)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, strsql, Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, strsql, Table)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, strsql, Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, strsql, Table)
                End If
            End If
            ' When no row matches, nothing is edited or sent, and the returned ds holds an empty
            ' table. Callers can check ds.Tables(0).Rows.Count to tell an update from a miss.
            If ds.Tables(0).Rows.Count > 0 Then
                ' Only the first returned row is changed, even if the WHERE matched several.
                ' BeginEdit and EndEdit bracket the assignments so they land on the row together,
                ' and the row is then Modified for the write-back.
                ds.Tables(0).Rows(0).BeginEdit()
                For Each Field As String In FieldAndValue
                    If Not Field Is Nothing Then
                        If Field.IndexOf("〓") > 0 Then
                            Dim Fieldend() As String = Field.Split("〓")
                            ' Same separator rule as AddNew: only entries with the separator after
                            ' position 0 are applied, and each value goes in as text.
                            ds.Tables(0).Rows(0)(Fieldend(0)) = CType(Fieldend(1), String)
                        End If
                    End If
                Next
                ds.Tables(0).Rows(0).EndEdit()
                ' The write-back treats "0" as direct and every other mode as proxy, as the
                ' two-dimensional AddNew does.
                Dim sDbRun As String = sysParams(6)
                If sDbRun = "0" Then '直连数据库
                    DbUtil.CommonManipulate(sysParams, ds)
                Else    'C/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "DataSet UpdateData"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 更改表中单行数据到表中
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="ds">要更新的DataSet</param>
    ''' <returns>属于Conlnk的从中间层返回的记录集DataSet</returns>
    ''' <remarks>更新数据集</remarks>
    Public Shared Function CommonManipulate(ByVal sysParams() As String, ByVal ds As DataSet, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        Try
            ' Pure dispatch of ds to the CommonManipulate of the selected path. The caller's own
            ' ds instance is returned; any value the proxy's CommonManipulate returns is
            ' discarded.
            Dim sDbRun As String = sysParams(6)
            If sDbRun = "0" Then '直连数据库
                DbUtil.CommonManipulate(sysParams, ds)
            Else    'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    WebSer.CommonManipulate(sysParams, ds)
                    WS = WebSer
                Else
                    WS.CommonManipulate(sysParams, ds)
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = " Public Shared Function UpdateData(ByVal sysParams As String(), ByVal ds As DataSet) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 更改单行数据
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Table">表名</param>
    ''' <param name="Query">查询条件</param>
    ''' <param name="FieldAndValue">要更新的字段名和对应的内容，”〓”用来分割字段名和值</param>
    ''' <returns>属于Conlnk的从中间层返回的记录集DataSet</returns>
    ''' <remarks>基于查询条件的记录更新</remarks>
    Public Shared Function UpdateData(ByVal sysParams() As String, ByVal Table As String, ByVal Query As String, ByVal FieldAndValue() As String, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        Try
            Dim sqlWhere As String = ""
            ' Query is inserted verbatim after WHERE with no leading connective, e.g. "STATUS=1".
            ' A blank Query loads the whole table, and then only its first row is updated.
            If Query.Trim() <> "" Then
                sqlWhere = "select * from " & Table & " WHERE " & Query
            Else
                sqlWhere = "select * from " & Table
            End If
            Dim ds As DataSet = Nothing
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetTable(sysParams, sqlWhere, Table)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, sqlWhere, Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, sqlWhere, Table)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, sqlWhere, Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, sqlWhere, Table)
                End If
            End If
            ' As in the key-based overload, only the first row of the result is edited and a
            ' result with no rows sends nothing.
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                For Each Field As String In FieldAndValue
                    If Not Field Is Nothing Then
                        If Field.IndexOf("〓") > 0 Then
                            Dim Fieldend() As String = Field.Split("〓")
                            ds.Tables(0).Rows(0)(Fieldend(0)) = CType(Fieldend(1), String)
                        End If
                    End If
                Next
                ds.Tables(0).Rows(0).EndEdit()
                Dim sDbRun As String = sysParams(6)
                If sDbRun = "0" Then '直连数据库
                    DbUtil.CommonManipulate(sysParams, ds)
                Else    'C/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "DataSet UpdateData"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 更改单行数据
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Table">表名</param>
    ''' <param name="fc">查询条件</param>
    ''' <param name="FieldAndValue">要更新的字段名和对应的内容，”〓”用来分割字段名和值</param>
    ''' <returns>属于Conlnk的从中间层返回的记录集DataSet</returns>
    ''' <remarks>基于查询条件的记录更新</remarks>
    Public Shared Function UpdateData(ByVal sysParams() As String, ByVal Table As String, ByVal fc As FieldCollection, ByVal FieldAndValue() As String, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        Try
            ' Same as the key-based overload, except the caller supplies the whole
            ' FieldCollection, so several fields can take part in the WHERE that
            ' DbUtil.BuildAndSqlWhere builds.
            Dim sqlWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fc)
            Dim strsql As String = "select * from " & Table & " WHERE " & sqlWhere
            Dim ds As DataSet = Nothing
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetTable(sysParams, strsql, Table)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, strsql, Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, strsql, Table)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, strsql, Table)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, strsql, Table)
                End If
            End If
            ' Only the first matched row is edited and written back; an empty result is returned
            ' without any write.
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                For Each Field As String In FieldAndValue
                    If Not Field Is Nothing Then
                        If Field.IndexOf("〓") > 0 Then
                            Dim Fieldend() As String = Field.Split("〓")
                            ds.Tables(0).Rows(0)(Fieldend(0)) = CType(Fieldend(1), String)
                        End If
                    End If
                Next
                ds.Tables(0).Rows(0).EndEdit()
                Dim sDbRun As String = sysParams(6)
                If sDbRun = "0" Then '直连数据库
                    DbUtil.CommonManipulate(sysParams, ds)
                Else    'C/S 模式
                    If WS Is Nothing Then
                        My.Settings.DBBase_localhost_WebService = sysParams(7)
                        Dim WebSer As New localhost.WebService
                        WebSer.CommonManipulate(sysParams, ds)
                        WS = WebSer
                    Else
                        WS.CommonManipulate(sysParams, ds)
                    End If
                End If
            End If
            Return ds
        Catch ex As Exception
            Dim StrMethod As String = "DataSet UpdateData"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 得到单表查询的DataSet
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="SQL">查询SQL条件</param>
    ''' <returns> databind对象ds</returns>
    ''' <remarks>获取单表中的数据集</remarks>
    Public Shared Function getDataSet(ByVal sysParams() As String, ByVal SQL As String, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        ' ds is declared outside the Try so the Return after End Try can use it. A failure is
        ' wrapped in an ACException but, unlike the write methods, is not logged here.
        Dim ds As DataSet = Nothing
        Try
            Dim sFlag As String = sysParams(6)

            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetSql(sysParams, SQL)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetSql(sysParams, SQL)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetSql(sysParams, SQL)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetSql(sysParams, SQL)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetSql(sysParams, SQL)
                End If
            End If

        Catch ex As Exception
            Throw New ACException(ex.Message)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Takes a TABLE name in addition to SQL. The direct path passes it to DbUtil.GetDataSetSql,
    ''' while the proxy paths call GetDataSetMulSql, so the two paths reach differently named
    ''' methods.
    ''' </summary>
    Public Shared Function getMulDataSet(ByVal sysParams() As String, ByVal SQL As String, ByVal TABLE As String, Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        Dim ds As DataSet = Nothing
        Try
            Dim sFlag As String = sysParams(6)

            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetSql(sysParams, SQL, TABLE)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetMulSql(sysParams, SQL, TABLE)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetMulSql(sysParams, SQL, TABLE)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetMulSql(sysParams, SQL, TABLE)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetMulSql(sysParams, SQL, TABLE)
                End If
            End If

        Catch ex As Exception
            Throw New ACException(ex.Message)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' 得到单表查询的结构，此Table中的表名不能用别称
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="strTable">查询表名</param>
    ''' <param name="Sql">查询SQL条件,缺省为表结构,多表查询必须设置此值</param>
    ''' <returns>查询到的数据集（数据结构）</returns>
    ''' <remarks>获取单表中的结构</remarks>
    Public Shared Function GetStruct(ByVal sysParams() As String, ByVal strTable As String, Optional ByVal Sql As String = "", Optional ByRef WS As localhost.WebService = Nothing) As DataSet
        ' strSql is built outside the Try. When Sql is given it is used as-is and strTable is only
        ' passed along as the table name, so a multi-table query can be loaded under one table
        ' name.
        Dim strSql As String = ""
        If Sql = "" Then
            ' The default "WHERE 1=2" returns the columns of strTable with no rows, the same
            ' schema-only load AddNew uses.
            strSql = "select * from " & strTable & " WHERE 1=2"
        Else
            strSql = Sql
        End If
        Dim ds As DataSet = Nothing
        Try
            Dim sFlag As String = sysParams(6)

            If sFlag = "0" Then '直连数据库
                ds = DbUtil.GetDataSetTable(sysParams, strSql, strTable)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, strSql, strTable)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, strSql, strTable)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    ds = WebSer.GetDataSetTable(sysParams, strSql, strTable)
                    WS = WebSer
                Else
                    ds = WS.GetDataSetTable(sysParams, strSql, strTable)
                End If
            End If

        Catch ex As Exception
            Throw New ACException(ex.Message)
        End Try
        Return ds
    End Function

    ''作查询
    ''' <summary>
    ''' 单表中的得到DataSet；注意：此Table中的表名不能用别称
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="sql">完整的sql语句</param>
    ''' <param name="tTable">表名称</param>
    ''' <param name="strQuery">查询条件语句，缺省查询所有</param>
    ''' <param name="strFieldName">字段名称字符代码，比如a,b,c，缺省查询所有</param>
    ''' <param name="strFieldValue">字段数值名称字符代码</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>获取单表中的数据集</remarks>
    Public Shared Function getDataSet(ByVal sysParams() As String, ByVal sql As String, ByVal tTable As String, _
                                      Optional ByVal strQuery As String = "", Optional ByVal strFieldName As String = "", _
                                      Optional ByVal strFieldValue As String = "", Optional ByRef WS As localhost.WebService = Nothing) As DataSet

        ' This overload has no Try, so errors from the routing reach the caller as they were
        ' raised, without logging or ACException wrapping.
        Dim ds As DataSet = New DataSet
        Dim sqlField As String = ""
        ' strFieldName and strFieldValue are joined with a comma into one column list, so "A,B"
        ' and "C" give "A,B,C". Either may be empty.
        If strFieldName <> "" Then
            sqlField = strFieldName
        End If
        If strFieldValue <> "" Then
            If sqlField <> "" Then
                sqlField = sqlField + "," + strFieldValue
            Else
                sqlField = strFieldValue
            End If
        End If
        ' With an empty sql the statement becomes "select * from " plus tTable. strQuery is
        ' appended after " where " even when the caller supplied sql, so a supplied statement must
        ' not already end in a WHERE clause.
        If sql = "" Then
            sql = "select * from " & tTable
        End If
        If strQuery <> "" Then
            sql = sql & " where " & strQuery
        End If
        If sqlField <> "" Then
            ' Replace swaps every "*" in the whole statement for the column list, including any
            ' inside strQuery. Example: sql "", tTable "T", strQuery "A=1", strFieldName "A,B",
            ' strFieldValue "C" gives "select A,B,C from T where A=1".
            sql = Replace(sql, "*", sqlField)
        End If
        ' Same three-way routing as the other read methods; only the SQL text built above is sent.
        Dim sFlag As String = sysParams(6)

        If sFlag = "0" Then '直连数据库
            ds = DbUtil.GetDataSetSql(sysParams, sql)
        ElseIf sFlag = "1" Then     'C/S 模式
            If WS Is Nothing Then
                My.Settings.DBBase_localhost_WebService = sysParams(7)
                Dim WebSer As New localhost.WebService
                ds = WebSer.GetDataSetSql(sysParams, sql)
                WS = WebSer
            Else
                ds = WS.GetDataSetSql(sysParams, sql)
            End If
        Else                    'B/S 模式
            If WS Is Nothing Then
                My.Settings.DBBase_localhost_WebService = sysParams(7)
                Dim WebSer As New localhost.WebService
                ds = WebSer.GetDataSetSql(sysParams, sql)
                WS = WebSer
            Else
                ds = WS.GetDataSetSql(sysParams, sql)
            End If
        End If
        '结果表以所查表名命名，以便提交时生成语句
        If tTable <> "" Then ds.Tables(0).TableName = tTable
        Return ds

    End Function

    ''' <summary>
    ''' 删除数据行
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Table">表名定义</param>
    ''' <param name="Value">字段数值</param>
    ''' <param name="BooNumber">字段是否数字型</param>
    ''' <param name="Field">字段名称</param>
    ''' <param name="Query">查询条件，缺省是利用主键进行删除</param>
    ''' <returns>受影响记录行数</returns>
    ''' <remarks>删除数据行,返回受影响记录行数</remarks>
    Public Shared Function DelData(ByVal sysParams() As String, ByVal Table As String, ByVal Field As String, _
                                     ByVal Value As String, Optional ByVal BooNumber As Boolean = False, _
                                     Optional ByVal Query As String = "", Optional ByRef WS As localhost.WebService = Nothing) As Integer
        ' Builds one DELETE statement and runs it through ExecuteSql on the selected path. The
        ' result is the affected-row count that path reports.
        Try
            Dim i As Integer = 0
            Dim StrSql As String
            ' When sysParams(2) contains "Provider", the statement uses the "delete * from" form,
            ' otherwise plain "delete from". The WHERE part is built the same way in both.
            If (sysParams(2).IndexOf("Provider") >= 0) Then
                If Query = "" Then
                    If Not BooNumber Then
                        ' A text value is quoted with its single quotes doubled, so O'Neil becomes
                        ' 'O''Neil'.
                        StrSql = "delete * from " & Table & " where " & Field & "='" & Replace(Value, "'", "''") & "'"
                    Else
                        ' A numeric value is checked by NumberLiteral and inserted unquoted. Text
                        ' that does not parse raises ACException before any SQL runs.
                        StrSql = "delete * from " & Table & " where " & Field & "=" & NumberLiteral(Value)
                    End If
                Else
                    ' A non-empty Query replaces the Field and Value test entirely and is appended
                    ' after "where 1=1 ", so it has to start with a connective. Query "and
                    ' STATUS=0" gives "delete from T where 1=1 and STATUS=0".
                    StrSql = "delete * from " & Table & " where 1=1 " & Query
                End If
            Else
                If Query = "" Then
                    If Not BooNumber Then
                        StrSql = "delete from " & Table & " where " & Field & "='" & Replace(Value, "'", "''") & "'"
                    Else
                        StrSql = "delete from " & Table & " where " & Field & "=" & NumberLiteral(Value)
                    End If
                Else
                    StrSql = "delete from " & Table & " where 1=1 " & Query
                End If
            End If

            Dim sFlag As String = sysParams(6)

            If sFlag = "0" Then '直连数据库
                i = DbUtil.ExecuteSql(sysParams, StrSql)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    i = WebSer.ExecuteSql(sysParams, StrSql)
                    WS = WebSer
                Else
                    i = WS.ExecuteSql(sysParams, StrSql)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    i = WebSer.ExecuteSql(sysParams, StrSql)
                    WS = WebSer
                Else
                    i = WS.ExecuteSql(sysParams, StrSql)
                End If
            End If
            Return i
        Catch ex As Exception
            Dim StrMethod As String = "DataSet DelData"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Accepts the text only if Decimal.TryParse succeeds under NumberStyles.Float with the
    ''' invariant culture. It returns the trimmed original text, not the parsed value: " 12.5 "
    ''' gives "12.5" and "1e3" passes as "1e3", while "12,5" or Nothing throws ACException.
    ''' </summary>
    Private Shared Function NumberLiteral(ByVal value As String) As String
        Dim d As Decimal
        If value Is Nothing OrElse Not Decimal.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
            Throw New ACException("数值无效")
        End If
        Return value.Trim()
    End Function

    ''' <summary>
    ''' 执行SQL语句
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="Sql">sql语句</param>
    ''' <returns>受影响记录行数</returns>
    ''' <remarks>执行SQL语句，返回受影响记录行数</remarks>
    Public Shared Function ExecuteSql(ByVal sysParams() As String, ByVal Sql As String, Optional ByRef WS As localhost.WebService = Nothing) As Integer
        ' Sql is passed through unchanged on the selected path, and the count that path reports is
        ' returned. Errors are logged and wrapped in ACException.
        Try
            Dim i As Integer = 0
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                i = DbUtil.ExecuteSql(sysParams, Sql)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    i = WebSer.ExecuteSql(sysParams, Sql)
                    WS = WebSer
                Else
                    i = WS.ExecuteSql(sysParams, Sql)
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    i = WebSer.ExecuteSql(sysParams, Sql)
                    WS = WebSer
                Else
                    i = WS.ExecuteSql(sysParams, Sql)
                End If
            End If
            Return i
        Catch ex As Exception
            Dim StrMethod As String = "Public Shared Function ExecuteSql(ByVal sysParams As String(), ByVal Sql As String) As Integer"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 执行存贮过程
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="ProcName">存贮过程的名称</param>
    ''' <param name="paramCol">存贮过程的参数</param>
    ''' <returns>执行状态</returns>
    ''' <remarks>执行存贮过程，返回执行状态，仅在直连数据库时执行</remarks>
    Public Function ExecuteProc(ByVal sysParams() As String, ByVal ProcName As String, ByVal paramCol() As SqlParameter, Optional ByRef WS As localhost.WebService = Nothing) As Boolean
        ' Only mode "0" calls DbUtil.ExecuteSP. In every other mode the method returns False
        ' without contacting the service, and WS is not used. It is an instance method, so callers
        ' need an AppDB instance.
        Try
            Dim rel As Boolean = False
            If sysParams(6) = "0" Then
                rel = DbUtil.ExecuteSP(sysParams, ProcName, paramCol)
            Else
            End If
            Return rel
        Catch ex As Exception
            Dim StrMethod As String = "Public Shared Function ExecuteProc(ByVal sysParams As String(), ByVal ProcName As String, Optional ByRef WS As localhost.WebService = Nothing) As Boolean"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 执行teradata sql语句用go分隔
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="GoSql">teradata sql语句用go分隔</param>
    ''' <returns>执行结果</returns>
    ''' <remarks>执行GoSql，成功返回True，失败抛出异常</remarks>
    Public Shared Function ExecuteGoSql(ByVal sysParams() As String, ByVal GoSql As String, Optional ByRef WS As localhost.WebService = Nothing) As Boolean
        ' Direct mode hands the batch to Proc.ExcuGoSql. The proxy modes send the same text to the
        ' service's ExecuteScalar and convert the returned object with CBool. Nothing becomes
        ' False, and a value that cannot convert raises an exception the Catch wraps as
        ' ACException.
        Try
            Dim rel As Boolean = False
            Dim sFlag As String = sysParams(6)
            If sFlag = "0" Then '直连数据库
                rel = Proc.ExcuGoSql(sysParams, GoSql)
            ElseIf sFlag = "1" Then     'C/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    rel = CBool(WebSer.ExecuteScalar(sysParams, GoSql))
                    WS = WebSer
                Else
                    rel = CBool(WS.ExecuteScalar(sysParams, GoSql))
                End If
            Else                    'B/S 模式
                If WS Is Nothing Then
                    My.Settings.DBBase_localhost_WebService = sysParams(7)
                    Dim WebSer As New localhost.WebService
                    rel = CBool(WebSer.ExecuteScalar(sysParams, GoSql))
                    WS = WebSer
                Else
                    rel = CBool(WS.ExecuteScalar(sysParams, GoSql))
                End If
            End If
            Return rel
        Catch ex As Exception
            Dim StrMethod As String = "Public Shared Function ExecuteGoSql(ByVal sysParams As String(), ByVal GoSql As String, Optional ByRef WS As localhost.WebService = Nothing) As Boolean"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

    Public Shared Function QueryData(ByVal sysParams() As String, ByVal conCol As ConditionCollection, _
                                    ByVal Table As String, Optional ByVal sqlTop As String = "*", Optional ByVal sqlGroup As String = "", _
                                    Optional ByVal sqlOrder As String = "") As DataSet
        ' Builds "Select <sqlTop> From <Table>" plus an optional WHERE from
        ' DbUtil.BuildSqlByConditionCollection. sqlGroup and sqlOrder are appended verbatim, so
        ' they must carry their own GROUP BY and ORDER BY keywords.
        Dim sqlWhere As String, sqlPart As String
        Try
            sqlWhere = ""
            If Not conCol Is Nothing Then
                sqlWhere = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
            End If
            ' sqlTop replaces the select list as a whole, so it can hold a TOP clause and columns
            ' together. An empty value falls back to "*".
            If sqlTop = "" Then sqlTop = "*"
            sqlPart = "Select " & " " & sqlTop & "  From " & Table
            ' A Nothing conCol, or one that builds an empty string, leaves out the WHERE, and
            ' every row of Table is returned.
            If (sqlWhere = "") Then
                sqlPart = sqlPart.Trim & " " & sqlGroup & " " & sqlOrder
            Else
                ' Example: sqlTop "TOP 5 A", Table "T", a condition giving "A>0" and sqlOrder
                ' "ORDER BY A" yield "Select  TOP 5 A  From T WHERE A>0  ORDER BY A". Trim only
                ' touches the ends of the fragment, so the inner double spaces remain.
                sqlPart = sqlPart.Trim & " WHERE " & sqlWhere & " " & sqlGroup & " " & sqlOrder
            End If
            ' Uses the getDataSet overload without WS, so each call in a proxy mode builds a new
            ' proxy. An ACException from it is caught below, logged and wrapped again.
            Return getDataSet(sysParams, sqlPart)
        Catch ex As Exception
            Dim StrMethod As String = "DataSet QueryData"
            ApplicationLog.WriteToFile(sysParams, ex, StrMethod, Nothing)
            Throw New ACException(ex.Message)
        End Try
    End Function

End Class
