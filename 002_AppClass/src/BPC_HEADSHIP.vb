Option Explicit On 

Public Class BPC_HEADSHIP
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TWBS_PC_HEADSHIP")
    End Sub
    '获取TBPC_HEADSHIP数据
    Public Function Get_PC_THEADSHIP(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            ' A VB string comparison treats Nothing as equal to "", so both Nothing and "" skip
            ' this filter and Search receives an empty condition collection.
            If PC_HEADSHIP_PC_ID <> "" Then
                Con = New DBCommon.ConditionItem
                Con.FldName = "BPC_HEADSHIP_PC_ID"
                Con.FldDataType = DBCommon.FieldDataType.FldString
                Con.FldValue = PC_HEADSHIP_PC_ID
                Con.CompareOp = DBCommon.CompareOp.Equal
                Con.LogicOp = DBCommon.LogicOp.And
                Cons.Add(Con)
            End If
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function
    '添加TBPC_HEADSHIP数据
    Public Function Add_PC_HEADSHIP(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String, ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        ' GetStruct supplies the DataSet whose first table gives the row layout, and one new row
        ' is filled and handed to Add. This method has no Try block, so errors reach the caller
        ' without going through PreHandleBllException.
        Dim ds As DataSet = Me.GetStruct(sysParams)
        Dim newRow As DataRow
        Dim i As Object = New System.Random
        newRow = ds.Tables(0).NewRow

        ' The code is a 14-digit yyyyMMddHHmmss timestamp followed by g_AppCount, so a counter of
        ' 7 gives 15 characters ending in 7. The counter is bumped after the row is added, so the
        ' next code built from it in the same second gets a different suffix.
        newRow("BPC_HEADSHIP_CODE") = Format(Now, "yyyyMMddHHmmss") & g_AppCount.ToString
        newRow("BPC_HEADSHIP_PC_ID") = PC_HEADSHIP_PC_ID
        newRow("BPC_HEADSHIP_HS_ID") = PC_HEADSHIP_HS_ID
        ds.Tables(0).Rows.Add(newRow)
        g_AppCount = g_AppCount + 1
        Return Me.Add(sysParams, ds)
    End Function

    '获取TBPC_HEADSHIP数据
    Public Function Get_PC_THEADSHIP(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String, ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            ' Unlike the one-argument overload, both ids are always added as conditions, so an
            ' empty id is matched as a value instead of dropping the filter.
            Con = New DBCommon.ConditionItem
            Con.FldName = "BPC_HEADSHIP_PC_ID"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = PC_HEADSHIP_PC_ID
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Con = New DBCommon.ConditionItem
            Con.FldName = "BPC_HEADSHIP_HS_ID"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = PC_HEADSHIP_HS_ID
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' 删除一个岗位
    ''' </summary>
    Public Function del_Headship(ByVal sysParams() As String, ByVal PC_HEADSHIP_ID As String) As Boolean
        Try
            Dim Field As DBCommon.Field
            Dim FieldCol As New DBCommon.FieldCollection
            Field = New DBCommon.Field
            Field.FldName = "BPC_HEADSHIP_ID"
            Field.FldDataType = DBCommon.FieldDataType.FldString
            Field.FldValue = PC_HEADSHIP_ID
            FieldCol.Add(Field)
            ' Deletes by the single key field BPC_HEADSHIP_ID and returns the Boolean that Delete
            ' reports; unlike the searches, this method does not call Initialize.
            Return Me.Delete(sysParams, FieldCol)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function del_Headship(ByVal sysParams As String(), ByVal PC_HEADSHIP_ID As String) As Boolean", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes each TWBS_PC_HEADSHIP row whose BPC_HEADSHIP_PC_ID equals the given id, with one
    ''' del_Headship call per row. The id condition is always added, so an empty id is matched
    ''' literally.
    ''' </summary>
    Public Sub del_SourceHShip(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String)
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            Con = New DBCommon.ConditionItem
            Con.FldName = "BPC_HEADSHIP_PC_ID"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = PC_HEADSHIP_PC_ID
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Dim ds As DataSet = Me.Search(sysParams, Cons)
            ' When no rows match, nothing is deleted and no error is raised.
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    del_Headship(sysParams, dr("BPC_HEADSHIP_ID").ToString)
                Next
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Sub

End Class
