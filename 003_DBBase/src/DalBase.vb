Option Explicit On 

Imports System.Data.SqlClient
Imports System.Data.SqlDbType

''' <summary>
''' Generic data access for one table. It builds "Select * From &lt;table&gt;" from the table name
''' and reads key, record-ID and special-column metadata from TDM and TIDF. On top of that it offers
''' listing, searching, counting, add, update and delete, with duplicate business-key checks and a
''' TSYS_LOG entry for each change. Members are Overridable so a table-specific subclass can replace
''' checks such as IsDataValid or GetSubCheckedCollection.
''' </summary>
Public Class DalBase
    ''' <summary>
    ''' Every query here either appends a WHERE to this text or swaps its "*" for a column list, so
    ''' the text must keep "*" as its only asterisk.
    ''' </summary>
    Protected m_sqlSelect As String = ""
    Protected m_tableName As String = ""

    '业务关键字段集合
    Protected m_pkBusinessFileds As FieldCollection = Nothing
    ''' <summary>
    ''' Key fields come from TDM rows with DM_KEY = 1, and the value is Nothing when there are none.
    ''' Update and isKeyChange overwrite the FldValue of these shared Field objects row by row, so
    ''' they hold the last row's values afterwards.
    ''' </summary>
    Protected m_pkFileds As FieldCollection = Nothing

    'Unique Record ID
    Protected m_NeedRecordID As Boolean = False
    ''' <summary>
    ''' This column is read from TIDF for this table and site. When it is non-empty, m_NeedRecordID
    ''' becomes True, and Add and AddUpdateDel fill the column for new rows through IDGenerator.
    ''' </summary>
    Protected m_RecordIDField As String = ""


    '系统的HS-对象名
    Protected m_HSsystemField As String = ""

    '如果有,是否有效字段
    Protected m_ActiveField As String = ""

    ''' <summary>
    ''' sysParams is not read here. Key metadata is loaded lazily by Initialize on the first check
    ''' or change, so a bare construction touches only the select text.
    ''' </summary>
    Public Sub New(ByVal TableName As String, ByVal sysParams() As String)
        m_tableName = TableName
        m_sqlSelect = GetSqlSelect()
    End Sub

    ' 初始化相关信息--------------------
    Protected Overridable Sub Initialize(ByVal sysParams() As String)
        ' The metadata counts as loaded only when business keys exist. For a table with no
        ' DM_BUSINESS_KEY rows, m_pkBusinessFileds stays Nothing, and every call that goes through
        ' Initialize queries TDM and TIDF again.
        If (Not m_pkBusinessFileds Is Nothing) And m_sqlSelect.ToString <> "" And m_tableName.ToString <> "" Then Exit Sub

        m_sqlSelect = GetSqlSelect()

        ' Tables named TUI or TUI_LANG, and tables whose trimmed name starts with V in either
        ' case, get no key metadata, so the key and business-key checks in Add, Update and Delete
        ' are skipped for them. The table name must be non-empty, because Substring(0, 1) throws
        ' on an empty string.
        If m_tableName <> "TUI" And m_tableName <> "TUI_LANG" And m_tableName.Trim.Substring(0, 1).ToUpper <> "V" Then
            m_pkBusinessFileds = GetpkBusinessFileds(sysParams)
            m_pkFileds = GetpkFileds(sysParams)

            m_RecordIDField = GetRecordIDField(sysParams)
            If m_RecordIDField.Trim <> "" Then
                m_NeedRecordID = True
            End If
        End If
    End Sub

    '如果有,是否有效字段
    Private Function GetActiveField(ByVal sysParams() As String) As String
        ' This returns the first TDM column flagged 'AC' for this table, or "" when there is none.
        ' GetList uses the column to keep only rows whose value is 'Y'.
        Dim sRet As String = ""
        Dim sWhere As String = " DM_ESPECIAL_COL = 'AC' And DM_TABLE = '" & m_tableName & "'"
        Dim fldCol As FieldCollection = GetDmFields(sysParams, sWhere)
        If Not fldCol Is Nothing Then sRet = fldCol(0).FldName
        Return sRet
    End Function

    '系统的Unique-Key-对象名
    Private Function GetRecordIDField(ByVal sysParams() As String) As String
        Dim ds As DataSet
        Dim sRet As String = ""

        ' Both values have their single quotes doubled before they go into the literal. The site
        ' comes from sysParams(0), and only the first matching row is used.
        Dim sql As String = "Select IDF_COL From TIDF Where IDF_TABLE = '" & (m_tableName & "").Replace("'", "''") & "' And IDF_SITE = '" & sysParams(0).Trim.Replace("'", "''") & "'"
        ds = AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
        If ds.Tables(0).Rows.Count > 0 Then
            sRet = ds.Tables(0).Rows(0).Item("IDF_COL").ToString.Trim
        End If
        Return sRet
    End Function

    '系统的HS-对象名
    Private Function GetHSsystemField(ByVal sysParams() As String) As String
        Dim sRet As String = ""
        ' This returns the first TDM column flagged 'HS', or "". GetList restricts that column to
        ' the list built by GetHSsystem.
        Dim sWhere As String = " DM_TABLE = '" & m_tableName & "' And DM_ESPECIAL_COL = 'HS'"
        Dim fldCol As FieldCollection = GetDmFields(sysParams, sWhere)
        If Not fldCol Is Nothing Then sRet = fldCol(0).FldName
        Return sRet
    End Function

    'TDM中符合条件的字段集合, 没有时为 Nothing
    Private Function GetDmFields(ByVal sysParams() As String, ByVal sWhere As String) As FieldCollection
        ' sWhere is joined straight after "Where", so every caller's text starts with a space.
        ' Zero rows give Nothing rather than an empty collection, which is why the callers test
        ' for Nothing and can safely read fldCol(0).
        Dim ds As DataSet = AppDB.getDataSet(sysParams, "Select DM_COL, DM_COL_TYPE From TDM Where" & sWhere, "TDM", "", "", "", Nothing)
        If ds.Tables(0).Rows.Count = 0 Then Return Nothing
        Dim fldCol As New FieldCollection
        For Each dr As DataRow In ds.Tables(0).Rows
            ' Only the name and type are set here. FldValue is filled later from a data row before
            ' the collection is used in a WHERE.
            fldCol.Add(New Field() With {.FldName = dr("DM_COL").ToString.Trim, .FldDataType = GetColType(dr("DM_COL_TYPE").ToString)})
        Next
        Return fldCol
    End Function

    Private Function GetSqlSelect() As String
        Return "Select * From " & m_tableName
    End Function

    ''' <summary>
    ''' The code is trimmed and upper-cased first, so " d " becomes "D" and maps to FldDateTime.
    ''' "I", "N" and "B" map to FldNumber. Any other code, empty included, keeps the FldString
    ''' default.
    ''' </summary>
    Private Function GetColType(ByVal colType As String) As FieldDataType
        Dim fldType As FieldDataType = FieldDataType.FldString
        Select Case colType.Trim.ToUpper
            Case "S"
                fldType = FieldDataType.FldString
            Case "I", "N", "B"
                fldType = FieldDataType.FldNumber
            Case "D"
                fldType = FieldDataType.FldDateTime
        End Select
        Return fldType
    End Function

    '业务关键字段集合
    Public Function GetpkBusinessFileds(ByVal sysParams() As String) As FieldCollection
        ' The collection is re-queried from TDM on every call, with no caching. It is Nothing when
        ' the table has no business-key rows.
        Dim sWhere As String = " DM_TABLE = '" & m_tableName & "' And DM_BUSINESS_KEY = 1"
        Dim pkBusFields As FieldCollection = GetDmFields(sysParams, sWhere)

        Return pkBusFields
    End Function

    '主键集合
    Public Function GetpkFileds(ByVal sysParams() As String) As FieldCollection
        ' Same lookup as the business keys, but with DM_KEY = 1. Callers cache the result in
        ' m_pkFileds.
        Dim sWhere As String = " DM_TABLE = '" & m_tableName & "' And DM_KEY = 1"
        Dim pkFields As FieldCollection = GetDmFields(sysParams, sWhere)

        Return pkFields
    End Function


    '判断业务关键字值是否存在
    Public Overridable Function IsPkBusinessExist(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        ' The result is True when at least one stored row matches every field in fldCol.
        ' GetItemByBusinessKey throws if fldCol lacks any business-key field.
        Initialize(sysParams)

        Dim ds As DataSet = GetItemByBusinessKey(sysParams, fldCol)
        Dim dt As DataTable = ds.Tables(0)
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    '判断业务关键字值是否存在 排除主键相同的一条记录
    Public Overridable Function IsPkBusinessExistUpdate(ByVal sysParams() As String, ByVal pkBusinessKey As FieldCollection, ByVal pkKey As FieldCollection) As Boolean
        Initialize(sysParams)

        Dim ds As DataSet

        ' The business-key equality clause and the clause built from pkKey by
        ' BuildAndSqlWhereNotEqual are joined with AND, so a row counts only if it matches both.
        ' That is how the record being updated is kept out of its own duplicate test.
        Dim sWhere As String = DbUtil.BuildAndSqlWhere(sysParams, pkBusinessKey)
        Dim sql As String = m_sqlSelect.Trim & " WHERE " & sWhere & " AND " & DbUtil.BuildAndSqlWhereNotEqual(sysParams, pkKey)
        ds = AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
        If ds.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    '判断主键值是否存在
    Public Overridable Function IsPkExist(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        ' Mirrors IsPkBusinessExist but matches on the primary-key fields through GetItemByKey.
        Initialize(sysParams)

        Dim ds As DataSet = GetItemByKey(sysParams, fldCol)
        Dim dt As DataTable = ds.Tables(0)
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    '判定数据有效性
    Public Overridable Function IsDataValid(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
        ' In this class the result is True whether or not a collection comes back. Overrides that
        ' return False make Add and AddUpdateDel throw, and make Update return False without
        ' saving.
        Dim checkedCol As CheckedCollection = GetPartentCheckedCollection(sysParams, ds)
        If checkedCol Is Nothing Then Return True
        Return True
    End Function

    '新增
    Public Overridable Function Add(ByVal sysParams() As String, ByVal ds As DataSet) As DataSet
        ' The steps run in a fixed order: load metadata, reject business-key duplicates, validate,
        ' run the date and auto-fill steps, assign record IDs, write the log entry, and finally
        ' save through CommonManipulate.
        Initialize(sysParams)

        ' Each row's key values are copied into the shared business-key Fields and checked against
        ' stored rows. Two new rows that share a business key within the same DataSet both pass
        ' this loop. A DBNull value becomes "" through ToString, and a missing column throws.
        For Each dr As DataRow In ds.Tables(0).Rows
            If Not m_pkBusinessFileds Is Nothing Then
                For Each fld As Field In m_pkBusinessFileds
                    fld.FldValue = dr(fld.FldName).ToString
                Next
                If IsPkBusinessExist(sysParams, m_pkBusinessFileds) Then
                    Throw New ACException(sysParams, "01.001.00006")
                End If
            End If
        Next

        If Not (IsDataValid(sysParams, ds)) Then
            '有错误信息直接抛出  没有的话 不提示
            Throw New ACException(sysParams, "01.001.00007")
        End If
        CheckDateOnly(sysParams, ds, True)
        AutoFillFieldsByAdd(sysParams, ds)
        If m_NeedRecordID Then
            For Each dr As DataRow In ds.Tables(0).Rows
                ' Only rows in the Added state get a generated ID. If generation fails, CancelEdit
                ' restores the row before the exception is rethrown.
                If dr.RowState = DataRowState.Added Then
                    dr.BeginEdit()
                    Try
                        dr(m_RecordIDField) = IDGenerator.GenerateID(sysParams, m_RecordIDField)
                        dr.EndEdit()
                    Catch e As Exception
                        dr.CancelEdit()
                        Throw e
                    End Try
                End If
            Next
        End If
        ' The whole incoming DataSet is logged as XML under the action "ADD".
        WriteSysLog(sysParams, "ADD", ds, m_tableName)
        DbUtil.CommonManipulate(sysParams, ds)
        Return ds
    End Function

    '新增
    Public Overridable Function AddUpdateDel(ByVal sysParams() As String, ByVal ds As DataSet) As DataSet

        ' This follows the same path as Add but has no business-key duplicate check. Rows in any
        ' state go to CommonManipulate, only Added rows get record IDs, and the log action is
        ' "ADD" whatever the row states are.
        Initialize(sysParams)

        If Not (IsDataValid(sysParams, ds)) Then
            '有错误信息直接抛出  没有的话 不提示
            Throw New ACException(sysParams, "01.001.00007")
        End If
        CheckDateOnly(sysParams, ds, True)
        AutoFillFieldsByAdd(sysParams, ds)
        If m_NeedRecordID Then
            For Each dr As DataRow In ds.Tables(0).Rows
                If dr.RowState = DataRowState.Added Then
                    dr.BeginEdit()
                    Try
                        dr(m_RecordIDField) = IDGenerator.GenerateID(sysParams, m_RecordIDField)
                        dr.EndEdit()
                    Catch e As Exception
                        dr.CancelEdit()
                        Throw e
                    End Try
                End If
            Next
        End If
        WriteSysLog(sysParams, "ADD", ds, m_tableName)
        DbUtil.CommonManipulate(sysParams, ds)
        Return ds
    End Function

    '删除
    Public Overridable Function Delete(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        ' Every primary-key field must be present in fldCol, but the WHERE is built from all of
        ' fldCol, so extra fields narrow the match further. The result is True whatever number of
        ' rows is removed.
        Initialize(sysParams)
        If Not m_pkFileds Is Nothing Then
            For Each fld As Field In m_pkFileds
                If Not fldCol.ContainsField(fld) Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If
        If Not IsCanBeDeleted(sysParams, fldCol) Then
            Throw New ACException(sysParams, "01.001.00004")
        End If

        Dim count As Integer
        Dim sWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fldCol)
        Dim sql As String = "DELETE FROM " & m_tableName & " WHERE " & sWhere
        Dim sqlSelect As String = "Select * FROM " & m_tableName & " WHERE " & sWhere
        ' The matching rows are read and logged before the DELETE runs, because afterwards they no
        ' longer exist.
        Me.WriteSysLog(sysParams, "DELETE", AppDB.getDataSet(sysParams, sqlSelect), m_tableName)
        count = DbUtil.ExecuteSql(sysParams, sql.ToString)
        Return True
    End Function

    '修改
    Public Overridable Function Update(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
        ' The date check (isAdd False) and the update auto-fill run before the per-row duplicate
        ' check. The duplicate check runs only when both business keys and primary keys are known.
        Initialize(sysParams)

        CheckDateOnly(sysParams, ds, False)
        AutoFillFieldsByUpdate(sysParams, ds)
        For Each dr As DataRow In ds.Tables(0).Rows
            If Not m_pkBusinessFileds Is Nothing Then
                For Each fld As Field In m_pkBusinessFileds
                    fld.FldValue = dr(fld.FldName).ToString
                Next
            End If
            If Not m_pkFileds Is Nothing Then
                For Each fld As Field In m_pkFileds
                    fld.FldValue = dr(fld.FldName).ToString
                Next
            End If
            If Not m_pkBusinessFileds Is Nothing AndAlso Not m_pkFileds Is Nothing Then
                If IsPkBusinessExistUpdate(sysParams, m_pkBusinessFileds, m_pkFileds) Then
                    Throw New ACException(sysParams, "01.001.00006")
                End If
            End If
        Next
        ' An invalid DataSet returns False before anything is logged or saved. Otherwise the
        ' result is the one CommonManipulate returns.
        If Not IsDataValid(sysParams, ds) Then
            Return False
        End If
        WriteSysLog(sysParams, "UPDATE", ds, m_tableName)
        Return DbUtil.CommonManipulate(sysParams, ds)
    End Function

    ''' <summary>
    ''' This only confirms that fldCol covers every key field, then returns True; nothing is read
    ''' from or written to the database here.
    ''' </summary>
    Public Overridable Function BusinessDelete(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        Initialize(sysParams)

        If Not m_pkFileds Is Nothing Then
            For Each fld As Field In m_pkFileds
                If Not fldCol.ContainsField(fld) Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' This does not call Initialize; it loads the business keys itself if they are missing, so it
    ''' can be called directly.
    ''' </summary>
    Public Overridable Function GetItemByBusinessKey(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As DataSet
        If m_pkBusinessFileds Is Nothing Then
            m_pkBusinessFileds = GetpkBusinessFileds(sysParams)
        End If

        If Not m_pkBusinessFileds Is Nothing Then
            For Each fld As Field In m_pkBusinessFileds
                If Not fldCol.ContainsField(fld) Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If


        ' All fields of fldCol become AND-ed conditions, not only the business-key ones.
        Dim sWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fldCol)
        Dim sql As String = m_sqlSelect.Trim & " WHERE " & sWhere

        Return AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)

    End Function

    '取得指定主键的记录
    Public Overridable Function GetItemByKey(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As DataSet
        ' Loads the key fields lazily, like GetItemByBusinessKey, and throws an ACException when
        ' fldCol lacks one.
        If m_pkFileds Is Nothing Then
            m_pkFileds = GetpkFileds(sysParams)
        End If

        If Not m_pkFileds Is Nothing Then
            For Each fld As Field In m_pkFileds
                If Not fldCol.ContainsField(fld) Then
                    Throw New ACException(sysParams, "01.001.00003")
                End If
            Next
        End If

        Dim sWhere As String = DbUtil.BuildAndSqlWhere(sysParams, fldCol)
        Dim sql As String = m_sqlSelect.Trim & " WHERE " & sWhere

        Return AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
    End Function

    ''' <summary>
    ''' This builds the text of an IN list for the user in sysParams(1). It always starts with
    ''' 'HS_PUBLIC' and adds each of the user's HSS_ID values except HS_PUBLIC in any case. For
    ''' example, rows HS1, hs_public and HS2 give 'HS_PUBLIC','HS1','HS2'.
    ''' </summary>
    Private Function GetHSsystem(ByVal sysParams() As String) As String
        Dim ds As DataSet
        Dim dr As DataRow
        Dim sRet As String
        Dim sql As String = "Select HSS_ID from VUSER_HSS where USER_ID = '" & (sysParams(1) & "").Replace("'", "''") & "'"
        ds = AppDB.getDataSet(sysParams, sql, "ROLEO_ROLE", "", "", "", Nothing)
        sRet = "'HS_PUBLIC',"
        For Each dr In ds.Tables(0).Rows
            If dr("HSS_ID").ToString.Trim.ToUpper <> "HS_PUBLIC" Then
                sRet = sRet & "'" & dr("HSS_ID").ToString.Trim & "',"
            End If
        Next
        ' The text always starts with 'HS_PUBLIC', so the condition holds and the trailing comma
        ' is always cut.
        If "" <> sRet.Trim & "" Then sRet = sRet.Substring(0, sRet.Length - 1)
        Return sRet
    End Function

    '查询所有记录  WHERE EXISTS ( SELECT 1 FROM RO where HS_PUBLIC or (in the right sys_id ))
    Public Overridable Function GetList(ByVal sysParams() As String) As DataSet
        ' The AC and HS columns are re-read on every call and stored in the fields. With both
        ' present, the query reads "Select * From T WHERE FLAG = 'Y' AND SYS in
        ' ('HS_PUBLIC','HS1')". With only one present, only its clause is used, and with neither
        ' the whole table is returned.
        m_ActiveField = GetActiveField(sysParams)
        m_HSsystemField = GetHSsystemField(sysParams)
        Dim sSql As String = ""

        If "" <> m_ActiveField.Trim & "" Then
            sSql = m_sqlSelect.Trim & " WHERE " & m_ActiveField & " = 'Y'"
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " AND " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        Else
            sSql = m_sqlSelect.Trim
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " WHERE " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        End If
        Return AppDB.getDataSet(sysParams, sSql, m_tableName, "", "", "", Nothing)
    End Function

    '查询所有记录分页显示
    Public Overridable Function GetList(ByVal sysParams() As String, ByVal colNames As String) As DataSet
        m_ActiveField = GetActiveField(sysParams)
        m_HSsystemField = GetHSsystemField(sysParams)
        Dim sSql As String = ""

        If "" <> m_ActiveField.Trim & "" Then
            ' colNames replaces the asterisk as written, so "ID, NAME" gives "Select  ID, NAME
            ' From T".
            sSql = m_sqlSelect.Trim.Replace("*", " " & colNames & " ") & " WHERE " & m_ActiveField & " = 'Y'"
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " AND " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        Else
            sSql = m_sqlSelect.Trim.Replace("*", " " & colNames & " ")
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " WHERE " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        End If
        Return AppDB.getDataSet(sysParams, sSql, m_tableName, "", "", "", Nothing)

    End Function

    '查询所有记录分页显示
    Public Overridable Function GetList(ByVal sysParams() As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        m_ActiveField = GetActiveField(sysParams)
        m_HSsystemField = GetHSsystemField(sysParams)
        Dim sSql As String = ""

        If "" <> m_ActiveField.Trim & "" Then
            sSql = m_sqlSelect.Trim & " WHERE " & m_ActiveField & " = 'Y'"
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " AND " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        Else
            sSql = m_sqlSelect.Trim
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " WHERE " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        End If
        ' The complete filtered result is fetched first and then handed with pageSize and pageNo
        ' to DbUtil.GetDataSetPage.
        Return DbUtil.GetDataSetPage(sysParams, AppDB.getDataSet(sysParams, sSql), pageSize, pageNo)
    End Function

    '查询所有记录分页显示
    Public Overridable Function GetList(ByVal sysParams() As String, ByVal colNames As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        m_ActiveField = GetActiveField(sysParams)
        m_HSsystemField = GetHSsystemField(sysParams)
        Dim sSql As String = ""

        If "" <> m_ActiveField.Trim & "" Then
            sSql = m_sqlSelect.Trim.Replace("*", " " & colNames & " ") & " WHERE " & m_ActiveField & " = 'Y'"
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " AND " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        Else
            sSql = m_sqlSelect.Trim.Replace("*", " " & colNames & " ")
            If "" <> m_HSsystemField.Trim & "" Then
                sSql = sSql & " WHERE " & m_HSsystemField & " in (" & GetHSsystem(sysParams) & ")"
            End If
        End If
        ' This combines the column-list replacement with the same fetch-then-page step.
        Return DbUtil.GetDataSetPage(sysParams, AppDB.getDataSet(sysParams, sSql), pageSize, pageNo)
    End Function


    '用于新增时, 提供结构
    Public Overridable Function GetStruct(ByVal sysParams() As String) As DataSet
        ' WHERE 1=2 matches no row but still returns the table's columns, so callers get an empty
        ' table to add new rows to.
        Dim sql As String = m_sqlSelect.Trim & " WHERE 1=2"
        Return AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
    End Function

    '查询
    Public Overridable Function Query(ByVal sysParams() As String, ByVal sqlWhere As String) As DataSet
        ' sqlWhere must be a non-empty condition, because WHERE is always appended to the select
        ' text.
        Dim sql As String = m_sqlSelect.Trim & " WHERE " & sqlWhere
        Return AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
    End Function

    '查询 分页显示
    Public Overridable Function Query(ByVal sysParams() As String, ByVal sqlWhere As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Dim sql As String = m_sqlSelect.Trim & " WHERE " & sqlWhere
        ' Paging is applied to the complete query result by DbUtil.GetDataSetPage.
        Return DbUtil.GetDataSetPage(sysParams, AppDB.getDataSet(sysParams, sql), pageSize, pageNo)
    End Function

    '判断是否可以删除
    Public Overridable Function IsCanBeDeleted(ByVal sysParams() As String, ByVal fc As FieldCollection) As Boolean

        ' Deletion is blocked as soon as any listed table has a row matching its CheckedField
        ' conditions. In this class GetSubCheckedCollection yields Nothing or an empty collection,
        ' so the loop finds nothing and True is returned.
        Dim cc As CheckedCollection = GetSubCheckedCollection(sysParams, fc)

        If cc Is Nothing Then
            Return True
        End If

        Dim ds As DataSet
        For Each ck As CheckedField In cc
            Dim ctable As String = ck.TableName
            Dim cWhere As String = DbUtil.BuildAndSqlWhere(sysParams, ck.Fields)
            Dim sql As String = "SELECT 1 FROM " & ctable & " WHERE " & cWhere
            ds = AppDB.getDataSet(sysParams, sql)
            If ds.Tables(0).Rows.Count > 0 Then
                Return False
            End If
        Next
        Return True
    End Function


    '取得数据子集CheckedCollection, 判断是否可以删除
    Protected Overridable Function GetSubCheckedCollection(ByVal sysParams() As String, ByVal fieldCollection As FieldCollection) As CheckedCollection

        Dim sql As String = "SELECT * FROM " & m_tableName & " WHERE " & DbUtil.BuildAndSqlWhere(sysParams, fieldCollection)
        Dim ds As DataSet = AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
        ' When the record being deleted is not found, Nothing is returned, and IsCanBeDeleted then
        ' allows the delete.
        If ds.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If
        Dim dr As DataRow = ds.Tables(0).Rows(0)

        Dim cc As New CheckedCollection()

        Return cc
    End Function

    '检查只读日期字段不可以作出改动
    Private Sub CheckDateOnly(ByVal sysParams() As String, ByVal ds As DataSet, ByVal isAdd As Boolean)
        ' Add and AddUpdateDel call this with isAdd True; Update calls it with False.
        Dim sWhere As String = " DM_ESPECIAL_COL like 'OD%' And DM_TABLE = '" & m_tableName & "'"
    End Sub

    '新增时自动填写字段
    Private Sub AutoFillFieldsByAdd(ByVal sysParams() As String, ByVal ds As DataSet)
        ' Called by Add and AddUpdateDel before record IDs are generated.
        Dim sWhere As String = " DM_ESPECIAL_COL = 'CU' And DM_TABLE = '" & m_tableName & "'"
    End Sub

    '更新时自动填写字段
    Private Sub AutoFillFieldsByUpdate(ByVal sysParams() As String, ByVal ds As DataSet)
        ' Called by Update before the business-key duplicate check.
        Dim sWhere As String = " (DM_ESPECIAL_COL = 'LU'Or DM_ESPECIAL_COL = 'LD') And DM_TABLE = '" & m_tableName & "'"

    End Sub


    '取得相关主表Checked数据
    '不同的类有不同的实现
    '返回的CheckedCollection凭此进行判断 是否可以新增/编辑/删除
    Protected Overridable Function GetPartentCheckedCollection(ByVal sysParams() As String, ByVal ds As DataSet) As CheckedCollection

        ' Returning Nothing here makes IsDataValid in this class return True.
        Return Nothing
    End Function

    Public Overridable Function Search(ByVal sysParams() As String, ByVal conCol As ConditionCollection) As DataSet
        ' The condition collection is turned into WHERE text by DbUtil and passed to Query, which
        ' adds the select text.
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Return Query(sysParams, sWhere)
    End Function

    Public Overridable Function Search(ByVal sysParams() As String, ByVal conCol As ConditionCollection, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Return Query(sysParams, sWhere, pageSize, pageNo)
    End Function

    Public Overridable Function Search(ByVal sysParams() As String, ByVal colNames As String, ByVal conCol As ConditionCollection) As DataSet
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Dim sql As String = m_sqlSelect.Trim.Replace("*", " " & colNames & " ") & " WHERE " & sWhere
        Return AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
    End Function
    Public Overridable Function Search(ByVal sysParams() As String, ByVal colNames As String, ByVal ordercolNames As String, ByVal conCol As ConditionCollection) As DataSet
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        ' ordercolNames is appended as written after ORDER BY, for example "NAME DESC".
        Dim sql As String = m_sqlSelect.Trim.Replace("*", " " & colNames & " ") & " WHERE " & sWhere & " ORDER BY " & ordercolNames
        Return AppDB.getDataSet(sysParams, sql, m_tableName, "", "", "", Nothing)
    End Function

    Public Overridable Function Search(ByVal sysParams() As String, ByVal colNames As String, ByVal conCol As ConditionCollection, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Dim sql As String = m_sqlSelect.Trim.Replace("*", " " & colNames & " ") & " WHERE " & sWhere
        ' Column list and condition as in the overload above, with paging applied to the full
        ' result.
        Return DbUtil.GetDataSetPage(sysParams, AppDB.getDataSet(sysParams, sql), pageSize, pageNo)
    End Function
    Public Overridable Function Search(ByVal sysParams() As String, ByVal colNames As String, ByVal ordercolNames As String, ByVal conCol As ConditionCollection, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)
        Dim sql As String = m_sqlSelect.Trim.Replace("*", " " & colNames & " ") & " WHERE " & sWhere & " ORDER BY " & ordercolNames
        Return DbUtil.GetDataSetPage(sysParams, AppDB.getDataSet(sysParams, sql), pageSize, pageNo)
    End Function

    '取得记录数
    Public Overridable Function GetRecordCount(ByVal sysParams() As String) As Integer
        ' This counts every row of the table; the AC and HS filters that GetList applies are not
        ' used here. The first cell of the result is converted with CInt.
        Dim sql As String = "SELECT COUNT(*) FROM " & m_tableName
        Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
        Return CInt(ds.Tables(0).Rows(0).Item(0))
    End Function

    '取得记录数
    Public Overridable Function GetRecordCount(ByVal sysParams() As String, ByVal conCol As ConditionCollection) As Integer
        Dim sql As String = "SELECT COUNT(*) FROM " & m_tableName
        Dim sWhere As String = DbUtil.BuildSqlByConditionCollection(sysParams, conCol)

        ' When the conditions build to empty text, no WHERE is added and the whole table is
        ' counted.
        If "" & sWhere.Trim <> "" Then
            sql &= " WHERE " & sWhere
        End If
        Dim ds As DataSet = AppDB.getDataSet(sysParams, sql)
        Return CInt(ds.Tables(0).Rows(0).Item(0))
    End Function

    '更新传入的DataSet,如果有关键字变动,更新为新值.
    Public Function isKeyChange(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
        ' Each row's key values are copied into the shared key Fields, so afterwards they hold the
        ' last row's values. The result is the initial False.
        If m_pkFileds Is Nothing Then
            m_pkFileds = GetpkFileds(sysParams)
        End If
        Dim ret As Boolean = False

        For Each row As System.Data.DataRow In ds.Tables(0).Rows
            For Each col As Field In m_pkFileds
                Dim mes As String = ""
                'DB 仅含有原始值 从Web Form传入的 更新值 存入 ds
                col.FldValue = row.Item(col.FldName).ToString
            Next
        Next

        Return ret
    End Function

    Public Sub WriteSysLog(ByVal sysParams() As String, ByVal Action As String, ByVal ds As DataSet, ByVal TableName As String)
        ' A Nothing DataSet is logged with empty content. The empty TSYS_LOG structure comes from
        ' WHERE 1=2, one new row takes site sysParams(0), user sysParams(1), the action and the
        ' XML, and it is saved through CommonManipulate. sysParams must have at least two
        ' elements.
        Dim DsContent As String = ""
        If ds IsNot Nothing Then
            DsContent = ds.GetXml
        End If
        Dim dsTmp As DataSet
        Dim drTmp As DataRow
        Dim sql As String = "select * from TSYS_LOG WHERE 1=2"
        dsTmp = AppDB.getDataSet(sysParams, sql, "TSYS_LOG", "", "", "", Nothing)
        drTmp = dsTmp.Tables(0).NewRow()
        drTmp.Item("SYS_LOG_SITE") = sysParams(0)
        drTmp.Item("SYS_LOG_TABLE") = TableName
        drTmp.Item("SYS_LOG_USER") = sysParams(1)
        drTmp.Item("SYS_LOG_ACTION") = Action
        drTmp.Item("SYS_LOG_CONTENT") = DsContent
        dsTmp.Tables(0).Rows.Add(drTmp)
        DbUtil.CommonManipulate(sysParams, dsTmp)
    End Sub

    ''' <summary>
    ''' Same pattern as WriteSysLog, writing site, user and action into TSYS_LOG_ONOFF with no
    ''' content column.
    ''' </summary>
    Public Sub WriteSysLog_LogOnOff(ByVal sysParams() As String, ByVal Action As String)
        Dim dsTmp As DataSet
        Dim drTmp As DataRow
        Dim sql As String = "select * from TSYS_LOG_ONOFF WHERE 1=2"
        dsTmp = AppDB.getDataSet(sysParams, sql, "TSYS_LOG_ONOFF", "", "", "", Nothing)
        drTmp = dsTmp.Tables(0).NewRow()
        drTmp.Item("SYSL_ONOFF_SITE") = sysParams(0)
        drTmp.Item("SYSL_ONOFF_USER") = sysParams(1)
        drTmp.Item("SYSL_ONOFF_ACTION") = Action
        dsTmp.Tables(0).Rows.Add(drTmp)
        DbUtil.CommonManipulate(sysParams, dsTmp)
    End Sub

End Class
