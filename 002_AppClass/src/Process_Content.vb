' Reads and maintains rows of the TWFE_PROCESS_CONTENT table through the inherited DBase helpers;
' each content row is keyed by PRECESS_C_ID and belongs to a process through PRECESS_C_PRECESS_ID.
' Listing queries treat only rows whose PROCESS_C_FLAG is "0" as active, and return them ordered
' by PROCESS_C_INDEX and then PROCESS_C_LAST_DATETIME. Add_PROCESS_CONTENT places a new row after
' the highest index that Get_PC_MaxINDEX finds, and modAuto_PC_Index renumbers the active rows of
' a process from 1 through modify_PC_FlagAndIndex. The single-row modifiers load a row by key,
' edit it and call Update, and raise an ACException when the key is not found. Every caught
' exception is passed to PreHandleBllException with a method label and then rethrown, so callers
' still see the failure.
Imports System.Web
Imports DBCommon

Public Class Process_Content
    Inherits DBase

    Public Sub New()
        ' The table name given to the base class is the table that every inherited Search,
        ' GetStruct, GetItemByKey, Add and Update call in this class works on.
        MyBase.New("TWFE_PROCESS_CONTENT")
    End Sub

    ''' <summary>
    ''' Lists the active content rows of one process. Rows whose PROCESS_C_FLAG is not "0" are left
    ''' out, so rows hidden through modify_PC_Flag or modify_PC_FlagAndIndex do not appear here.
    ''' </summary>
    Public Function Get_PROCESS_CONTENT(ByVal sysParams() As String, ByVal strProcessID As String) As DataSet
        Try
            Initialize(sysParams)

            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_PRECESS_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = strProcessID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_FLAG"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = "0"
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            ' Rows with the same PROCESS_C_INDEX are ordered by PROCESS_C_LAST_DATETIME, which
            ' gives a stable display order even before modAuto_PC_Index has made the indexes
            ' unique.
            Get_PROCESS_CONTENT = Search(sysParams, Conditions, "*", "", "order by PROCESS_C_INDEX,PROCESS_C_LAST_DATETIME")

        Catch ex As Exception
            Dim aStrProcName As String = "public Get_PROCESS_CONTENT(sysParams,strProcessID) as DataSet"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as the two-argument overload, but also narrows the rows to one PROCESS_C_KIND. All
    ''' three conditions are joined with And.
    ''' </summary>
    Public Function Get_PROCESS_CONTENT(ByVal sysParams() As String, ByVal strProcessID As String, ByVal strCType As String) As DataSet
        Try
            Initialize(sysParams)

            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_PRECESS_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = strProcessID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_KIND"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = strCType
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_FLAG"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = "0"
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            Get_PROCESS_CONTENT = Search(sysParams, Conditions, "*", "", "order by PROCESS_C_INDEX,PROCESS_C_LAST_DATETIME")

        Catch ex As Exception
            Dim aStrProcName As String = "public Get_PROCESS_CONTENT(sysParams,strProcessID) as DataSet"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Looks up a value in the separate KeyData table rather than the content table. The condition
    ''' collection is built here and passed to a fresh KeyData instance.
    ''' </summary>
    Public Function Get_KEYDATA_VALUE(ByVal sysParams() As String, ByVal strID As String) As String
        Dim strValue As String = ""
        Try
            Initialize(sysParams)

            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet


            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "KEYDATA_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = strID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aDset = New KeyData().Search(sysParams, Conditions)
            ' When no KeyData row matches, the method returns an empty string. When several rows
            ' match, it takes the first row the search returns.
            If aDset.Tables(0).Rows.Count > 0 Then
                strValue = aDset.Tables(0).Rows(0).Item("KEYDATA_VALUE").ToString()
            End If

        Catch ex As Exception
            Dim aStrProcName As String = "public Get_KEYDATA(sysParams,strType) as DataSet"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return strValue
    End Function

    '添加自己的流程content值
    Public Function Add_PROCESS_CONTENT(ByVal sysParams() As String, ByVal PRECESS_C_PRECESS_ID As String, _
                                         ByVal PROCESS_C_CODE As String, ByVal PROCESS_C_NAME As String, _
                                         ByVal PROCESS_C_TYPE As String, ByVal PROCESS_C_KIND As String, _
                                         ByVal PROCESS_C_STATUS As String, _
                                         ByVal BPROCESS_C_E_TYPE As String, ByVal BPROCESS_C_E_UP As String, _
                                         ByVal BPROCESS_C_E_DOWN As String, ByVal PROCESS_C_REMARK As String) As String

        Dim aDsetOut As DataSet
        Dim aDrowNew As DataRow

        ' GetStruct supplies an empty DataSet shaped like the table, so the new row gets every
        ' column the Add call expects.
        aDsetOut = Me.GetStruct(sysParams)
        aDrowNew = aDsetOut.Tables(0).NewRow()
        aDrowNew.Item("PRECESS_C_CODE") = PROCESS_C_CODE
        aDrowNew.Item("PRECESS_C_PRECESS_ID") = PRECESS_C_PRECESS_ID
        aDrowNew.Item("PROCESS_C_NAME") = PROCESS_C_NAME
        aDrowNew.Item("PROCESS_C_STATUS") = PROCESS_C_STATUS
        ' The new row goes after the current highest index in the process. Example: if the largest
        ' PROCESS_C_INDEX is 3, the new row gets "4"; for a process with no rows, Get_PC_MaxINDEX
        ' returns 0 and the row gets "1".
        aDrowNew.Item("PROCESS_C_INDEX") = (Get_PC_MaxINDEX(sysParams, PRECESS_C_PRECESS_ID) + 1).ToString()
        aDrowNew.Item("PROCESS_C_KIND") = PROCESS_C_KIND
        aDrowNew.Item("PROCESS_C_TYPE") = PROCESS_C_TYPE
        aDrowNew.Item("PROCESS_C_E_TYPE") = BPROCESS_C_E_TYPE
        aDrowNew.Item("PROCESS_C_E_UP") = BPROCESS_C_E_UP
        aDrowNew.Item("PROCESS_C_E_DOWN") = BPROCESS_C_E_DOWN
        aDrowNew.Item("PROCESS_C_REMARK") = PROCESS_C_REMARK
        aDsetOut.Tables(0).Rows.Add(aDrowNew)
        ' The ID is read from the DataSet returned by Add, not from the row built here, so
        ' whatever key the save step fills in is what the caller receives.
        Return Add(sysParams, aDsetOut).Tables(0).Rows(0).Item("PRECESS_C_ID").ToString()
    End Function

    ''' <summary>
    ''' Returns the largest PROCESS_C_INDEX in a process, counting rows of every flag, not just
    ''' active ones. It returns 0 when there are no rows or when the aggregate is not numeric.
    ''' </summary>
    Public Function Get_PC_MaxINDEX(ByVal sysParams() As String, ByVal PRECESS_C_PRECESS_ID As String) As Integer
        Dim aIN As Integer = 0
        Try
            Initialize(sysParams)

            Dim aConditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_PRECESS_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PRECESS_C_PRECESS_ID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            aConditions.Add(aCondition)
            ' Passing an aggregate as the column list gives a single-row result with a maxIndex
            ' column. With no matching rows, the MAX is NULL, its ToString is not numeric, and aIN
            ' stays 0.
            aDset = Search(sysParams, aConditions, "max(PROCESS_C_INDEX) as maxIndex", "", "")

            If aDset.Tables(0).Rows.Count > 0 Then
                If IsNumeric(aDset.Tables(0).Rows(0).Item("maxIndex").ToString) Then
                    aIN = CInt(aDset.Tables(0).Rows(0).Item("maxIndex").ToString)
                End If
            End If

        Catch ex As Exception
            Dim aStrProcName As String = "Public Function Get_PC_MaxINDEX(ByVal sysParams As String(), ByVal PRECESS_C_PRECESS_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return aIN
    End Function

    ''' <summary>
    ''' Returns the PROCESS_C_INDEX of one content row by ID, whatever its flag. It returns 0 when
    ''' the ID is not found.
    ''' </summary>
    Public Function Get_CG_INDEX(ByVal sysParams() As String, ByVal PRECESS_C_ID As String) As Integer
        Dim aIndex As Integer = 0
        Try
            Initialize(sysParams)
            Dim aConditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PRECESS_C_ID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            aConditions.Add(aCondition)
            aDset = Search(sysParams, aConditions)
            If aDset.Tables(0).Rows.Count > 0 Then
                ' CInt throws when the stored index is not a whole number, for example when it is
                ' NULL. That exception is logged and rethrown by the Catch block below.
                aIndex = CInt(aDset.Tables(0).Rows(0).Item("PROCESS_C_INDEX").ToString())
            End If
        Catch ex As Exception
            Dim aStrProcName As String = "Public Function Get_CG_INDEX(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return aIndex
    End Function


    ''' <summary>
    ''' Overwrites both the flag and the index of one row. modAuto_PC_Index calls it once per row,
    ''' which makes renumbering one load and one Update per content row.
    ''' </summary>
    Public Sub modify_PC_FlagAndIndex(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, ByVal PROCESS_C_FLAG As String, ByVal PROCESS_C_INDEX As String)
        Try
            Dim aDset As DataSet
            Dim aFieldKey As Field
            Dim aKeys As New DBCommon.FieldCollection
            aFieldKey = New Field
            aFieldKey.FldName = "PRECESS_C_ID"
            aFieldKey.FldDataType = FieldDataType.FldString
            aFieldKey.FldValue = PRECESS_C_ID
            aKeys.Add(aFieldKey)

            ' The key collection holds only PRECESS_C_ID, so at most one row is expected. An empty
            ' result is reported as ACException "01.002.00003" and is not ignored.
            aDset = GetItemByKey(sysParams, aKeys)
            If aDset.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit wrap both assignments, so the row's changes are committed
                ' together before Update sends the DataSet.
                aDset.Tables(0).Rows(0).BeginEdit()
                aDset.Tables(0).Rows(0).Item("PROCESS_C_FLAG") = PROCESS_C_FLAG
                aDset.Tables(0).Rows(0).Item("PROCESS_C_INDEX") = PROCESS_C_INDEX
                aDset.Tables(0).Rows(0).EndEdit()
                Update(sysParams, aDset)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim aStrProcName As String = "Public Sub modify_PC_FlagAndIndex"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Renumbers the active rows of a process to 1, 2, 3 and so on, following their current order.
    ''' It returns the DataSet as it was searched, so the rows in it still carry their old index
    ''' values.
    ''' </summary>
    Public Function modAuto_PC_Index(ByVal sysParams() As String, ByVal PRECESS_C_PRECESS_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        Try
            Initialize(sysParams)
            Dim aConditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet
            Dim aDrow As DataRow
            Dim intNewIndex As Integer

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_PRECESS_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PRECESS_C_PRECESS_ID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            aConditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_FLAG"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = "0"
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            aConditions.Add(aCondition)

            ' With booDesc, the SQL "desc" applies only to PROCESS_C_LAST_DATETIME. The index
            ' still sorts ascending, and only rows that share an index swap places.
            If Not booDesc Then
                aDset = Search(sysParams, aConditions, "*", "", "order by PROCESS_C_INDEX,PROCESS_C_LAST_DATETIME")
            Else
                aDset = Search(sysParams, aConditions, "*", "", "order by PROCESS_C_INDEX,PROCESS_C_LAST_DATETIME desc")
            End If

            ' Numbering starts at 1 for the first row in the sorted order. Example: active rows
            ' with indexes 2, 5, 5 become 1, 2 and 3, and the two 5s are placed by their last
            ' datetime.
            intNewIndex = 1
            If aDset.Tables(0).Rows.Count > 0 Then
                aDrow = aDset.Tables(0).Rows(0)
                For Each aDrow In aDset.Tables(0).Rows
                    ' The flag is written as "0" again, so every renumbered row stays active. Each
                    ' row is loaded again by its ID and updated separately.
                    modify_PC_FlagAndIndex(sysParams, aDrow.Item("PRECESS_C_ID").ToString, "0", intNewIndex.ToString)
                    intNewIndex = intNewIndex + 1
                Next
            End If

            modAuto_PC_Index = aDset

        Catch ex As Exception
            Dim aStrProcName As String = "Public Function modAuto_PC_Index(ByVal sysParams As String(), ByVal PRECESS_C_PRECESS_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Finds the ID of an active content row by its name within one process. It returns an empty
    ''' string when none matches and the first returned row when the name occurs more than once.
    ''' </summary>
    Public Function Get_P_ContentID(ByVal sysParams() As String, ByVal PROCESS_C_NAME As String, ByVal PRECESS_C_PRECESS_ID As String) As String
        Dim strValue As String = ""
        Try
            Initialize(sysParams)
            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_PRECESS_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PRECESS_C_PRECESS_ID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_NAME"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PROCESS_C_NAME
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_FLAG"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = "0"
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aDset = Search(sysParams, Conditions)
            If aDset.Tables(0).Rows.Count > 0 Then
                strValue = aDset.Tables(0).Rows(0).Item("PRECESS_C_ID").ToString()
            End If

        Catch ex As Exception
            Dim aStrProcName As String = "Public Function Get_P_ContentID(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Updates the descriptive fields of one content row by ID. It leaves the code, process, kind,
    ''' index and flag untouched, and it raises ACException "01.002.00003" when the ID is not found.
    ''' </summary>
    Public Sub modify_P_Content(ByVal sysParams() As String, _
                                          ByVal PRECESS_C_ID As String, ByVal PROCESS_C_NAME As String, _
                                         ByVal PROCESS_C_STATUS As String, ByVal PROCESS_C_TYPE As String, _
                                         ByVal PROCESS_C_REMARK As String)
        Try
            Dim aDset As DataSet
            Dim aFieldKey As Field
            Dim aKeys As New DBCommon.FieldCollection
            aFieldKey = New Field
            aFieldKey.FldName = "PRECESS_C_ID"
            aFieldKey.FldDataType = FieldDataType.FldString
            aFieldKey.FldValue = PRECESS_C_ID
            aKeys.Add(aFieldKey)

            aDset = GetItemByKey(sysParams, aKeys)
            If aDset.Tables(0).Rows.Count > 0 Then
                aDset.Tables(0).Rows(0).BeginEdit()
                aDset.Tables(0).Rows(0).Item("PROCESS_C_NAME") = PROCESS_C_NAME
                aDset.Tables(0).Rows(0).Item("PROCESS_C_STATUS") = PROCESS_C_STATUS
                aDset.Tables(0).Rows(0).Item("PROCESS_C_TYPE") = PROCESS_C_TYPE
                aDset.Tables(0).Rows(0).Item("PROCESS_C_REMARK") = PROCESS_C_REMARK
                aDset.Tables(0).Rows(0).EndEdit()
                Update(sysParams, aDset)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim aStrProcName As String = "Public Sub modify_PC_Group(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Changes only PROCESS_C_STATUS. It returns what Update reports. A missing ID raises an
    ''' exception instead of returning False.
    ''' </summary>
    Public Function modify_PC_Status(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, ByVal PROCESS_C_STATUS As String) As Boolean
        Dim blnSucc As Boolean = False
        Try
            Dim aDset As DataSet
            Dim aFieldKey As Field
            Dim aKeys As New DBCommon.FieldCollection
            aFieldKey = New Field
            aFieldKey.FldName = "PRECESS_C_ID"
            aFieldKey.FldDataType = FieldDataType.FldString
            aFieldKey.FldValue = PRECESS_C_ID
            aKeys.Add(aFieldKey)

            aDset = GetItemByKey(sysParams, aKeys)
            If aDset.Tables(0).Rows.Count > 0 Then
                aDset.Tables(0).Rows(0).BeginEdit()
                aDset.Tables(0).Rows(0).Item("PROCESS_C_STATUS") = PROCESS_C_STATUS
                aDset.Tables(0).Rows(0).EndEdit()
                blnSucc = Update(sysParams, aDset)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim aStrProcName As String = "Public Sub modify_P_Content(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return blnSucc
    End Function

    ''' <summary>
    ''' Changes only PROCESS_C_FLAG. Any value other than "0" removes the row from the active
    ''' listings and from modAuto_PC_Index renumbering. A missing ID raises an exception instead of
    ''' returning False.
    ''' </summary>
    Public Function modify_PC_Flag(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, ByVal PROCESS_C_FLAG As String) As Boolean
        Dim blnSucc As Boolean = False
        Try
            Dim aDset As DataSet
            Dim aFieldKey As Field
            Dim aKeys As New DBCommon.FieldCollection
            aFieldKey = New Field
            aFieldKey.FldName = "PRECESS_C_ID"
            aFieldKey.FldDataType = FieldDataType.FldString
            aFieldKey.FldValue = PRECESS_C_ID
            aKeys.Add(aFieldKey)

            aDset = GetItemByKey(sysParams, aKeys)
            If aDset.Tables(0).Rows.Count > 0 Then
                aDset.Tables(0).Rows(0).BeginEdit()
                aDset.Tables(0).Rows(0).Item("PROCESS_C_FLAG") = PROCESS_C_FLAG
                aDset.Tables(0).Rows(0).EndEdit()
                blnSucc = Update(sysParams, aDset)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim aStrProcName As String = "Public Function modify_PC_Flag(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return blnSucc
    End Function

    ''' <summary>
    ''' Fetches one content row by ID only when it is active. A row with a flag other than "0"
    ''' yields a DataSet with no rows, not an exception.
    ''' </summary>
    Public Function Get_PC_Content(ByVal sysParams() As String, ByVal PRECESS_C_ID As String) As DataSet
        Dim strValue As String = ""
        Try
            Initialize(sysParams)
            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_FLAG"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = "0"
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PRECESS_C_ID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            Get_PC_Content = Search(sysParams, Conditions)

        Catch ex As Exception
            Dim aStrProcName As String = "Public Function Get_PC_Content(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the PRECESS_C_CODE of a content row and, through the optional ByRef argument, its
    ''' process ID. Neither value is filtered by flag. When the ID is not found, the method returns
    ''' an empty string and leaves ProcessID unchanged.
    ''' </summary>
    Public Function Get_PC_Code(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, Optional ByRef ProcessID As String = "") As String
        Dim strValue As String = ""
        Try
            Initialize(sysParams)
            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PRECESS_C_ID"
            aCondition.FldDataType = FieldDataType.FldString
            aCondition.FldValue = PRECESS_C_ID
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)

            aDset = Search(sysParams, Conditions)
            If aDset.Tables(0).Rows.Count > 0 Then
                strValue = aDset.Tables(0).Rows(0).Item("PRECESS_C_CODE").ToString()
                ProcessID = aDset.Tables(0).Rows(0).Item("PRECESS_C_PRECESS_ID").ToString()
            End If

        Catch ex As Exception
            Dim aStrProcName As String = "Public Function Get_PC_Code(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As String"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Finds the content row whose PROCESS_C_E_UP holds the code of the given content. It returns
    ''' that row's ID as a quoted, parenthesized list suited to an SQL IN clause, or an empty string
    ''' when none matches.
    ''' </summary>
    Public Function Get_PC_UPID(ByVal sysParams() As String, ByVal PRECESS_C_ID As String) As String
        Dim strValue As String = ""

        Try
            Initialize(sysParams)
            Dim Conditions As New DBCommon.ConditionCollection
            Dim aCondition As DBCommon.ConditionItem
            Dim aDset As DataSet

            aCondition = New DBCommon.ConditionItem
            aCondition.FldName = "PROCESS_C_E_UP"
            aCondition.FldDataType = FieldDataType.FldString
            ' The given ID is first turned into its code through Get_PC_Code, because
            ' PROCESS_C_E_UP stores codes, not IDs.
            aCondition.FldValue = Get_PC_Code(sysParams, PRECESS_C_ID)
            aCondition.CompareOp = CompareOp.Equal
            aCondition.LogicOp = LogicOp.And
            Conditions.Add(aCondition)


            aDset = Search(sysParams, Conditions)
            If aDset.Tables(0).Rows.Count > 0 Then
                ' Only the first matching row is appended, so the list holds at most one ID. The
                ' trailing comma is part of the format that the next step trims.
                strValue = strValue + "'" + aDset.Tables(0).Rows(0).Item("PRECESS_C_ID").ToString + "',"
            End If

            ' Example: a matched ID 42 gives "'42',". Removing the last character leaves "'42'",
            ' and wrapping gives "('42')".
            If strValue <> "" Then
                strValue = Left(strValue, strValue.Length - 1)
                strValue = "(" + strValue + ")"
            End If

        Catch ex As Exception
            Dim aStrProcName As String = "Public Function Get_PC_UPID(ByVal sysParams As String(), ByVal PRECESS_C_CODE As String) As String"
            PreHandleBllException(sysParams, Me, aStrProcName, ex)
            Throw ex
        End Try
        Return strValue
    End Function

End Class
