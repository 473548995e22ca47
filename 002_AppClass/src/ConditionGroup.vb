' Reads and maintains rows of the TWFE_CONDITION_GROUP table through the DBase base class, with
' rows gathered under a parent by TCONDITION_G_PC_ID. Queries put equality or IN items into a
' ConditionCollection and pass it to MyBase.Search. Edits fetch one row by TCONDITION_G_ID with
' GetItemByKey, change columns in place and send the DataSet back through Update. Rows with
' TCONDITION_G_FLAG = "0" are the ones Get_CONDITION_GROUP lists and modAuto_CG_Index renumbers,
' ordered by TCONDITION_G_INDEX and then TCONDITION_G_LAST_DATETIME. A new group gets the highest
' index of its parent plus one, and modAuto_CG_Index rewrites the indexes to 1..n. Methods with a
' Try block hand failures to PreHandleBllException and then rethrow them.
Imports DBCommon
Imports System.Transactions
Public Class ConditionGroup
    Inherits DBase
    Public Sub New()
        ' Hands DBase the table name; the Search, GetStruct, GetItemByKey, Add and Update calls
        ' below run on MyBase without naming a table themselves.
        MyBase.New("TWFE_CONDITION_GROUP")
    End Sub

    ''' <summary>
    ''' Returns every column of the rows for one TCONDITION_G_PC_ID whose flag is "0", sorted by
    ''' index with TCONDITION_G_LAST_DATETIME breaking ties. Rows with any other flag value are left
    ''' out.
    ''' </summary>
    Public Function Get_CONDITION_GROUP(ByVal sysParams() As String, _
                                        ByVal strPROCESS_C_ID As String) As DataSet
        Try
            ' Runs before the conditions are built, as in every search method here; the modify
            ' methods skip it and pass sysParams straight to GetItemByKey and Update.
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "TCONDITION_G_PC_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strPROCESS_C_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_FLAG"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = "0"
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)


            ' "*" selects all columns and the last argument is passed as a ready-made ORDER BY
            ' clause, so the sort columns must exist in this table.
            Return MyBase.Search(sysParams, _
            objConditionColl, "*", "", "order by TCONDITION_G_INDEX,TCONDITION_G_LAST_DATETIME")

        Catch ex As Exception
            Dim strMethodName As String = "public Get_CONDITION_GROUP(sysParams,strPROCESS_C_ID) as DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same query as the overload above, with a third condition on TCONDITION_G_STATUS.
    ''' </summary>
    Public Function Get_CONDITION_GROUP(ByVal sysParams() As String, _
                                        ByVal strPROCESS_C_ID As String, ByVal strStatus As String) As DataSet
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_PC_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strPROCESS_C_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_FLAG"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = "0"
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_STATUS"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strStatus
            ' strStatus is handed to an IN comparison unchanged, so it must already be in the list
            ' form ConditionItem expects for IN. Unlike the ConditionList overload, an empty
            ' strStatus still adds this condition instead of being skipped.
            objCondition.CompareOp = CompareOp.IN
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            Return MyBase.Search(sysParams, _
            objConditionColl, "*", "", "order by TCONDITION_G_INDEX,TCONDITION_G_LAST_DATETIME")

        Catch ex As Exception
            Dim strMethodName As String = "public Get_CONDITION_GROUP(sysParams,strPROCESS_C_ID) as DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Looks up KEYDATA_ID through a new KeyData object rather than this table. It returns the
    ''' KEYDATA_VALUE of the first row found, or "" when none matches. Initialize runs on this
    ''' instance, while the Search goes through the KeyData object.
    ''' </summary>
    Public Function Get_KEYDATA_VALUE(ByVal sysParams() As String, ByVal strID As String) As String
        Dim strValue As String = ""
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "KEYDATA_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            Dim dsReturn As DataSet
            dsReturn = New KeyData().Search(sysParams, objConditionColl)

            ' Only the first row is read; any further rows with the same KEYDATA_ID are ignored.
            If dsReturn.Tables(0).Rows.Count > 0 Then
                strValue = dsReturn.Tables(0).Rows(0).Item("KEYDATA_VALUE").ToString
            End If

            Return strValue
        Catch ex As Exception
            Dim strMethodName As String = "public Get_KEYDATA(sysParams,strType) as DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one group built on the empty structure from GetStruct and returns its
    ''' TCONDITION_G_ID, read from the DataSet that MyBase.Add returns. The flag and last-datetime
    ''' columns are not set here. With no Try block, errors reach the caller without passing through
    ''' PreHandleBllException.
    ''' </summary>
    Public Function Add_CONDITION_GROUP(ByVal sysParams() As String, _
                                ByVal TCONDITION_G_PC_ID As String, _
                                ByVal TCONDITION_G_NAME As String, _
                                ByVal TCONDITION_G_STATUS As String, _
                                ByVal TCONDITION_G_TYPE As String, _
                                ByVal TCONDITION_G_REMARK As String) As String

        Dim newRow As System.Data.DataRow
        Dim myDataSet As DataSet
        ' Declared As Object, so the Next call below is bound at run time; a new Random is created
        ' on every call.
        Dim objRan As Object = New Random
        myDataSet = MyBase.GetStruct(sysParams)
        newRow = myDataSet.Tables(0).NewRow()

        ' yyyyMMddHHmmss gives a 14-digit stamp, and Next(100, 999) appends three digits from 100
        ' to 998 because the upper bound is exclusive. The code is therefore always 17 characters,
        ' for example the stamp followed by 457.
        newRow("TCONDITION_G_CODE") = Format(Now, "yyyyMMddHHmmss") & objRan.next(100, 999).ToString
        newRow("TCONDITION_G_PC_ID") = TCONDITION_G_PC_ID
        newRow("TCONDITION_G_NAME") = TCONDITION_G_NAME
        newRow("TCONDITION_G_STATUS") = TCONDITION_G_STATUS
        ' The index is the current maximum for this parent plus one, taken by a separate query
        ' before the insert. With stored indexes 1, 2 and 5 the new group gets 6, and the first
        ' group of a parent gets 0 + 1 = 1. The maximum counts rows of every flag value.
        newRow("TCONDITION_G_INDEX") = (Get_CG_MaxINDEX(sysParams, TCONDITION_G_PC_ID) + 1).ToString
        newRow("TCONDITION_G_TYPE") = TCONDITION_G_TYPE
        newRow("TCONDITION_G_REMARK") = TCONDITION_G_REMARK


        myDataSet.Tables(0).Rows.Add(newRow)

        Dim dsAdd As DataSet
        dsAdd = MyBase.Add(sysParams, myDataSet)
        ' Reads the ID from the DataSet Add returns, not from newRow, so the first row of that
        ' result must carry the generated ID.
        Return dsAdd.Tables(0).Rows(0).Item("TCONDITION_G_ID").ToString
    End Function

    ''' <summary>
    ''' Returns the highest TCONDITION_G_INDEX among all rows of a parent, whatever their flag. It
    ''' returns 0 when the value read is not numeric, which includes the case of no rows.
    ''' </summary>
    Public Function Get_CG_MaxINDEX(ByVal sysParams() As String, _
                            ByVal strPC_ID As String) As Integer
        Dim CG_MaxIndex As Integer = 0

        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem
            Dim dsReturn As DataSet

            objCondition.FldName = "TCONDITION_G_PC_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strPC_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)


            ' The column argument selects only the aggregate, aliased maxIndex, and no ORDER BY is
            ' given.
            dsReturn = MyBase.Search(sysParams, objConditionColl, "max(TCONDITION_G_INDEX) as maxIndex", "", "")

            If dsReturn.Tables(0).Rows.Count > 0 Then
                ' With no matching rows, MAX still yields one row whose value is null; that fails
                ' IsNumeric, so the default 0 is kept.
                If IsNumeric(dsReturn.Tables(0).Rows(0).Item("maxIndex").ToString) Then
                    CG_MaxIndex = CInt(dsReturn.Tables(0).Rows(0).Item("maxIndex").ToString)
                End If
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Function Get_CG_MaxINDEX(ByVal sysParams As String(), ByVal strPC_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try

        Return CG_MaxIndex
    End Function

    ''' <summary>
    ''' Returns the stored index of one group by its ID, or 0 when no row has that ID. The row is
    ''' matched whatever its flag.
    ''' </summary>
    Public Function Get_CG_INDEX(ByVal sysParams() As String, _
                            ByVal TCONDITION_G_ID As String) As Integer
        Dim CG_Index As Integer = 0

        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem
            Dim dsReturn As DataSet

            objCondition.FldName = "TCONDITION_G_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = TCONDITION_G_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)


            dsReturn = MyBase.Search(sysParams, objConditionColl)

            If dsReturn.Tables(0).Rows.Count > 0 Then
                ' CInt converts the stored text of the index column; the result is whatever that
                ' column holds for this row.
                CG_Index = CInt(dsReturn.Tables(0).Rows(0).Item("TCONDITION_G_INDEX").ToString)
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Function Get_CG_INDEX(ByVal sysParams As String(), ByVal TCONDITION_G_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try

        Return CG_Index
    End Function

    ''' <summary>
    ''' Overwrites the flag and index of one group found by its key; modAuto_CG_Index calls it once
    ''' per row to renumber. A missing ID raises ACException with code 01.002.00003, which the Catch
    ''' below also logs and rethrows.
    ''' </summary>
    Public Sub modify_CG_FlagAndIndex(ByVal sysParams() As String, _
                                ByVal TCONDITION_G_ID As String, _
                                ByVal TCONDITION_G_FLAG As String, _
                                ByVal TCONDITION_G_INDEX As String)
        Try


            Dim dsEdit As DataSet
            Dim objFieldColl As New FieldCollection
            Dim objField As Field
            objField = New Field
            objField.FldName = "TCONDITION_G_ID"
            objField.FldDataType = FieldDataType.FldString
            objField.FldValue = TCONDITION_G_ID
            objFieldColl.Add(objField)

            ' GetItemByKey selects by the fields in objFieldColl, here only TCONDITION_G_ID.
            dsEdit = MyBase.GetItemByKey(sysParams, objFieldColl)
            If dsEdit.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit wrap both column changes, so they are committed to the row
                ' together before Update writes it back.
                dsEdit.Tables(0).Rows(0).BeginEdit()
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_FLAG") = TCONDITION_G_FLAG
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_INDEX") = TCONDITION_G_INDEX
                dsEdit.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, dsEdit)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Sub modify_CG_FlagAndIndex"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Changes only TCONDITION_G_STATUS of one group. Not-found and error handling are the same as
    ''' in modify_CG_FlagAndIndex.
    ''' </summary>
    Public Sub modify_CG_Status(ByVal sysParams() As String, _
                                ByVal TCONDITION_G_ID As String, _
                                ByVal TCONDITION_G_STATUS As String)
        Try


            Dim dsEdit As DataSet
            Dim objFieldColl As New FieldCollection
            Dim objField As Field
            objField = New Field
            objField.FldName = "TCONDITION_G_ID"
            objField.FldDataType = FieldDataType.FldString
            objField.FldValue = TCONDITION_G_ID
            objFieldColl.Add(objField)

            dsEdit = MyBase.GetItemByKey(sysParams, objFieldColl)
            If dsEdit.Tables(0).Rows.Count > 0 Then
                dsEdit.Tables(0).Rows(0).BeginEdit()
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_STATUS") = TCONDITION_G_STATUS
                dsEdit.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, dsEdit)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Sub modify_CG_Status"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Renumbers the flag-"0" groups of a parent to 1, 2, 3 and so on, in their current sort order.
    ''' It returns the rows as they were read before renumbering, so the indexes in the result are
    ''' the old ones. For example, stored indexes 2, 2, 5 become 1, 2, 3.
    ''' </summary>
    Public Function modAuto_CG_Index(ByVal sysParams() As String, _
                           ByVal strPC_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "TCONDITION_G_PC_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = strPC_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_FLAG"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = "0"
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            Dim tmpDB As DataSet
            ' booDesc changes only the tie-break, because "desc" applies to
            ' TCONDITION_G_LAST_DATETIME alone. Among rows sharing an index, the latest one then
            ' comes first and gets the lower new number, while the index itself still sorts
            ' ascending.
            If Not booDesc Then
                tmpDB = MyBase.Search(sysParams, _
                objConditionColl, "*", "", "order by TCONDITION_G_INDEX,TCONDITION_G_LAST_DATETIME")
            Else
                tmpDB = MyBase.Search(sysParams, _
                objConditionColl, "*", "", "order by TCONDITION_G_INDEX,TCONDITION_G_LAST_DATETIME desc")
            End If
            Dim dr As DataRow
            Dim i As Integer = 1
            If tmpDB.Tables(0).Rows.Count > 0 Then
                dr = tmpDB.Tables(0).Rows(0)
                For Each dr In tmpDB.Tables(0).Rows
                    ' Each row is written separately through modify_CG_FlagAndIndex, which
                    ' re-reads it by ID and writes the flag as "0" again. If one write fails, the
                    ' rows before it stay renumbered.
                    modify_CG_FlagAndIndex(sysParams, dr("TCONDITION_G_ID").ToString, "0", i.ToString)
                    i += 1
                Next
            End If
            Return tmpDB

        Catch ex As Exception
            Dim strMethodName As String = "Public Function modAuto_CG_Index(ByVal sysParams As String(), ByVal strPC_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the group with this name under this parent, or "" when none matches. Rows
    ''' of every flag value are searched, and with several matches the first row Search returns
    ''' wins.
    ''' </summary>
    Public Function Get_CR_GroupID(ByVal sysParams() As String, _
                                ByVal TCONDITION_G_NAME As String, _
                                ByVal TCONDITION_G_PC_ID As String) As String
        Dim strValue As String = ""
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition.FldName = "TCONDITION_G_PC_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = TCONDITION_G_PC_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_NAME"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = TCONDITION_G_NAME
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            Dim dsReturn As DataSet
            dsReturn = MyBase.Search(sysParams, objConditionColl)

            If dsReturn.Tables(0).Rows.Count > 0 Then
                strValue = dsReturn.Tables(0).Rows(0).Item("TCONDITION_G_ID").ToString
            End If

            Return strValue
        Catch ex As Exception
            Dim strMethodName As String = "Public Function Get_CR_GroupID"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the name, status, type and remark of one group; the index, flag and parent stay
    ''' as stored. Not-found and error handling match the other modify methods.
    ''' </summary>
    Public Sub modify_PC_Group(ByVal sysParams() As String, _
                                    ByVal TCONDITION_G_ID As String, _
                                    ByVal TCONDITION_G_NAME As String, _
                                    ByVal TCONDITION_G_STATUS As String, _
                                    ByVal TCONDITION_G_TYPE As String, _
                                    ByVal TCONDITION_G_REMARK As String)
        Try


            Dim dsEdit As DataSet
            Dim objFieldColl As New FieldCollection
            Dim objField As Field
            objField = New Field
            objField.FldName = "TCONDITION_G_ID"
            objField.FldDataType = FieldDataType.FldString
            objField.FldValue = TCONDITION_G_ID
            objFieldColl.Add(objField)

            dsEdit = MyBase.GetItemByKey(sysParams, objFieldColl)
            If dsEdit.Tables(0).Rows.Count > 0 Then
                dsEdit.Tables(0).Rows(0).BeginEdit()
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_NAME") = TCONDITION_G_NAME
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_STATUS") = TCONDITION_G_STATUS
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_TYPE") = TCONDITION_G_TYPE
                dsEdit.Tables(0).Rows(0).Item("TCONDITION_G_REMARK") = TCONDITION_G_REMARK
                dsEdit.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, dsEdit)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Sub modify_PC_Group"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when at least one row of the parent matches an empty TCONDITION_G_STATUS value,
    ''' and False otherwise. Rows of every flag value are counted.
    ''' </summary>
    Public Function boo_PC_Finish(ByVal sysParams() As String, _
                                  ByVal TCONDITION_G_PC_ID As String) As Boolean
        Dim result As Boolean = False
        Try
            Initialize(sysParams)

            Dim objConditionColl As New ConditionCollection
            Dim objCondition As New ConditionItem

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_PC_ID"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = TCONDITION_G_PC_ID
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            objCondition = New ConditionItem
            objCondition.FldName = "TCONDITION_G_STATUS"
            objCondition.FldDataType = FieldDataType.FldString
            objCondition.FldValue = ""
            objCondition.CompareOp = CompareOp.Equal
            objCondition.LogicOp = LogicOp.None
            objConditionColl.Add(objCondition)

            Dim dsReturn As DataSet
            dsReturn = MyBase.Search(sysParams, objConditionColl)
            If dsReturn.Tables(0).Rows.Count > 0 Then
                result = True
            End If

        Catch ex As Exception
            Dim strMethodName As String = "Public Function boo_PC_Finish(ByVal sysParams As String(), ByVal TCONDITION_G_PC_ID As String) As Boolean"
            PreHandleBllException(sysParams, Me, strMethodName, ex)
            Throw ex
        End Try
        Return result
    End Function

End Class
