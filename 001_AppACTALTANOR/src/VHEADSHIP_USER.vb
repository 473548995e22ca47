' Queries the VHEADSHIP_USER view in two ways: rows whose USER_HEADSHIP matches a trimmed value
' with Like, or every row except one user. Both methods build an AND-joined ConditionCollection
' for AppDB.QueryData and return all columns. On any error they log it and return Nothing.
Imports DBBase

Public Class VHEADSHIP_USER
    Dim mTable As String = "VHEADSHIP_USER"

    ''' <summary>
    '''  获取职务
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="USER_HEADSHIP"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_THEADSHIP_USER(ByVal sysParams As String(), ByVal USER_HEADSHIP As String) As DataSet
        Dim ds As DataSet = Nothing

        Try

            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            If USER_HEADSHIP.Trim <> "" Then
                cond = New ConditionItem
                cond.FldName = "USER_HEADSHIP"
                cond.FldDataType = FieldDataType.FldString
                cond.FldValue = USER_HEADSHIP.Trim
                cond.CompareOp = CompareOp.Like
                cond.LogicOp = LogicOp.And
                conds.Add(cond)
            End If


            ds = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Function Get_THEADSHIP_USER(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' 获取所有的用户
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_USERList(ByVal sysParams As String(), ByVal UserID As String) As DataSet
        Dim ds As DataSet = Nothing
        Try
            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            cond = New ConditionItem
            cond.FldName = "USER_ID"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = UserID
            cond.CompareOp = CompareOp.NotEqual
            cond.LogicOp = LogicOp.And
            conds.Add(cond)

            ds = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Function Get_USERList(ByVal sysParams As String(), ByVal UserID As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return ds
    End Function

End Class
