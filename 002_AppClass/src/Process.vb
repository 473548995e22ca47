' Reads and updates process rows through the DBase base class, building condition lists that
' Search turns into a query. Every query method calls Initialize(sysParams) first, and all of them
' except Get_PROCESS_DoWith require PROCESS_FLAG to equal "0". A query either returns the whole
' DataSet or reads one column from its first row, giving "" when nothing matches. Each update
' method fetches a row with GetItemByKey, changes one column and writes it back with Update,
' raising ACException when the key finds no row. modify_P_Dowith reads the current text through
' Get_Dowith before appending to it, and Add_PROCESS builds a new row from GetStruct and inserts
' it with Add.
Imports DBCommon
Imports System.Data
Imports System.Transactions

Public Class Process : Inherits DBase

    ''' <summary>
    ''' Passes "TWFE_PROCESS" to the DBase constructor; every other member relies on the base
    ''' class's Initialize, Search, GetItemByKey, GetStruct, Add or Update.
    ''' </summary>
    Sub New()
        MyBase.New("TWFE_PROCESS")
    End Sub
#Region "Medthods"
    '---获取流程列表
    Public Function Get_PROCESS(ByVal sysParams() As String, ByVal PROCESS_ID As String) As DataSet
        ' Lists the rows whose PROCESS_FLAG is "0" and, when PROCESS_ID is given, leaves that one
        ' process out. For example, PROCESS_ID "12" returns every other flagged row, while ""
        ' returns all of them.
        Try
            '初始化
            Initialize(sysParams)
            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)

            ' VB string comparison treats Nothing as equal to "", so a null PROCESS_ID adds no
            ' exclusion either.
            If PROCESS_ID <> "" Then
                conItm = New ConditionItem
                conItm.FldName = "PROCESS_ID"
                conItm.FldDataType = FieldDataType.FldNumber
                conItm.FldValue = PROCESS_ID
                conItm.CompareOp = CompareOp.NotEqual
                conItm.LogicOp = LogicOp.And
                colCon.Add(conItm)
            End If

            Return Search(sysParams, colCon)
        Catch ex As Exception
            ' The location text and the exception go to PreHandleBllException, and the exception
            ' is then rethrown so the caller still sees the failure; every later Catch block
            ' follows the same pattern.
            Dim strLocation As String = _
           "public DataSet Get_PROCESS(string[] sysParams)"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Function
    '-- 有条件条件
    Public Function Get_PROCESS(ByVal sysParams() As String, _
                                      ByVal strQuery As String, ByVal PROCESS_ID As String) As DataSet
        ' Searches within one site and system, taking the site from sysParams(0) and the system
        ' from sysParams(5). sysParams therefore needs at least six elements; a shorter array
        ' throws IndexOutOfRangeException, which the Catch handles and rethrows.
        Try
            '初始化
            Initialize(sysParams)
            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)

            conItm = New ConditionItem
            conItm.FldName = "PROCESS_SITE_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = sysParams(0)
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)

            conItm = New ConditionItem
            conItm.FldName = "PROCESS_HSSYSTEM_ID" '系统公共属性
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = sysParams(5)
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)

            ' The left bracket here and the right bracket on the next item group the two LIKE
            ' tests, so the filter reads flag AND site AND system AND (form id LIKE OR name LIKE).
            ' For example, strQuery "ab" matches a row whose PROCESS_NAME contains "ab" even when
            ' its form id does not.
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FORM_ID"
            conItm.FldDataType = FieldDataType.FldString
            ' An empty strQuery gives "%%", which matches any non-null value. Any wildcard
            ' characters inside strQuery are passed on unchanged.
            conItm.FldValue = "%" + strQuery + "%"
            conItm.CompareOp = CompareOp.Like
            conItm.LogicOp = LogicOp.And
            conItm.LeftBracket = LeftBracketOp.One
            colCon.Add(conItm)

            conItm = New ConditionItem
            conItm.FldName = "PROCESS_NAME"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "%" + strQuery + "%"
            conItm.CompareOp = CompareOp.Like
            ' The Or here is what makes a match in either column enough. Because it sits inside
            ' the brackets, it does not loosen the site and system tests.
            conItm.LogicOp = LogicOp.Or
            conItm.RightBracket = RightBracketOp.One
            colCon.Add(conItm)


            Return Search(sysParams, colCon)
        Catch ex As Exception
            Dim strLocation As String = _
           "public DataSet Get_PROCESS(string[] sysParams)"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Function
    Public Function Get_PROCESS_Content(ByVal sysParams() As String, ByVal PROCESS_ID As String) As DataSet
        Dim strSiteId As String = ""
        ' Returns the full DataSet for one process id, limited to PROCESS_FLAG "0". A row with any
        ' other flag therefore gives an empty table rather than an error.
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)

            Return Search(sysParams, colCon)

        Catch ex As Exception
            Dim strLocation As String = _
           "Public Function Get_PROCESS_Content(ByVal sysParams As String"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Lists active processes whose status is not the given one, across all sites and systems.
    ''' </summary>
    Public Function Query_PROCESS(ByVal sysParams() As String, ByVal PROCESS_STATUS As String) As DataSet
        Try
            '初始化
            Initialize(sysParams)
            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_STATUS"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = PROCESS_STATUS
            ' A missing status counts as empty, so processes not yet given one are listed too.
            conItm.CompareOp = CompareOp.NotEquNull
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            Return Search(sysParams, colCon)
        Catch ex As Exception
            Dim strLocation As String = _
           "Public Function Query_PROCESS(ByVal sysParams As String(), ByVal PROCESS_STATUS As String) As DataSet"
            PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Function
    '修改状态
    Public Sub modify_P_Status(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal PROCESS_STATUS As String)
        ' Sets PROCESS_STATUS on the row that GetItemByKey finds by PROCESS_ID alone, so this
        ' update does not look at PROCESS_FLAG.
        Try


            Dim ds As DataSet
            Dim fld As Field

            Dim fldCol As New FieldCollection
            fld = New Field
            fld.FldName = "PROCESS_ID"
            fld.FldDataType = DBCommon.FieldDataType.FldNumber
            fld.FldValue = PROCESS_ID
            fldCol.Add(fld)

            ds = GetItemByKey(sysParams, fldCol)

            ' Only the first row returned is edited. An empty table leads to ACException
            ' "01.002.00003", which the Catch below passes to PreHandleBllException and rethrows
            ' like any other failure.
            If ds.Tables(0).Rows.Count > 0 Then

                ' EndEdit commits the proposed value into the row's current version and marks the
                ' row Modified, and that is the change Update then writes.
                ds.Tables(0).Rows(0).BeginEdit()
                ds.Tables(0).Rows(0).Item("PROCESS_STATUS") = PROCESS_STATUS
                ds.Tables(0).Rows(0).EndEdit()

                Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strLocation As String = _
              "Public Sub modify_P_Status"
            PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Sub


    Public Function Get_PROCESS_ID(ByVal sysParams() As String, ByVal PROCESS_NAME As String) As String
        Dim strSiteId As String = ""
        ' Finds a process id by exact name among rows flagged "0" and returns it as text, or ""
        ' when none matches. If several rows share the name, the first row Search returns is used,
        ' since no ordering is requested.
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_NAME"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_NAME
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            Dim ds As DataSet = Search(sysParams, colCon)
            If ds.Tables(0).Rows.Count > 0 Then
                strSiteId = ds.Tables(0).Rows(0).Item("PROCESS_ID").ToString
            End If


        Catch ex As Exception
            Dim strLocation As String = _
                    "Public Function Get_PROCESS_ID"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try

        ' The return sits after the Try block, so the "" default reaches the caller when there is
        ' no match; after an exception the rethrow means this line is never reached.
        Return strSiteId
    End Function


    Public Function Get_PROCESS_DoWith(ByVal sysParams() As String, ByVal PROCESS_DOWITH_RE As String, ByVal PROCESS_ID As String) As Boolean
        Dim result As Boolean = False
        ' Returns True when the row with PROCESS_ID has a PROCESS_DOWITH_RE that contains the
        ' given text anywhere. modify_P_Dowith appends to that column, so stored "AB" becomes
        ' "ABCD" after appending "CD", and a check for "CD" then returns True. An empty argument
        ' gives "%%", which matches any non-null stored text.
        Try
            Initialize(sysParams)

            Dim _ds As DataSet
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_DOWITH_RE"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = "%" + PROCESS_DOWITH_RE + "%"
            conItm.CompareOp = CompareOp.Like
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            _ds = Search(sysParams, colCon)
            If _ds.Tables(0).Rows.Count > 0 Then
                result = True
            End If


        Catch ex As Exception
            Dim strLocation As String = _
                " Public Function Get_PROCESS_DoWith(ByVal sysParams As String(), ByVal PROCESS_DOWITH_RE As String) As Boolean"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
        ' Stays False when Search finds no row; unlike Get_Dowith, no PROCESS_FLAG condition is
        ' applied.
        Return result
    End Function

    Public Function Add_PROCESS(ByVal sysParams As String(), ByVal BPROCESS_NAME As String, ByVal BPROCESS_TYPE As String, _
                                ByVal PROCESS_CLASS As String, ByVal PROCESS_RELATION As String, ByVal BPROCESS_FORM_TYPE As String, ByVal BPROCESS_FORM_ID As String, ByVal BPROCESS_STATUS As String, ByVal BPROCESS_SITE_ID As String, ByVal BPROCESS_HSSYSTEM_ID As String, ByVal PROCESS_CONTENT As String, ByVal BPROCESS_REMARK As String) As DataSet

        ' GetStruct supplies a DataSet whose first table has the process columns, and the new row
        ' is built from that table. Add inserts it, and the DataSet that Add returns is passed
        ' back to the caller. There is no Try block here, so failures reach the caller without
        ' PreHandleBllException.
        Dim itemDataSet As DataSet = GetStruct(sysParams)
        Dim dRow As DataRow
        Dim Item As Object
        ' Item is declared Object, so the call to next is bound at run time, which requires Option
        ' Strict Off. Each call creates a new Random seeded from the system clock.
        Item = New System.Random()

        ' NewRow only creates a detached row. It joins the table at the Rows.Add call below, and
        ' Add sees only rows that are in the table.
        dRow = itemDataSet.Tables(0).NewRow
        ' PROCESS_CODE is 17 digits: 14 from the clock, then 3 from Next(100, 999), which returns
        ' 100 to 998.
        dRow.Item("PROCESS_CODE") = Format(Now, "yyyyMMddHHmmss") & Item.next(100, 999).ToString

        ' The values are stored as the strings given. If a column has a non-string type, the
        ' DataTable converts the string when storing it and throws ArgumentException when it
        ' cannot.
        dRow.Item("PROCESS_NAME") = BPROCESS_NAME
        dRow.Item("PROCESS_TYPE") = BPROCESS_TYPE
        dRow.Item("PROCESS_CLASS") = PROCESS_CLASS
        dRow.Item("PROCESS_RELATION") = PROCESS_RELATION
        dRow.Item("PROCESS_FORM_TYPE") = BPROCESS_FORM_TYPE
        dRow.Item("PROCESS_FORM_ID") = BPROCESS_FORM_ID
        dRow.Item("PROCESS_STATUS") = BPROCESS_STATUS
        dRow.Item("PROCESS_SITE_ID") = BPROCESS_SITE_ID
        dRow.Item("PROCESS_HSSYSTEM_ID") = BPROCESS_HSSYSTEM_ID
        dRow.Item("PROCESS_CONTENT") = PROCESS_CONTENT
        dRow.Item("PROCESS_REMARK") = BPROCESS_REMARK
        itemDataSet.Tables(0).Rows.Add(dRow)
        Return Add(sysParams, itemDataSet)
    End Function

    Public Function Get_FORMPROCESS_ID(ByVal sysParams() As String, ByVal PROCESS_FORM_ID As String) As String
        Dim strSiteId As String = ""
        ' Returns the largest PROCESS_ID among rows flagged "0" for the given form id, or "" when
        ' none matches. For example, if ids 7 and 9 share the form, the result is "9".
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FORM_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_FORM_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            ' The order clause is what puts the largest id in row 0. Without it, the order of
            ' several matches would be unspecified.
            Dim ds As DataSet = Search(sysParams, colCon, "*", "", "order by PROCESS_ID desc")
            If ds.Tables(0).Rows.Count > 0 Then
                strSiteId = ds.Tables(0).Rows(0).Item("PROCESS_ID").ToString
            End If


        Catch ex As Exception
            Dim strLocation As String = _
                    "Public Function Get_PROCESS_ID"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try

        Return strSiteId
    End Function
    Public Function Get_PROCESS_Class(ByVal sysParams() As String, ByVal FIRM_ID As String) As String
        Dim strSiteId As String = ""
        ' Returns PROCESS_CLASS from the first flagged row whose PROCESS_FORM_ID equals FIRM_ID.
        ' No ordering is requested, so when a form has several processes, the row chosen may
        ' differ from the one Get_FORMPROCESS_ID picks.
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FORM_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = FIRM_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            Dim ds As DataSet = Search(sysParams, colCon)
            If ds.Tables(0).Rows.Count > 0 Then
                ' DBNull.ToString gives "", so a null PROCESS_CLASS looks the same as no matching
                ' row.
                strSiteId = ds.Tables(0).Rows(0).Item("PROCESS_CLASS").ToString
            End If

        Catch ex As Exception
            Dim strLocation As String = _
                    "Public Function Get_PROCESS_Class(ByVal sysParams As String()"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try

        Return strSiteId
    End Function
    Public Function Get_ProcessStatus(ByVal sysParams() As String, ByVal PROCESS_FORM_ID As String) As String
        Dim strSiteId As String = ""
        ' Reads PROCESS_STATUS for a form the same way. A caller cannot tell a missing row from a
        ' null status, because both give "".
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FORM_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_FORM_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            Dim ds As DataSet = Search(sysParams, colCon)
            If ds.Tables(0).Rows.Count > 0 Then
                strSiteId = ds.Tables(0).Rows(0).Item("PROCESS_STATUS").ToString
            End If

        Catch ex As Exception
            Dim strLocation As String = _
                    "Public Function Get_ProcessStatus"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try

        Return strSiteId
    End Function
    Public Sub modify_P_Dowith(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal BPROCESS_DOWITH_RE As String)
        ' Appends to PROCESS_DOWITH_RE instead of replacing it: the stored text is read through
        ' Get_Dowith and BPROCESS_DOWITH_RE is added to its end, so "A" plus "B" is saved as "AB".
        Try
            Dim ds As DataSet
            Dim fld As Field
            Dim fldCol As New FieldCollection
            fld = New Field
            fld.FldName = "PROCESS_ID"
            fld.FldDataType = DBCommon.FieldDataType.FldNumber
            fld.FldValue = PROCESS_ID
            fldCol.Add(fld)
            ds = GetItemByKey(sysParams, fldCol)
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                ' Get_Dowith requires PROCESS_FLAG "0", but GetItemByKey above does not. For a row
                ' with another flag, Get_Dowith returns "", and the column is then set to
                ' BPROCESS_DOWITH_RE alone.
                ds.Tables(0).Rows(0).Item("PROCESS_DOWITH_RE") = Get_Dowith(sysParams, PROCESS_ID) + BPROCESS_DOWITH_RE
                ds.Tables(0).Rows(0).EndEdit()
                Update(sysParams, ds)
            Else
                ' Raised inside the Try block, so it passes through PreHandleBllException before
                ' reaching the caller.
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strLocation As String = _
              "Public Sub modify_P_Status"
            PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Sub
    Public Function Get_Dowith(ByVal sysParams() As String, ByVal PROCESS_ID As String) As String
        Dim strSiteId As String = ""
        ' Returns the stored PROCESS_DOWITH_RE for the id. It gives "" when there is no flagged
        ' row or when the column is null, and modify_P_Dowith relies on this as its starting text.
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            Dim ds As DataSet = Search(sysParams, colCon)
            If ds.Tables(0).Rows.Count > 0 Then
                strSiteId = ds.Tables(0).Rows(0).Item("PROCESS_DOWITH_RE").ToString
            End If

        Catch ex As Exception
            Dim strLocation As String = _
                    "Public Function Get_ProcessStatus"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try

        Return strSiteId
    End Function
    Public Function Get_SvgContent(ByVal sysParams() As String, ByVal PROCESS_ID As String) As String
        Dim strSiteId As String = ""
        ' Returns PROCESS_CONTENT, the column that Add_PROCESS fills on insert and
        ' modify_SvgContent replaces. It gives "" when there is no flagged row or when the column
        ' is null.
        Try
            '初始化
            Initialize(sysParams)

            '设定查询条件
            Dim colCon As New ConditionCollection
            Dim conItm As ConditionItem

            conItm = New ConditionItem
            conItm.FldName = "PROCESS_ID"
            conItm.FldDataType = FieldDataType.FldNumber
            conItm.FldValue = PROCESS_ID
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            conItm = New ConditionItem
            conItm.FldName = "PROCESS_FLAG"
            conItm.FldDataType = FieldDataType.FldString
            conItm.FldValue = "0"
            conItm.CompareOp = CompareOp.Equal
            conItm.LogicOp = LogicOp.And
            colCon.Add(conItm)
            Dim ds As DataSet = Search(sysParams, colCon)
            If ds.Tables(0).Rows.Count > 0 Then
                strSiteId = ds.Tables(0).Rows(0).Item("PROCESS_CONTENT").ToString
            End If

        Catch ex As Exception
            Dim strLocation As String = _
                    "Public Function Get_ProcessContent(ByVal sysParams As String(), ByVal PROCESS_ID As String) As String"
            Me.PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try

        Return strSiteId
    End Function

    Public Sub modify_SvgContent(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal PROCESS_CONTENT As String)
        ' Overwrites PROCESS_CONTENT entirely, unlike modify_P_Dowith, which appends. The row is
        ' found by PROCESS_ID alone, whatever its PROCESS_FLAG.
        Try
            Dim ds As DataSet
            Dim fld As Field
            Dim fldCol As New FieldCollection
            fld = New Field
            fld.FldName = "PROCESS_ID"
            fld.FldDataType = DBCommon.FieldDataType.FldNumber
            fld.FldValue = PROCESS_ID
            fldCol.Add(fld)
            ds = GetItemByKey(sysParams, fldCol)
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                ds.Tables(0).Rows(0).Item("PROCESS_CONTENT") = PROCESS_CONTENT
                ds.Tables(0).Rows(0).EndEdit()
                Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strLocation As String = _
              "    Public Sub modify_SvgContent(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal PROCESS_CONTENT As String)"
            PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Sub
    Public Sub modify_SvgImage(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal PROCESS_FORM_ID As String, ByVal PROCESS_IMAGE As String)
        ' GetItemByKey receives both PROCESS_ID and PROCESS_FORM_ID as key fields, so the row must
        ' match both. A correct id with a different form id gives an empty table and the
        ' ACException below.
        Try
            Dim ds As DataSet
            Dim fld As Field
            Dim fldCol As New FieldCollection
            fld = New Field
            fld.FldName = "PROCESS_ID"
            fld.FldDataType = DBCommon.FieldDataType.FldNumber
            fld.FldValue = PROCESS_ID
            fldCol.Add(fld)
            fld = New Field
            fld.FldName = "PROCESS_FORM_ID"
            fld.FldDataType = DBCommon.FieldDataType.FldNumber
            fld.FldValue = PROCESS_FORM_ID
            fldCol.Add(fld)
            ds = GetItemByKey(sysParams, fldCol)
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                ' Only PROCESS_IMAGE changes. PROCESS_CONTENT, which the other SVG methods read
                ' and write, is left as it was.
                ds.Tables(0).Rows(0).Item("PROCESS_IMAGE") = PROCESS_IMAGE
                ds.Tables(0).Rows(0).EndEdit()
                Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strLocation As String = _
              "Public Sub modify_SvgImage(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal PROCESS_FORM_ID As String, ByVal PROCESS_IMAGE As String)"
            PreHandleBllException(sysParams, Me, strLocation, ex)
            Throw ex
        End Try
    End Sub

#End Region
End Class
