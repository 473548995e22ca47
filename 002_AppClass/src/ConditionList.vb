' Reads and maintains rows of TWFE_CONDITION_LIST, gathered under CONDITION_L_CG_ID, in the same
' DBase pattern as ConditionGroup: search conditions go into a ConditionCollection for Search, and
' edits fetch one row by key, change it and Update it. Rows with CONDITION_L_FLAG = "0" are the
' ones listed and renumbered, ordered by CONDITION_L_INDEX and then CONDITION_L_LAST_DATETIME.
' Unlike a group, a new list row takes its index from the caller, and Get_CONDITION_L_MaxINDEX
' gives the current highest index. One shared Random, used under a lock, supplies the random part
' of every row code.
Imports DBCommon
Imports System.Transactions
Public Class ConditionList
    Inherits DBase
    ''' <summary>
    ''' Shared by all instances so that codes made in quick succession come from one generator
    ''' rather than from freshly seeded ones. The SyncLock in Add_CONDITION_LIST serializes access
    ''' to it, because a Random instance is not safe for concurrent calls.
    ''' </summary>
    Private Shared ReadOnly m_codeRandom As New Random
    Public Sub New()
        ' Hands DBase the table name that every MyBase call in this class then works on.
        MyBase.New("TWFE_CONDITION_LIST")
    End Sub

    ''' <summary>
    ''' Returns all columns of the flag-"0" rows under one CONDITION_L_CG_ID, sorted by index with
    ''' last datetime breaking ties.
    ''' </summary>
    Public Function Get_CONDITION_LIST(ByVal sysParams() As String, _
                                        ByVal strCG_ID As String) As DataSet
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "CONDITION_L_CG_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strCG_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "CONDITION_L_FLAG"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = "0"
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)


            Return MyBase.Search(sysParams, _
            objConditionColl, "*", "", "order by CONDITION_L_INDEX,CONDITION_L_LAST_DATETIME")

        Catch ex As Exception
            Dim strMethodName As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, with an optional status filter.
    ''' </summary>
    Public Function Get_CONDITION_LIST(ByVal sysParams() As String, _
                                        ByVal strCG_ID As String, ByVal strStatus As String) As DataSet
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "CONDITION_L_CG_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strCG_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "CONDITION_L_FLAG"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = "0"
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            ' An empty strStatus adds no status condition, so "" returns every flag-"0" row; any
            ' other value must match CONDITION_L_STATUS exactly.
            If strStatus <> "" Then

                objCondition = New ConditionItem
                objCondition.FldName = "CONDITION_L_STATUS"
                objCondition.FldDataType = FieldDataType.FldString
                objCondition.FldValue = strStatus
                objCondition.CompareOp = CompareOp.Equal
                objCondition.LogicOp = LogicOp.None
                objConditionColl.Add(objCondition)
            End If

            Return MyBase.Search(sysParams, _
            objConditionColl, "*", "", "order by CONDITION_L_INDEX,CONDITION_L_LAST_DATETIME")

        Catch ex As Exception
            Dim strMethodName As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest CONDITION_L_INDEX under a CONDITION_L_CG_ID, counting rows of every flag
    ''' value. It returns 0 when there are no rows, because MAX then yields a null that fails
    ''' IsNumeric.
    ''' </summary>
    Public Function Get_CONDITION_L_MaxINDEX(ByVal sysParams() As String, _
                            ByVal strCG_ID As String) As Integer
        Dim CL_MaxIndex As Integer = 0

        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem
            Dim dsReturn As DataSet

            objCondition.FldName = "CONDITION_L_CG_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strCG_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)


            ' Only the aggregate is selected, aliased maxIndex, with no ORDER BY.
            dsReturn = MyBase.Search(sysParams, objConditionColl, "max(CONDITION_L_INDEX) as maxIndex", "", "")

            If dsReturn.Tables(0).Rows.Count > 0 Then
                If IsNumeric(dsReturn.Tables(0).Rows(0).Item("maxIndex").ToString) Then
                    CL_MaxIndex = CInt(dsReturn.Tables(0).Rows(0).Item("maxIndex").ToString)
                End If
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Function Get_CONDITION_L_MaxINDEX(ByVal sysParams As String()) As Integer"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try

        Return CL_MaxIndex
    End Function

    ''' <summary>
    ''' Returns the stored index of one list row by its ID, or 0 when no row has that ID.
    ''' </summary>
    Public Function Get_CONDITION_L_INDEX(ByVal sysParams() As String, _
                            ByVal CONDITION_L_ID As String) As Integer
        Dim CL_Index As Integer = 0

        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem
            Dim dsReturn As DataSet

            objCondition.FldName = "CONDITION_L_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = CONDITION_L_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)


            dsReturn = MyBase.Search(sysParams, objConditionColl)

            If dsReturn.Tables(0).Rows.Count > 0 Then
                CL_Index = CInt(dsReturn.Tables(0).Rows(0).Item("CONDITION_L_INDEX").ToString)
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Function Get_CONDITION_L_INDEX(ByVal sysParams As String(), ByVal CONDITION_L_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try

        Return CL_Index
    End Function


    ''' <summary>
    ''' Inserts one list row with every column value supplied by the caller, including
    ''' CONDITION_L_INDEX, which is not derived here. The flag is not set here, and the result of
    ''' Add is not read.
    ''' </summary>
    Public Sub Add_CONDITION_LIST(ByVal sysParams() As String, _
                                    ByVal CONDITION_L_CG_ID As String, _
                                    ByVal CONDITION_L_NAME As String, _
                                    ByVal CONDITION_L_VALUE As String, _
                                    ByVal CONDITION_L_VALUE_TYPE As String, _
                                    ByVal CONDITION_L_RETURN As String, _
                                    ByVal CONDITION_L_VALUE1 As String, _
                                    ByVal CONDITION_L_VALUE1_TYPE As String, _
                                    ByVal CONDITION_L_COMPARE As String, _
                                    ByVal CONDITION_L_VALUE2 As String, _
                                    ByVal CONDITION_L_VALUE2_TYPE As String, _
                                    ByVal CONDITION_L_RELATION As String, _
                                    ByVal CONDITION_L_STATUS As String, _
                                    ByVal CONDITION_L_INDEX As String, _
                                    ByVal CONDITION_L_REMARK As String)

        Dim newRow As System.Data.DataRow
        Dim myDataSet As DataSet
        myDataSet = MyBase.GetStruct(sysParams)
        newRow = myDataSet.Tables(0).NewRow()

        SyncLock m_codeRandom
            ' A 14-digit yyyyMMddHHmmss stamp plus a three-digit value from 100 to 998 (the upper
            ' bound of Next is exclusive) gives a 17-character code.
            newRow("CONDITION_L_CODE") = Format(Now, "yyyyMMddHHmmss") & m_codeRandom.Next(100, 999).ToString
        End SyncLock
        newRow("CONDITION_L_CG_ID") = CONDITION_L_CG_ID
        newRow("CONDITION_L_NAME") = CONDITION_L_NAME
        newRow("CONDITION_L_VALUE") = CONDITION_L_VALUE
        newRow("CONDITION_L_VALUE_TYPE") = CONDITION_L_VALUE_TYPE
        newRow("CONDITION_L_RETURN") = CONDITION_L_RETURN
        newRow("CONDITION_L_VALUE1") = CONDITION_L_VALUE1
        newRow("CONDITION_L_VALUE1_TYPE") = CONDITION_L_VALUE1_TYPE
        newRow("CONDITION_L_COMPARE") = CONDITION_L_COMPARE
        newRow("CONDITION_L_VALUE2") = CONDITION_L_VALUE2
        newRow("CONDITION_L_VALUE2_TYPE") = CONDITION_L_VALUE2_TYPE
        newRow("CONDITION_L_RELATION") = CONDITION_L_RELATION
        newRow("CONDITION_L_INDEX") = CONDITION_L_INDEX
        newRow("CONDITION_L_STATUS") = CONDITION_L_STATUS
        newRow("CONDITION_L_REMARK") = CONDITION_L_REMARK


        myDataSet.Tables(0).Rows.Add(newRow)

        Dim dsAdd As DataSet
        dsAdd = MyBase.Add(sysParams, myDataSet)
    End Sub

    ''' <summary>
    ''' Overwrites the flag and index of one list row by key; modAuto_CL_Index calls it per row. A
    ''' missing ID raises ACException 01.002.00003, which is logged by the Catch and rethrown.
    ''' </summary>
    Public Sub modify_CL_FlagAndIndex(ByVal sysParams() As String, _
                                ByVal CONDITION_L_ID As String, _
                                ByVal CONDITION_L_FLAG As String, _
                                ByVal CONDITION_L_INDEX As String)

        Try


            Dim dsEdit As DataSet
            Dim objFieldColl As New FieldCollection
            Dim objField As Field
            objField = New Field
            objField.FldName = "CONDITION_L_ID"
            objField.FldDataType = FieldDataType.FldString
            objField.FldValue = CONDITION_L_ID
            objFieldColl.Add(objField)

            ' Fetches the row by the key fields in objFieldColl, here only CONDITION_L_ID.
            dsEdit = MyBase.GetItemByKey(sysParams, objFieldColl)
            If dsEdit.Tables(0).Rows.Count > 0 Then
                dsEdit.Tables(0).Rows(0).BeginEdit()
                dsEdit.Tables(0).Rows(0).Item("CONDITION_L_FLAG") = CONDITION_L_FLAG
                dsEdit.Tables(0).Rows(0).Item("CONDITION_L_INDEX") = CONDITION_L_INDEX
                dsEdit.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, dsEdit)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Sub modify_CL_Flag"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Renumbers the flag-"0" rows under a CONDITION_L_CG_ID to 1..n in their sorted order and
    ''' returns the rows as read before the change. For example, stored indexes 3, 3, 8 become 1, 2,
    ''' 3.
    ''' </summary>
    Public Function modAuto_CL_Index(ByVal sysParams() As String, _
                           ByVal strCG_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "CONDITION_L_CG_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strCG_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "CONDITION_L_FLAG"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = "0"
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            Dim tmpDB As DataSet
            ' "desc" applies only to CONDITION_L_LAST_DATETIME, so booDesc reverses the order
            ' among rows that share an index and leaves the index itself ascending.
            If Not booDesc Then
                tmpDB = MyBase.Search(sysParams, _
                objConditionColl, "*", "", "order by CONDITION_L_INDEX,CONDITION_L_LAST_DATETIME")
            Else
                tmpDB = MyBase.Search(sysParams, _
                objConditionColl, "*", "", "order by CONDITION_L_INDEX,CONDITION_L_LAST_DATETIME desc")
            End If
            Dim dr As DataRow
            Dim i As Integer = 1
            If tmpDB.Tables(0).Rows.Count > 0 Then
                dr = tmpDB.Tables(0).Rows(0)
                For Each dr In tmpDB.Tables(0).Rows
                    ' Each row is updated by its own modify_CL_FlagAndIndex call with flag "0"; if
                    ' one call fails, the rows before it stay renumbered.
                    modify_CL_FlagAndIndex(sysParams, dr("CONDITION_L_ID").ToString, "0", i.ToString)
                    i += 1
                Next
            End If
            Return tmpDB

        Catch ex As Exception
            Dim strMethodName As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

End Class
