Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text

Public Class DalBase

#Region "  Member Variables  "

    ''' <summary>
    ''' Base query "Select * From &lt;table&gt;", set by Initialize through GetSqlSelect. Every read
    ''' method appends its own " WHERE ..." to it, so it must not already hold a WHERE clause.
    ''' </summary>
    Protected m_sqlSelect As String = ""

    ''' <summary>
    ''' Table name given to the constructor. It is concatenated into every generated statement and
    ''' into the TDM and TIDF metadata lookups.
    ''' </summary>
    Protected m_tableName As String = ""

    ''' <summary>
    ''' Business-key columns read from TDM rows with DM_BUSINESS_KEY = 1; stays Nothing when the
    ''' table has none. Add writes row values into these Field objects, so between calls they carry
    ''' the values of the last row checked.
    ''' </summary>
    Protected m_pkBusinessFileds As FieldCollection = Nothing

    ''' <summary>
    ''' Primary-key columns read from TDM rows with DM_KEY = 1; Nothing when none. Delete,
    ''' BusinessDelete and GetItemByKey require each of them in the caller's key collection, and
    ''' isKeyChange stores the current row's values into them.
    ''' </summary>
    Protected m_pkFileds As FieldCollection = Nothing

    ''' <summary>
    ''' 是否使用主键细则
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_NeedRecordID As Boolean = False

    ''' <summary>
    ''' 主键生成细则
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_RecordIDField As String = ""

#End Region

#Region " Constructor"

    ''' <summary>
    ''' Only records the table name. The metadata is loaded later by Initialize on the first service
    ''' call, so constructing the object does no database work.
    ''' </summary>
    Public Sub New(ByVal sysParams As String(), ByVal TableName As String)
        m_tableName = TableName
    End Sub

#End Region

#Region " Initialize "

    ''' <summary>
    ''' Loads and caches the per-table metadata; the service methods call it before doing anything
    ''' else. It runs when the business keys, the base select or the table name is missing and
    ''' returns early otherwise. A table with no business-key rows in TDM therefore repeats the
    ''' lookups on each call.
    ''' </summary>
    Protected Overridable Sub Initialize(ByVal sysParams As String())
        If m_pkBusinessFileds Is Nothing OrElse m_sqlSelect.ToString() = "" OrElse m_tableName.ToString = "" Then
        Else
            Return
        End If

        '参数赋值
        m_sqlSelect = GetSqlSelect()
        m_pkBusinessFileds = GetpkBusinessFileds(sysParams)
        m_pkFileds = GetpkFileds(sysParams)
        m_RecordIDField = GetRecordIDField(sysParams)
        ' m_NeedRecordID is only ever set here, never cleared, so once a TIDF rule is found for
        ' this instance, Add generates a RecordID on every later insert.
        If Not m_RecordIDField.Trim() = "" Then
            m_NeedRecordID = True
        End If
    End Sub

#End Region

#Region "  Abstract Methods  "

    '获取RECODEID生成规则
    Private Function GetRecordIDField(ByVal sysParams As String()) As String
        ' Reads which column IDGenerator must fill for this table at the site given in
        ' sysParams(0). Only the first TIDF row counts, and an empty string is returned when there
        ' is none, which leaves m_NeedRecordID False.
        Dim strSqlGetFild As String = ""
        Dim ds As DataSet
        Dim result As String = ""
        strSqlGetFild = "Select IDF_COL From TIDF Where IDF_TABLE = '" & m_tableName & "' And IDF_SITE = '" & sysParams(0).Trim() & "'"

        ds = DbUtil.GetDataSet(sysParams, strSqlGetFild, m_tableName)
        If ds.Tables(0).Rows.Count > 0 Then
            result = ds.Tables(0).Rows(0)("IDF_COL").ToString.Trim()
        End If
        Return result
    End Function


    ''' <summary>
    ''' Builds the unfiltered base select, e.g. table TX gives "Select * From TX".
    ''' </summary>
    Private Function GetSqlSelect() As String
        Dim strSqlSelect As String = "Select * From " & m_tableName
        Return strSqlSelect
    End Function

    ''' <summary>
    ''' Maps the one-letter DM_COL_TYPE code after trimming and upper-casing it. "S" gives
    ''' FldString; "I", "N" and "B" give FldNumber; "D" gives FldDateTime. Any other code, empty
    ''' included, falls back to FldString, so " d" becomes "D" and maps to FldDateTime.
    ''' </summary>
    Private Function GetColType(ByVal colType As String) As FieldDataType
        Dim fldType As FieldDataType = FieldDataType.FldString
        Dim strColType As String = colType.Trim().ToUpper()

        If strColType = "S" Then
            fldType = FieldDataType.FldString
        ElseIf strColType = "I" OrElse strColType = "N" OrElse strColType = "B" Then
            fldType = FieldDataType.FldNumber
        ElseIf strColType = "D" Then
            fldType = FieldDataType.FldDateTime
        End If
        Return fldType
    End Function


    ''' <summary>
    ''' Returns one Field per TDM row flagged DM_BUSINESS_KEY = 1, carrying name and type but no
    ''' value. When no row matches it returns Nothing rather than an empty collection, and callers
    ''' test for Nothing.
    ''' </summary>
    Public Function GetpkBusinessFileds(ByVal sysParams As String()) As FieldCollection
        Dim strSqlGetFild As String = "Select DM_COL, DM_COL_TYPE From TDM Where DM_TABLE = '" & m_tableName & "' And DM_BUSINESS_KEY = 1"
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSqlGetFild, "TDM")
        Dim fldCol As New FieldCollection
        If ds.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                Dim fld As New Field
                fld.FldName = row("DM_COL").ToString.Trim
                fld.FldDataType = GetColType(row("DM_COL_TYPE").ToString.Trim)
                fldCol.Add(fld)
            Next
        Else
            ' A Nothing result makes Add and Update skip their duplicate business-key check.
            Return Nothing
        End If
        Return fldCol
    End Function

    ''' <summary>
    ''' Same lookup for columns flagged DM_KEY = 1. Nothing means the table declares no primary key,
    ''' and the delete and fetch methods then skip their key-presence check.
    ''' </summary>
    Public Function GetpkFileds(ByVal sysParams As String()) As FieldCollection
        Dim strSqlGetFild As String = "Select DM_COL, DM_COL_TYPE From TDM Where DM_TABLE = '" & m_tableName & "' And DM_KEY = 1"
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSqlGetFild, "TDM")
        Dim fldCol As New FieldCollection
        If ds.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                Dim fld As New Field
                fld.FldName = row("DM_COL").ToString.Trim
                fld.FldDataType = GetColType(row("DM_COL_TYPE").ToString.Trim)
                fldCol.Add(fld)
            Next
        Else
            Return Nothing
        End If
        Return fldCol
    End Function

#End Region

#Region " Service Layer Methods "

    ''' <summary>
    ''' True when a row already exists whose business-key columns match the values carried in
    ''' fldCol. Add and Update call it with m_pkBusinessFileds after those values are filled.
    ''' </summary>
    Public Overridable Function IsPkBusinessExist(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As Boolean
        Initialize(sysParams)
        Dim ds As DataSet = GetItemByBusinessKey(sysParams, fldCol)
        Dim table As DataTable = ds.Tables(0)
        If table.Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 新增或者修改时候的数据校验，如果需要，重写
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function IsDataValid(ByVal sysParams As String(), ByVal ds As DataSet) As Boolean
        ' Subclasses override this hook. Add throws 01.001.00029 and Update returns False when it
        ' yields False; the base GetPartentCheckedCollection returns Nothing.
        Dim card As CheckedCollection = GetPartentCheckedCollection(sysParams, ds)
        If card Is Nothing Then
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: business-key duplicate check, validation, filling the CU column,
    ''' RecordID generation, then DbUtil.CommonManipulate. Only the first row of the first table is
    ''' checked and filled.
    ''' </summary>
    Public Overridable Function Add(ByVal sysParams As String(), ByVal ds As DataSet) As DataSet
        Initialize(sysParams)

        If Not m_pkBusinessFileds Is Nothing Then
            Debug.Assert(Not m_pkBusinessFileds Is Nothing)
            ' Copies the new row's business-key values into the cached Field objects so
            ' IsPkBusinessExist can search for them. A duplicate raises 01.001.00006 before
            ' anything is written.
            Dim row As DataRow = ds.Tables(0).Rows(0)
            For Each fld As Field In m_pkBusinessFileds
                fld.FldValue = row(fld.FldName).ToString()
            Next
            If Me.IsPkBusinessExist(sysParams, m_pkBusinessFileds) Then
                Throw New ACException(sysParams, "01.001.00006")
            End If
        End If

        If Me.IsDataValid(sysParams, ds) = False Then

            Throw New ACException(sysParams, "01.001.00029")

        End If


        '自动赋值
        AutoFillFieldsByAdd(sysParams, ds)

        '生成RecordId
        If m_NeedRecordID Then
            ' The ID is generated only after validation and auto-fill, so GenerateID is not called
            ' for a rejected row. If generation or assignment throws, CancelEdit restores the
            ' row's previous value and the exception is passed on.
            Dim tmpRow As DataRow = ds.Tables(0).Rows(0)
            tmpRow.BeginEdit()
            Try
                tmpRow(m_RecordIDField) = IDGenerator.GenerateID(sysParams, m_RecordIDField)
                tmpRow.EndEdit()
            Catch ex As Exception
                tmpRow.CancelEdit()
                Throw ex
            End Try

        End If

        ' CommonManipulate persists the DataSet; the same DataSet, now holding the filled columns
        ' and any generated ID, is returned.
        DbUtil.CommonManipulate(sysParams, ds)

        Return ds
    End Function

    ''' <summary>
    ''' Physical delete. Every declared primary-key field must be present in fldCol (01.001.00003),
    ''' and IsCanBeDeleted must find no referencing child rows (01.001.00004). The WHERE clause is
    ''' then built from the whole of fldCol, not just the key fields.
    ''' </summary>
    Public Overridable Function Delete(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As Boolean
        Initialize(sysParams)
        Debug.Assert(m_tableName.Trim() <> "")
        '检测主健是否存在
        If Not m_pkFileds Is Nothing Then
            For Each fld As Field In m_pkFileds
                If fldCol.ContainsField(fld) = False Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If

        If Me.IsCanBeDeleted(sysParams, fldCol) = False Then

            Throw New ACException(sysParams, "01.001.00004")

        End If

        Dim sb As New StringBuilder(200)
        sb.Append("DELETE FROM ")
        sb.Append(m_tableName)
        sb.Append(" WHERE ")
        sb.Append(DbUtil.BuildAndSqlWhere(sysParams, fldCol))

        Dim liRowCount As Integer = DbUtil.ExecuteSql(sysParams, sb.ToString())

        Return True
    End Function

    ''' <summary>
    ''' LU and LD columns are filled before any check, so the DataSet is already changed even when
    ''' validation later returns False. The business-key duplicate check runs only when isKeyChange
    ''' sees a primary-key value differ from its original version.
    ''' </summary>
    Public Overridable Function Update(ByVal sysParams As String(), ByVal ds As DataSet) As Boolean
        Initialize(sysParams)
        AutoFillFieldsByUpdate(sysParams, ds)
        ' isKeyChange loops over m_pkFileds, so this path requires the table to have DM_KEY rows
        ' in TDM.
        Debug.Assert(Not m_pkFileds Is Nothing)
        If Me.isKeyChange(sysParams, ds) AndAlso Not m_pkBusinessFileds Is Nothing Then
            If Me.IsPkBusinessExist(sysParams, m_pkBusinessFileds) Then
                Throw New ACException(sysParams, "01.001.00006")
            End If
        End If
        If Me.IsDataValid(sysParams, ds) = False Then
            Return False
        End If
        Return DbUtil.CommonManipulate(sysParams, ds)
    End Function

    ''' <summary>
    '''  对主单据的逻辑删除
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="fldCol">键值集合</param>
    ''' <returns>成功标志</returns>
    ''' <remarks>功能描述：
    '''              1---调用前检查参数的有效性；
    ''' </remarks>
    Public Overridable Function BusinessDelete(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As Boolean
        ' Logical delete. After the same key-presence check as Delete, it flags the matching rows
        ' instead of removing them; unlike Delete, it does not check child tables.
        Initialize(sysParams)

        '2.调用函数前检查参数的有效性
        Debug.Assert(m_tableName.Trim() <> "")
        Dim fld As Field
        If Not m_pkFileds Is Nothing Then
            For Each fld In m_pkFileds
                If fldCol.ContainsField(fld) = False Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If

        ' Only the first column marked DM_ESPECIAL_COL = 'AC' is used, and a table without one
        ' returns False with nothing written. A TDM row with DM_COL = ACTIVE gives "Update T Set
        ' ACTIVE = 'N' Where ...".
        Dim strSqlGetFild As String = "Select DM_COL From TDM Where DM_ESPECIAL_COL = 'AC' And DM_TABLE = '" & m_tableName & "'"
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSqlGetFild)
        If ds.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        Dim sb As New StringBuilder(200)
        sb.Append("Update ")
        sb.Append(m_tableName)
        sb.Append(" Set " & ds.Tables(0).Rows(0)("DM_COL").ToString().Trim() & " = 'N'")
        sb.Append(" Where ")
        sb.Append(DbUtil.BuildAndSqlWhere(sysParams, fldCol))
        Dim liRowCount As Integer = DbUtil.ExecuteSql(sysParams, sb.ToString())
        Return True
    End Function


    ''' <summary>
    ''' Fetches rows matching fldCol after requiring every business-key field in it. The loop reads
    ''' m_pkBusinessFileds directly, so the table must have business keys declared in TDM.
    ''' </summary>
    Public Overridable Function GetItemByBusinessKey(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As DataSet
        Initialize(sysParams)

        Dim fld As Field
        For Each fld In m_pkBusinessFileds
            If fldCol.ContainsField(fld) = False Then
                Throw New ACException(sysParams, "01.001.00003")
            End If
        Next

        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fldCol)
        Dim strSql As String = m_sqlSelect.Trim() & " WHERE " & strWhere
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        Return ds
    End Function

    ''' <summary>
    ''' Fetch by primary key. When the table has no DM_KEY rows, any fldCol is accepted and used as
    ''' the filter as given.
    ''' </summary>
    Public Overridable Function GetItemByKey(ByVal sysParams As String(), ByVal fldCol As FieldCollection) As DataSet
        Initialize(sysParams)

        Dim fld As Field
        If Not m_pkFileds Is Nothing Then
            For Each fld In m_pkFileds
                If fldCol.ContainsField(fld) = False Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If

        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fldCol)

        Dim strSql As String = m_sqlSelect.Trim() & " WHERE " & strWhere
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        Return ds

    End Function

    Public Overridable Function GetList(ByVal sysParams As String()) As DataSet
        Initialize(sysParams)

        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strSql As String = m_sqlSelect.Trim()
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        Return ds

    End Function

    ''' <summary>
    ''' Same select as GetList; pageSize and pageNo are handed to DbUtil.GetDataSet, which applies
    ''' the paging.
    ''' </summary>
    Public Overridable Function GetList(ByVal sysParams As String(), ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Initialize(sysParams)

        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strSql As String = m_sqlSelect.Trim()
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName, pageSize, pageNo)
        Return ds
    End Function

    Public Overridable Function GetStruct(ByVal sysParams As String()) As DataSet
        Initialize(sysParams)

        Debug.Assert(m_sqlSelect.Trim() <> "")

        ' "1=2" is never true, so the result carries the table's columns but no rows.
        Dim strSql As String = m_sqlSelect.Trim() & " WHERE 1=2"
        System.Diagnostics.Debug.WriteLine(strSql)
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        Return ds
    End Function

    ''' <summary>
    ''' sqlWhere is placed after WHERE verbatim, so it must be a non-empty SQL condition.
    ''' </summary>
    Public Overridable Function Query(ByVal sysParams As String(), ByVal sqlWhere As String) As DataSet
        Initialize(sysParams)
        Debug.Assert(m_sqlSelect.Trim() <> "")
        Dim strSql As String = m_sqlSelect.Trim() & " WHERE " & sqlWhere
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        Return ds
    End Function

    Public Overridable Function Query(ByVal sysParams As String(), ByVal sqlWhere As String, ByVal strCols() As String) As DataSet
        Initialize(sysParams)
        Dim strSql As String = "Select "
        Dim s As String
        ' Each name is followed by " ,", and the last comma is then cut off. For {"A","B"} this
        ' gives "Select A ,B  From T WHERE ...". This overload does not use m_sqlSelect.
        For Each s In strCols
            strSql = strSql & s & " ,"
        Next
        strSql = strSql.Trim().Substring(0, strSql.Length - 1) & " From " & m_tableName
        strSql = strSql.Trim() & " WHERE " & sqlWhere
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        '    获取数据
        Return ds
    End Function

    ''' <summary>
    ''' strTop supplies everything between Select and From, so it must include the column list, e.g.
    ''' "TOP 5 *". strGroup and strOrder are appended after the condition exactly as given, with
    ''' their own GROUP BY and ORDER BY keywords.
    ''' </summary>
    Public Overridable Function Query(ByVal sysParams As String(), ByVal sqlWhere As String, ByVal strTop As String, ByVal strGroup As String, ByVal strOrder As String) As DataSet
        Initialize(sysParams)
        Dim strSql As String = "Select "
        strSql = strSql & " " & strTop & "  From " & m_tableName
        strSql = strSql.Trim() & " WHERE " & sqlWhere & " " & strGroup & " " & strOrder

        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        '    获取数据
        Return ds
    End Function

    Public Overridable Function Query(ByVal sysParams As String(), ByVal sqlWhere As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Initialize(sysParams)
        Debug.Assert(m_sqlSelect.Trim() <> "")
        Dim strSql As String = m_sqlSelect.Trim() & " WHERE " & sqlWhere
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName, pageSize, pageNo)
        Return ds
    End Function

    ''' <summary>
    ''' Returns False as soon as any child table listed by GetSubCheckedCollection holds a row
    ''' referencing the record. A Nothing from that helper, meaning no matching record or no
    ''' referencing tables, allows the delete.
    ''' </summary>
    Public Overridable Function IsCanBeDeleted(ByVal sysParams As String(), ByVal fc As FieldCollection) As Boolean
        Dim cc As CheckedCollection = GetSubCheckedCollection(sysParams, fc)
        If cc Is Nothing Then
            Return True
        End If
        '检查子表是否存在数据
        Dim ckFld As CheckedField
        For Each ckFld In cc
            Dim strTable As String = ckFld.TableName
            Dim strWhere As String = DbUtil.BuildAndSqlWhere(sysParams, ckFld.Fields)
            ' "SELECT 1" only tests existence; a single returned row blocks the delete.
            Dim sql As String = "SELECT 1 FROM " & strTable & " WHERE " & strWhere
            Dim ds As DataSet = DbUtil.GetDataSet(sysParams, sql)
            If ds.Tables(0).Rows.Count > 0 Then
                Return False
            End If
        Next

        Return True
    End Function

#End Region

#Region " Help methods "

    'DELETE时候子表查询,如果需要,重写
    Protected Overridable Function GetSubCheckedCollection(ByVal sysParams As String(), ByVal fieldCollection As FieldCollection) As CheckedCollection
        ' Loads the record about to be deleted so its referenced column values can be read; only
        ' the first row is used, and Nothing is returned when none matches.
        Dim strSql As String = "SELECT * FROM " & m_tableName & " WHERE " & DbUtil.BuildAndSqlWhere(sysParams, fieldCollection)
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql, m_tableName)
        If ds.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If
        Dim dr As DataRow = ds.Tables(0).Rows(0)

        ' Each TDM row whose DM_CITATION_TABLE is this table names a child table (DM_TABLE) and
        ' column (DM_COL) that point at this table's DM_CITATION_COL. The filter value is read
        ' from that column of the loaded record, so DM_TABLE = T2, DM_COL = P_ID, DM_CITATION_COL
        ' = ID with a loaded ID of 7 yields a check on T2 where P_ID is 7.
        Dim strSqlGetTable As String = "Select DM_COL, DM_TABLE, DM_COL_TYPE, DM_CITATION_COL From TDM Where DM_CITATION_TABLE = '" & m_tableName & "'"
        Dim ds1 As DataSet = DbUtil.GetDataSet(sysParams, strSqlGetTable, "TDM")
        Dim cc As New CheckedCollection
        If ds1.Tables(0).Rows.Count > 0 Then
            For Each row As DataRow In ds1.Tables(0).Rows
                Dim ckFld As New CheckedField
                Dim fc1 As New FieldCollection
                Dim fld1 As New Field
                ckFld.TableName = row("DM_TABLE").ToString.Trim
                fld1.FldName = row("DM_COL").ToString.Trim
                fld1.FldValue = dr(row("DM_CITATION_COL").ToString.Trim).ToString.Trim
                fld1.FldDataType = GetColType(row("DM_COL_TYPE").ToString.Trim)
                fc1.Add(fld1)
                ckFld.Fields = fc1
                cc.Add(ckFld)
            Next
        Else
            Return Nothing
        End If
        Return cc
    End Function


    ''' <summary>
    ''' Writes sysParams(1) into the first column marked DM_ESPECIAL_COL = 'CU' on the first row; a
    ''' table without one is left unchanged. On failure the edit is cancelled and the exception
    ''' rethrown.
    ''' </summary>
    Private Sub AutoFillFieldsByAdd(ByVal sysParams As String(), ByVal ds As DataSet)
        Dim strSqlGetFild As String = "Select DM_COL From TDM Where DM_ESPECIAL_COL = 'CU' And DM_TABLE = '" & m_tableName & "'"
        Dim ds1 As DataSet = DbUtil.GetDataSet(sysParams, strSqlGetFild)
        If ds1.Tables(0).Rows.Count = 0 Then
            Return
        End If

        Dim drTmp As DataRow = ds.Tables(0).Rows(0)
        drTmp.BeginEdit()
        Try
            drTmp(ds1.Tables(0).Rows(0)("DM_COL").ToString.Trim()) = sysParams(1)
            drTmp.EndEdit()
        Catch ex As Exception
            drTmp.CancelEdit()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Fills every 'LU' column with sysParams(1) and every 'LD' column with the current local time
    ''' inside one edit on the first row, so a failure on any column cancels all of them.
    ''' </summary>
    Private Sub AutoFillFieldsByUpdate(ByVal sysParams As String(), ByVal ds As DataSet)
        Dim strSqlGetFild As String = "Select DM_COL, DM_ESPECIAL_COL From TDM Where (DM_ESPECIAL_COL = 'LU'Or DM_ESPECIAL_COL = 'LD') And DM_TABLE = '" & m_tableName & "'"
        Dim ds1 As DataSet = DbUtil.GetDataSet(sysParams, strSqlGetFild)
        If ds1.Tables(0).Rows.Count = 0 Then
            Return
        End If

        Dim drTmp As DataRow = ds.Tables(0).Rows(0)
        drTmp.BeginEdit()
        Try
            For Each dRow As DataRow In ds1.Tables(0).Rows
                If dRow("DM_ESPECIAL_COL").ToString.Trim = "LU" Then
                    drTmp(dRow("DM_COL").ToString.Trim()) = sysParams(1)
                End If
                If dRow("DM_ESPECIAL_COL").ToString.Trim = "LD" Then
                    drTmp(dRow("DM_COL").ToString.Trim()) = System.DateTime.Now
                End If
            Next

            drTmp.EndEdit()
        Catch ex As Exception
            drTmp.CancelEdit()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 新增或者修改时候的数据校验，如果需要，重写
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetPartentCheckedCollection(ByVal sysParams As String(), ByVal ds As DataSet) As CheckedCollection
        ' Base hook returns Nothing; subclasses may override it.
        Return Nothing
    End Function

    Public Overridable Function Search(ByVal sysParams As String(), ByVal conCol As ConditionCollection) As DataSet
        Initialize(sysParams)
        Debug.Assert(m_sqlSelect.Trim() <> "")
        ' The ConditionCollection is turned into WHERE text and handed to the matching Query
        ' overload. Since Query always inserts WHERE, the collection must yield a condition.
        Dim strWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Return Me.Query(sysParams, strWhere)

    End Function

    Public Overridable Function Search(ByVal sysParams As String(), ByVal conCol As ConditionCollection, ByVal strCols() As String) As DataSet
        Initialize(sysParams)
        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Return Me.Query(sysParams, strWhere, strCols)

    End Function

    Public Overridable Function Search(ByVal sysParams As String(), ByVal conCol As ConditionCollection, ByVal strTop As String, ByVal strGroup As String, ByVal strOrder As String) As DataSet
        Initialize(sysParams)
        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Return Me.Query(sysParams, strWhere, strTop, strGroup, strOrder)

    End Function

    Public Overridable Function Search(ByVal sysParams As String(), ByVal conCol As ConditionCollection, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Initialize(sysParams)
        Debug.Assert(m_sqlSelect.Trim() <> "")

        Dim strWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Return Me.Query(sysParams, strWhere, pageSize, pageNo)

    End Function

    ''' <summary>
    ''' 获取一个表的记录条数
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetRecordCount(ByVal sysParams As String()) As Integer
        Initialize(sysParams)
        Dim strSql As String = "SELECT COUNT(*) FROM " & m_tableName
        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql)
        ' COUNT(*) returns one row with one column, read at (0)(0) and converted with CInt.
        Return CInt(ds.Tables(0).Rows(0)(0))
    End Function

    ''' <summary>
    ''' 根据条件获取一个表的记录条数
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="conCol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetRecordCount(ByVal sysParams As String(), ByVal conCol As ConditionCollection) As Integer
        Initialize(sysParams)
        Dim strSql As String = "SELECT COUNT(*) FROM " & m_tableName
        Dim sqlWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        ' An empty condition leaves the count unfiltered instead of producing a bare WHERE.
        If Not sqlWhere.Trim = "" Then
            strSql &= " WHERE " & sqlWhere
        End If

        Dim ds As DataSet = DbUtil.GetDataSet(sysParams, strSql)
        Return CInt(ds.Tables(0).Rows(0)(0))

    End Function

    ''' <summary>
    ''' Compares each primary-key column's current and original values after trimming and
    ''' upper-casing, so "abc " versus "ABC" counts as unchanged and any other difference returns
    ''' True. It also stores the current values in m_pkFileds. The row needs an Original version, as
    ''' rows loaded from the database and then edited have.
    ''' </summary>
    Public Function isKeyChange(ByVal sysParams As String(), ByVal ds As DataSet) As Boolean

        Initialize(sysParams)
        Dim result As Boolean = False
        Dim dr As DataRow = ds.Tables(0).Rows(0)
        Dim s As String

        For Each fld As Field In m_pkFileds
            s = ""
            If Not dr(fld.FldName, DataRowVersion.Current) Is Nothing Then
                s = dr(fld.FldName, DataRowVersion.Current).ToString.Trim
            End If
            Dim s1 As String = ""
            If Not dr(fld.FldName, DataRowVersion.Original) Is Nothing Then
                s1 = dr(fld.FldName, DataRowVersion.Original).ToString.Trim
            End If
            If s.ToUpper() <> s1.ToUpper() Then
                result = True
            End If
            '赋值操作
            fld.FldValue = dr(fld.FldName).ToString
        Next
        Return result
    End Function

    '外来键名称显示字段
    Public Function getChsFieldTable(ByVal sysParams As String(), ByVal strField As String, ByVal strTable As String, ByVal conCol As ConditionCollection) As DataSet
        Dim ds1 As DataSet
        ' strField is the column list read from TDM and must include DM_COL and DM_COL_NAME, which
        ' the loop reads. Columns with a DM_COL_NAME become "DM_COL as DM_COL_NAME" in DM_DATATIME
        ' order, and those without one are left out. TDM rows (CODE, CodeNo) and (NAME, blank)
        ' give "select CODE as CodeNo from T".
        Dim strSql As String = "Select " & strField & " From TDM Where DM_TABLE = '" & strTable & "' order by DM_DATATIME"
        ds1 = DbUtil.GetDataSet(sysParams, strSql)
        strSql = ""
        If ds1.Tables(0).Rows.Count > 0 Then
            Try
                Dim dr As DataRow
                For Each dr In ds1.Tables(0).Rows
                    If dr("DM_COL_NAME").ToString().Trim <> "" Then
                        strSql = strSql & dr("DM_COL").ToString.Trim & " as " & dr("DM_COL_NAME").ToString.Trim & ","
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End If
        If strSql <> "" Then
            ' Left drops the trailing comma left by the loop; with no named columns the select
            ' falls back to "*".
            strSql = Left(strSql, strSql.Length - 1)
        End If
        If strSql = "" Then
            strSql = "*"
        End If
        strSql = "select " & strSql & " from " & strTable
        Dim strWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        If Not strWhere.Trim = "" Then
            strSql = strSql & " WHERE " & strWhere
        End If

        ds1 = DbUtil.GetDataSet(sysParams, strSql)
        Return ds1
    End Function

    Public Function getUIFieldTable(ByVal sysParams As String(), ByRef strField As String, ByVal strTable As String, ByVal conCol As ConditionCollection) As DataSet
        Dim ds1 As DataSet
        ' strField is a comma-separated list of UI string IDs and is rewritten in place. Each ID
        ' found in TUI_LANG for the language in sysParams(4) is selected as "ID as description",
        ' or as the ID itself when the description is blank, and its entry in strField becomes
        ' that alias. For "A, B" with only A described as Qty, it selects "A as Qty,B" and returns
        ' strField "Qty, B".
        Dim strtmp As String = strField.Trim
        Dim aryfld() As String = strtmp.Split(","c)
        For i As Integer = 0 To aryfld.Length - 1
            aryfld(i) = aryfld(i).Trim
        Next
        strtmp = strField.Trim
        ' aryfld holds trimmed IDs for the lookup and the select list, while ary keeps the
        ' caller's spacing for the text returned through strField.
        Dim ary() As String = strtmp.Split(","c)
        Dim num As Integer = 0

        Dim uicode As String = ""
        Dim strIn As String = ""
        For Each fld As String In aryfld
            strIn = strIn & "'" & fld.Trim & "',"
        Next
        If Not strIn = "" Then
            strIn = Left(strIn, strIn.Length - 1)
        End If

        Dim strSql As String = ""
        Dim strSql1 As String = "Select * From TUI_LANG Where UIL_SID in(" & strIn & ") and UIL_LANG='" & sysParams(4) & "'"
        ds1 = DbUtil.GetDataSet(sysParams, strSql1)
        If ds1.Tables(0).Rows.Count > 0 Then
            Try
                Dim dr As DataRow
                For Each dr In ds1.Tables(0).Rows
                    If dr("UIL_SID").ToString().Trim <> "" Then
                        ' Array.IndexOf is an exact, case-sensitive match against the untrimmed
                        ' UIL_SID, so the stored ID must equal the trimmed input exactly.
                        num = Array.IndexOf(Of String)(aryfld, dr("UIL_SID").ToString)
                        If num >= 0 Then
                            uicode = dr("UIL_DESC").ToString.Trim
                            If uicode = "" Then
                                uicode = dr("UIL_SID").ToString.Trim
                            End If
                            aryfld(num) = dr("UIL_SID").ToString.Trim & " as " & uicode
                            Debug.Print(dr("UIL_SID").ToString.Trim & " as " & uicode)
                            ary(num) = uicode
                        End If
                    End If
                Next
                For Each fld As String In aryfld
                    strSql = strSql & fld & ","
                Next
                strField = ""
                For Each fld As String In ary
                    strField = strField & fld & ","
                Next
                If Not strField = "" Then
                    strField = Left(strField, strField.Length - 1)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End If

        If Not strSql = "" Then
            strSql = Left(strSql, strSql.Length - 1)
        End If
        ' When TUI_LANG has no matching rows, strField is left as passed and "*" selects all
        ' columns.
        If strSql = "" Then
            strSql = "*"
        End If
        strSql = "select " & strSql & " from " & strTable
        Dim strWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        If Not strWhere.Trim = "" Then
            strSql = strSql & " WHERE " & strWhere
        End If

        ds1 = DbUtil.GetDataSet(sysParams, strSql)
        Return ds1

    End Function


#End Region

End Class
