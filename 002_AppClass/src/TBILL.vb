' Reads and updates TBILL bill rows. Get_TBILL searches by BILL_ID, or runs an unfiltered search
' when the id is empty. Get_FormHeadShip picks one headship column from the first matching bill.
' The two modify methods load a bill with GetItemByKey, change only the columns given non-empty
' values, then write it back with Update. A missing bill in the modify methods raises ACException,
' which the Catch passes to PreHandleBllException before rethrowing.
Option Explicit On 
Imports System.Web

Public Class TBILL
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TBILL")
    End Sub
    '获取TBILL数据
    Public Function Get_TBILL(ByVal sysParams() As String, ByVal BILL_ID As String) As DataSet
        Try
            Initialize(sysParams)

            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            ' Nothing or "" for BILL_ID adds no condition, so Search receives an empty collection.
            If BILL_ID <> "" Then
                Con = New DBCommon.ConditionItem
                Con.FldName = "BILL_ID"
                Con.FldDataType = DBCommon.FieldDataType.FldString
                Con.FldValue = BILL_ID
                Con.CompareOp = DBCommon.CompareOp.Equal
                Con.LogicOp = DBCommon.LogicOp.And
                Cons.Add(Con)
            End If
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_TBILL(ByVal sysParams As String()", ex)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns "" when no bill matches. Otherwise only the first row is read, and a DBNull in the
    ''' chosen column also gives "" through ToString.
    ''' </summary>
    Public Function Get_FormHeadShip(ByVal sysParams() As String, ByVal BILL_ID As String, ByVal Type As String) As String
        Dim rtnstr As String = ""
        Try
            Initialize(sysParams)

            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            Con.FldName = "BILL_ID"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = BILL_ID
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)

            Dim ds As DataSet = Me.Search(sysParams, Cons)
            If ds.Tables(0).Rows.Count > 0 Then
                ' Type "IVC" selects BILL_IVC_HEADSHIP; every other value, including "", falls
                ' back to BILL_HEADSHIP.
                Select Case Type
                    Case "IVC"
                        rtnstr = ds.Tables(0).Rows(0)("BILL_IVC_HEADSHIP").ToString
                    Case Else
                        rtnstr = ds.Tables(0).Rows(0)("BILL_HEADSHIP").ToString
                End Select
            End If

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_FormHeadShip(ByVal sysParams As String()", ex)
            Throw ex
        End Try
        Return rtnstr
    End Function

    ''' <summary>
    ''' 修改单据的状态
    ''' </summary>
    Public Sub modify_Bill_Status(ByVal sysParams() As String, ByVal BILL_ID As String, ByVal BILL_FLAG As String, ByVal BILL_BUDGET_POINT As String, ByVal BILL_CURRENT_HEADSHIP As String, ByVal ProcessType As String, Optional ByVal AddHS As String = "")
        Try
            Dim Field As DBCommon.Field
            Dim FieldCol As New DBCommon.FieldCollection
            Field = New DBCommon.Field
            Field.FldName = "BILL_ID"
            Field.FldDataType = DBCommon.FieldDataType.FldString
            Field.FldValue = BILL_ID
            FieldCol.Add(Field)
            Dim ds As DataSet = Me.GetItemByKey(sysParams, FieldCol)
            ' BeginEdit and EndEdit bracket the changes to the single keyed row before Update
            ' sends the DataSet back.
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                ' An empty BILL_FLAG leaves both flag columns untouched. Otherwise ProcessType "P"
                ' writes BILL_IVC_FLAG, while "B" or any other value writes BILL_FLAG.
                If BILL_FLAG <> "" Then
                    Select Case ProcessType
                        Case "B"
                            ds.Tables(0).Rows(0)("BILL_FLAG") = BILL_FLAG
                        Case "P"
                            ds.Tables(0).Rows(0)("BILL_IVC_FLAG") = BILL_FLAG
                        Case Else
                            ds.Tables(0).Rows(0)("BILL_FLAG") = BILL_FLAG
                    End Select
                End If
                ' Replacement runs before appending. With a stored value "A",
                ' BILL_CURRENT_HEADSHIP "B" and AddHS "C", the column ends as "BC"; with both
                ' arguments empty, "A" stays.
                If BILL_CURRENT_HEADSHIP <> "" Then
                    ds.Tables(0).Rows(0)("BILL_CURRENT_HEADSHIP") = BILL_CURRENT_HEADSHIP
                End If
                If AddHS <> "" Then
                    ds.Tables(0).Rows(0)("BILL_CURRENT_HEADSHIP") = ds.Tables(0).Rows(0)("BILL_CURRENT_HEADSHIP").ToString & AddHS
                End If
                ds.Tables(0).Rows(0).EndEdit()
                Me.Update(sysParams, ds)
            Else
                ' This is thrown inside the Try, so it goes through the Catch below and reaches
                ' the caller after PreHandleBllException.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, " Public Sub modify_Bill_Status(ByVal sysParams As String(), ByVal BILL_ID As String, ByVal BILL_FLAG As String)", ex)
            Throw ex
        End Try
    End Sub

    Public Sub modify_Bill_Image(ByVal sysParams() As String, ByVal BILL_ID As String, ByVal BILL_IMAGE As String, ByVal BILL_IVC_IMAGE As String)
        Try
            Dim Field As DBCommon.Field
            Dim FieldCol As New DBCommon.FieldCollection
            Field = New DBCommon.Field
            Field.FldName = "BILL_ID"
            Field.FldDataType = DBCommon.FieldDataType.FldString
            Field.FldValue = BILL_ID
            FieldCol.Add(Field)
            Dim ds As DataSet = Me.GetItemByKey(sysParams, FieldCol)
            If ds.Tables(0).Rows.Count > 0 Then
                ds.Tables(0).Rows(0).BeginEdit()
                ' Empty strings mean "leave as is", so this method cannot set either image column
                ' to an empty value.
                If BILL_IMAGE <> "" Then
                    ds.Tables(0).Rows(0)("BILL_IMAGE") = BILL_IMAGE
                End If
                If BILL_IVC_IMAGE <> "" Then
                    ds.Tables(0).Rows(0)("BILL_IVC_IMAGE") = BILL_IVC_IMAGE
                End If
                ds.Tables(0).Rows(0).EndEdit()
                Me.Update(sysParams, ds)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Sub modify_Bill_Image(ByVal sysParams As String(), ByVal BILL_ID As String, ByVal BILL_IMAGE As String, ByVal BILL_IVC_IMAGE As String)", ex)
            Throw ex
        End Try
    End Sub

End Class
