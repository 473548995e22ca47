' Reads and writes rows of the TWBS_PROCESS table through the DBCommon.DBase base class. Each
' query calls Initialize with sysParams, builds a ConditionCollection of AND-joined conditions and
' hands it to the base Search. All queries except the two-argument Get_PROCESS overload skip rows
' whose BPROCESS_FLAG is 0; that overload keeps only flag 1. Each modify method loads one row by
' BPROCESS_ID through GetItemByKey, edits that row and writes it back with Update. Add_PROCESS
' fills a new row from GetStruct and passes it to Add. Failures go to PreHandleBllException and
' are then thrown again.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports DBCommon
Public Class BProcess
    Inherits DBCommon.DBase

    Public Sub New()
        ' None of the methods below name a table themselves, so this name passed to the base
        ' constructor is the only table reference in the class.
        MyBase.New("TWBS_PROCESS")
    End Sub
    '根据基础表取息
    Public Function Get_PROCESS(ByVal sysParams() As String, ByVal strType As String, ByVal BPROCESS_ID As String, ByVal SITE_ID As String, ByVal HSSYSTEM_ID As String, Optional ByVal selfBPROCESS_ID As String = "") As DataSet
        Try
            ' Every query method calls Initialize with the same sysParams before it builds
            ' conditions and searches; the modify methods and Add_PROCESS do not.
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem

            ' This base condition is always added, so rows flagged 0 never reach the caller even
            ' when every optional argument is empty. FldNumber makes the "0" a numeric comparison.
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)


            If strType <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "BPROCESS_TYPE"
                CondItem.FldDataType = FieldDataType.FldString
                CondItem.FldValue = strType
                CondItem.CompareOp = CompareOp.Equal
                CondItem.LogicOp = LogicOp.And
                Conds.Add(CondItem)
            End If

            ' NotIn makes BPROCESS_ID a set of rows to leave out, the reverse of selfBPROCESS_ID
            ' below, which uses In to keep only the given IDs. When both are given, a row must be
            ' in the self set and not in the excluded set.
            If BPROCESS_ID <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "BPROCESS_ID"
                CondItem.FldDataType = FieldDataType.FldString
                CondItem.FldValue = BPROCESS_ID
                CondItem.CompareOp = CompareOp.NotIn
                CondItem.LogicOp = LogicOp.And
                Conds.Add(CondItem)
            End If

            ' The optional parameter defaults to "", so callers that omit it get no In condition.
            If selfBPROCESS_ID <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "BPROCESS_ID"
                CondItem.FldDataType = FieldDataType.FldString
                CondItem.FldValue = selfBPROCESS_ID
                CondItem.CompareOp = CompareOp.In
                CondItem.LogicOp = LogicOp.And
                Conds.Add(CondItem)
            End If

            ' Site and HS system filters are exact matches, unlike the Like match on form type in
            ' the overload further down.
            If SITE_ID <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "BPROCESS_SITE_ID"
                CondItem.FldDataType = FieldDataType.FldString
                CondItem.FldValue = SITE_ID
                CondItem.CompareOp = CompareOp.Equal
                CondItem.LogicOp = LogicOp.And
                Conds.Add(CondItem)
            End If
            If HSSYSTEM_ID <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "BPROCESS_HSSYSTEM_ID"
                CondItem.FldDataType = FieldDataType.FldString
                CondItem.FldValue = HSSYSTEM_ID
                CondItem.CompareOp = CompareOp.Equal
                CondItem.LogicOp = LogicOp.And
                Conds.Add(CondItem)
            End If
            ' The DataSet from the base Search is returned unchanged; callers get an empty table,
            ' not an exception, when nothing matches.
            Return MyBase.Search(sysParams, Conds)
        Catch ex As Exception
            ' The operation name is only a label passed to PreHandleBllException along with the
            ' exception. The exception is then thrown again, so callers still see the failure.
            Dim strOperationName As String = "public DataSet Get_PROCESS(string[] sysParams)"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows by exact BPROCESS_ID. If BPROCESS_ID is empty, only the flag condition is
    ''' applied, so every row with a flag other than 0 comes back rather than none.
    ''' </summary>
    Public Function Get_PROCESSValue(ByVal sysParams() As String, ByVal BPROCESS_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem


            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)

            If BPROCESS_ID <> "" Then
                CondItem = New ConditionItem
                CondItem.FldName = "BPROCESS_ID"
                CondItem.FldDataType = FieldDataType.FldString
                CondItem.FldValue = BPROCESS_ID
                CondItem.CompareOp = CompareOp.Equal
                CondItem.LogicOp = LogicOp.And
                Conds.Add(CondItem)
            End If

            Return MyBase.Search(sysParams, Conds)
        Catch ex As Exception
            Dim strOperationName As String = "Public Function Get_PROCESSValue(ByVal sysParams As String(), ByVal BPROCESS_ID As String) As DataSet"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' This overload differs from the others. It keeps only rows whose flag is exactly 1, not every
    ''' flag other than 0. It also keeps only form types that match the argument. Only four columns
    ''' come back.
    ''' </summary>
    Public Function Get_PROCESS(ByVal sysParams() As String, ByVal BPROCESS_FORM_TYPE As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem


            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "1"
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)

            ' A fresh ConditionItem is needed here, because changing the one already added to
            ' Conds would change the flag condition as well.
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FORM_TYPE"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = BPROCESS_FORM_TYPE
            ' Like, so rows are kept when their form type matches BPROCESS_FORM_TYPE. No
            ' empty-string guard exists here, so the condition is always added.
            CondItem.CompareOp = CompareOp.Like
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)

            ' The third argument lists the columns to return. The two empty strings are passed to
            ' the base Search as they are.
            Return MyBase.Search(sysParams, Conds, "BPROCESS_ID,BPROCESS_NAME,BPROCESS_CONTENT,BPROCESS_TYPE", "", "")
        Catch ex As Exception
            Dim strOperationName As String = "Public Function Get_PROCESS(ByVal sysParams As String(), ByVal BPROCESS_FORM_TYPE As String) As DataSet"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Sets BPROCESS_STATUS on the row whose key is PROCESS_ID and leaves every other column as it
    ''' was. The row is read first, so the update works on the values held at read time.
    ''' </summary>
    Public Sub modify_P_Status(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal PROCESS_STATUS As String)
        Try
            Dim ds As DataSet
            Dim flds As New FieldCollection
            Dim Fld As Field
            Fld = New Field
            Fld.FldName = "BPROCESS_ID"
            Fld.FldDataType = FieldDataType.FldString
            Fld.FldValue = PROCESS_ID
            flds.Add(Fld)
            ' The key is given as a FieldCollection with one field, BPROCESS_ID, so only that
            ' column is used to find the row.
            ds = MyBase.GetItemByKey(sysParams, flds)
            ' Only Rows(0) is edited. A key lookup is expected to return at most one row.
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                row = ds.Tables(0).Rows(0)
                ' BeginEdit and EndEdit bracket the change, so the row holds the new value as its
                ' current version before the DataSet goes to Update.
                row.BeginEdit()
                row("BPROCESS_STATUS") = PROCESS_STATUS
                row.EndEdit()
                MyBase.Update(sysParams, ds)
            Else
                ' This is thrown inside the Try, so a missing row also goes through
                ' PreHandleBllException before it reaches the caller.
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Sub modify_P_Status"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes BPROCESS_FLAG as given. Writing "0" hides the row from every flag-filtered query in
    ''' this class, and the form-type overload also drops any value other than "1".
    ''' </summary>
    Public Sub modify_P_Flag(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal BPROCESS_FLAG As String)
        Try
            Dim ds As DataSet
            Dim flds As New FieldCollection
            Dim Fld As Field
            Fld = New Field
            Fld.FldName = "BPROCESS_ID"
            Fld.FldDataType = FieldDataType.FldString
            Fld.FldValue = PROCESS_ID
            flds.Add(Fld)
            ds = MyBase.GetItemByKey(sysParams, flds)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                row = ds.Tables(0).Rows(0)
                row.BeginEdit()
                row("BPROCESS_FLAG") = BPROCESS_FLAG
                row.EndEdit()
                MyBase.Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Sub modify_P_Flag(ByVal sysParams As String(), ByVal PROCESS_ID As String, ByVal BPROCESS_FLAG As String)"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites six columns in one update: relation, name, type, site, HS system and form type.
    ''' Empty arguments are written as empty strings, not skipped. Status, class, form ID, content,
    ''' remark and flag are left untouched.
    ''' </summary>
    Public Sub modify_P_Name(ByVal sysParams() As String, ByVal PROCESS_ID As String, ByVal BPROCESS_NAME As String, ByVal BPROCESS_TYPE As String, ByVal BPROCESS_FORM_TYPE As String, ByVal BPROCESS_SITE_ID As String, ByVal BPROCESS_HSSYSTEM_ID As String, ByVal BPROCESS_RELATION As String)
        Try
            Dim ds As DataSet
            Dim flds As New FieldCollection
            Dim Fld As Field
            Fld = New Field
            Fld.FldName = "BPROCESS_ID"
            Fld.FldDataType = FieldDataType.FldString
            Fld.FldValue = PROCESS_ID
            flds.Add(Fld)
            ds = MyBase.GetItemByKey(sysParams, flds)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                row = ds.Tables(0).Rows(0)
                row.BeginEdit()
                row("BPROCESS_RELATION") = BPROCESS_RELATION
                row("BPROCESS_NAME") = BPROCESS_NAME
                row("BPROCESS_TYPE") = BPROCESS_TYPE
                row("BPROCESS_SITE_ID") = BPROCESS_SITE_ID
                row("BPROCESS_HSSYSTEM_ID") = BPROCESS_HSSYSTEM_ID
                row("BPROCESS_FORM_TYPE") = BPROCESS_FORM_TYPE
                row.EndEdit()
                MyBase.Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = " Public Sub modify_P_Name(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds one new row and inserts it. Unlike the other methods, it has no Try block and does
    ''' not call Initialize, so its exceptions reach the caller without PreHandleBllException.
    ''' </summary>
    Public Function Add_PROCESS(ByVal sysParams() As String, ByVal BPROCESS_NAME As String, ByVal BPROCESS_TYPE As String, _
    ByVal BPROCESS_CLASS As String, ByVal BPROCESS_RELATION As String, ByVal BPROCESS_FORM_ID As String, _
    ByVal BPROCESS_FORM_TYPE As String, ByVal BPROCESS_STATUS As String, ByVal BPROCESS_SITE_ID As String, _
    ByVal BPROCESS_HSSYSTEM_ID As String, ByVal BPROCESS_CONTENT As String, ByVal BPROCESS_REMARK As String) As DataSet

        ' GetStruct supplies the DataSet whose first table gives the column layout that NewRow
        ' copies.
        Dim ds As DataSet = MyBase.GetStruct(sysParams)
        Dim newRow As DataRow
        ' MyRandom is declared as Object, so the call to Next below is bound at run time.
        Dim MyRandom As Object = New Random
        newRow = ds.Tables(0).NewRow

        ' The code is 14 timestamp digits followed by Next(100, 999), which returns 100 to 998.
        ' That always gives 17 characters, for example a 14-digit time followed by "457".
        newRow("BPROCESS_CODE") = Format(Now(), "yyyyMMddHHmmss") & MyRandom.next(100, 999).ToString
        newRow("BPROCESS_NAME") = BPROCESS_NAME
        newRow("BPROCESS_TYPE") = BPROCESS_TYPE
        newRow("BPROCESS_CLASS") = BPROCESS_CLASS
        newRow("BPROCESS_RELATION") = BPROCESS_RELATION
        newRow("BPROCESS_FORM_TYPE") = BPROCESS_FORM_TYPE
        ' BPROCESS_ID and BPROCESS_FLAG are never set in this method, so the values the inserted
        ' row gets come from outside this class.
        newRow("BPROCESS_FORM_ID") = BPROCESS_FORM_ID
        newRow("BPROCESS_STATUS") = BPROCESS_STATUS
        newRow("BPROCESS_SITE_ID") = BPROCESS_SITE_ID
        newRow("BPROCESS_HSSYSTEM_ID") = BPROCESS_HSSYSTEM_ID
        newRow("BPROCESS_CONTENT") = BPROCESS_CONTENT
        newRow("BPROCESS_REMARK") = BPROCESS_REMARK
        ds.Tables(0).Rows.Add(newRow)

        ' Returns whatever the base Add returns for the filled DataSet.
        Return MyBase.Add(sysParams, ds)

    End Function
    ''' <summary>
    ''' Returns the BPROCESS_ID of the first row whose name matches exactly and whose flag is not 0.
    ''' Returns "" when no row matches.
    ''' </summary>
    Public Function Get_PROCESS_ID(ByVal sysParams() As String, ByVal PROCESS_NAME As String) As String
        Dim ProcessId As String = ""
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem

            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_NAME"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = PROCESS_NAME
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            Dim ds As DataSet
            ' If several rows share the name, the first row Search returns wins, and no sort order
            ' is set here.
            ds = MyBase.Search(sysParams, Conds)
            If ds.Tables(0).Rows.Count > 0 Then
                ProcessId = ds.Tables(0).Rows(0).Item("BPROCESS_ID").ToString
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Function Get_PROCESS_ID"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
        Return ProcessId
    End Function
    ''' <summary>
    ''' Matches form type exactly, unlike the Like match in the form-type overload. Returns the
    ''' BPROCESS_ID column of the first match, not BPROCESS_TYPE, and returns "" when nothing
    ''' matches.
    ''' </summary>
    Public Function Get_PROCESS_TYPE_ID(ByVal sysParams() As String, ByVal BPROCESS_FORM_TYPE As String) As String
        Dim BPROCESS_TYPE As String = ""
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FORM_TYPE"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = BPROCESS_FORM_TYPE
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            Dim ds As DataSet
            ds = MyBase.Search(sysParams, Conds)
            If ds.Tables(0).Rows.Count > 0 Then
                BPROCESS_TYPE = ds.Tables(0).Rows(0).Item("BPROCESS_ID").ToString
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Function Get_PROCESS_TYPE_ID(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
        Return BPROCESS_TYPE
    End Function

    ''' <summary>
    ''' Returns BPROCESS_RELATION of the first row with this exact form type and a flag other than
    ''' 0.
    ''' </summary>
    Public Function Get_PROCESS_Relation(ByVal sysParams() As String, ByVal BPROCESS_FORM_TYPE As String) As String
        Dim BPROCESS_RELATION As String = ""
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FORM_TYPE"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = BPROCESS_FORM_TYPE
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            Dim ds As DataSet
            ds = MyBase.Search(sysParams, Conds)
            If ds.Tables(0).Rows.Count > 0 Then
                ' ToString on a DBNull value gives "", so a null relation cannot be told apart
                ' from no matching row.
                BPROCESS_RELATION = ds.Tables(0).Rows(0).Item("BPROCESS_RELATION").ToString
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Function Get_PROCESS_Relation"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
        Return BPROCESS_RELATION
    End Function

    ''' <summary>
    ''' Finds the first row with a flag other than 0 by its form ID and returns its name, or "" if
    ''' there is none.
    ''' </summary>
    Public Function Get_PROCESS_Name(ByVal sysParams() As String, ByVal PROCESS_FORM_ID As String) As String
        Dim PROCESS_NAME As String = ""
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FORM_ID"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = PROCESS_FORM_ID
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            Dim ds As DataSet
            ds = MyBase.Search(sysParams, Conds)
            If ds.Tables(0).Rows.Count > 0 Then
                PROCESS_NAME = ds.Tables(0).Rows(0).Item("BPROCESS_NAME").ToString
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Function Get_PROCESS_Relation"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
        Return PROCESS_NAME
    End Function

    ''' <summary>
    ''' Returns every column of the matching rows as a DataSet, not only the content. The table is
    ''' empty when the ID is missing or the row is flagged 0.
    ''' </summary>
    Public Function Get_PROCESS_Content(ByVal sysParams() As String, ByVal BPROCESS_ID As String) As DataSet
        Dim s As String = ""
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_ID"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = BPROCESS_ID
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            Return MyBase.Search(sysParams, Conds)
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Function Get_PROCESS_Relation"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns the BPROCESS_ID of the first row of the given type that is not flagged 0. Returns ""
    ''' when none exists.
    ''' </summary>
    Public Function Get_BasePROCESS_ID(ByVal sysParams() As String, ByVal BPROCESS_TYPE As String) As String
        Dim BPROCESS_ID As String = ""
        Try
            Initialize(sysParams)
            Dim Conds As New ConditionCollection
            Dim CondItem As New ConditionItem
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_TYPE"
            CondItem.FldDataType = FieldDataType.FldString
            CondItem.FldValue = BPROCESS_TYPE
            CondItem.CompareOp = CompareOp.Equal
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            CondItem = New ConditionItem
            CondItem.FldName = "BPROCESS_FLAG"
            CondItem.FldDataType = FieldDataType.FldNumber
            CondItem.FldValue = "0"
            CondItem.CompareOp = CompareOp.NotEqual
            CondItem.LogicOp = LogicOp.And
            Conds.Add(CondItem)
            Dim ds As DataSet
            ds = MyBase.Search(sysParams, Conds)
            If ds.Tables(0).Rows.Count > 0 Then
                BPROCESS_ID = ds.Tables(0).Rows(0).Item("BPROCESS_ID").ToString
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Function Get_BasePROCESS_ID"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
        Return BPROCESS_ID
    End Function

    ''' <summary>
    ''' Does the same as modify_P_Flag, but takes the flag before the ID. Swapped arguments would
    ''' use the flag value as the key and fail with the not-found ACException.
    ''' </summary>
    Public Sub modify_ProcessFlag(ByVal sysParams() As String, ByVal BPROCESS_FLAG As String, ByVal BPROCESS_ID As String)
        Try
            Dim ds As DataSet
            Dim flds As New FieldCollection
            Dim Fld As Field
            Fld = New Field
            Fld.FldName = "BPROCESS_ID"
            Fld.FldDataType = FieldDataType.FldString
            Fld.FldValue = BPROCESS_ID
            flds.Add(Fld)
            ds = MyBase.GetItemByKey(sysParams, flds)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                row = ds.Tables(0).Rows(0)
                row.BeginEdit()
                row("BPROCESS_FLAG") = BPROCESS_FLAG
                row.EndEdit()
                MyBase.Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Sub modify_ProcessFlag(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Replaces BPROCESS_CONTENT with the value given. The content is later returned by the
    ''' form-type Get_PROCESS overload and by Get_PROCESS_Content.
    ''' </summary>
    Public Sub modify_ProcessContent(ByVal sysParams() As String, ByVal BPROCESS_CONTENT As String, ByVal BPROCESS_ID As String)
        Try
            Dim ds As DataSet
            Dim flds As New FieldCollection
            Dim Fld As Field
            Fld = New Field
            Fld.FldName = "BPROCESS_ID"
            Fld.FldDataType = FieldDataType.FldString
            Fld.FldValue = BPROCESS_ID
            flds.Add(Fld)
            ds = MyBase.GetItemByKey(sysParams, flds)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                row = ds.Tables(0).Rows(0)
                row.BeginEdit()
                row("BPROCESS_CONTENT") = BPROCESS_CONTENT
                row.EndEdit()
                MyBase.Update(sysParams, ds)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strOperationName As String = "Public Sub modify_ProcessFlag(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strOperationName, ex)
            Throw ex
        End Try
    End Sub
End Class
