' Reads the VWEF_U_DATAOBJ view for one user's rows within one ROLEO_OBJECT_CATALOG, in the same
' way as VUSER_DATAOBJ. Get_UserDataObj returns the matching rows as a DataSet. Get_UserProcessID
' applies the same two equality conditions and joins the ROLEO_OBJECT values into one
' parenthesized list of quoted values. On error the first returns Nothing and the second an empty
' string, each after logging.
Imports DBBase

Public Class VWEF_U_DATAOBJ
    Dim mTable As String = "VWEF_U_DATAOBJ"

    ''' <summary>
    ''' 获取用户权限内数据属性
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="USER_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_UserDataObj(ByVal sysParams As String(), ByVal USER_ID As String, ByVal strType As String) As DataSet
        Dim ds As DataSet = Nothing

        Try

            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            cond = New ConditionItem
            cond.FldName = "ROLEU_USER"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = USER_ID
            cond.CompareOp = CompareOp.Equal
            cond.LogicOp = LogicOp.And
            conds.Add(cond)
            cond = New ConditionItem
            cond.FldName = "ROLEO_OBJECT_CATALOG"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = strType
            cond.CompareOp = CompareOp.Equal
            cond.LogicOp = LogicOp.And
            conds.Add(cond)
            ds = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Function Get_UserDataObj(ByVal sysParams As String(), ByVal USER_ID As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' 获取用户的数据属性权限
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="USER_ID"></param>
    ''' <param name="strType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_UserProcessID(ByVal sysParams As String(), ByVal USER_ID As String, ByVal strType As String) As String
        Dim strID As String = ""
        Dim ds As DataSet
        Try
            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            cond = New ConditionItem
            cond.FldName = "ROLEU_USER"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = USER_ID
            cond.CompareOp = CompareOp.Equal
            cond.LogicOp = LogicOp.And
            conds.Add(cond)
            cond = New ConditionItem
            cond.FldName = "ROLEO_OBJECT_CATALOG"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = strType
            cond.CompareOp = CompareOp.Equal
            cond.LogicOp = LogicOp.And
            conds.Add(cond)
            ds = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    ' Each value is quoted and followed by a comma, so the result always carries
                    ' one trailing comma until the step below removes it.
                    strID = strID & "'" & dr("ROLEO_OBJECT").ToString & "',"
                Next
            End If
            ' Without this check an empty result would call Left with length -1, which throws
            ' rather than returning an empty string.
            If strID <> "" Then
                strID = "(" & Microsoft.VisualBasic.Left(strID, strID.Length - 1) & ")"
            End If

        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Function Get_UserProcessID(ByVal sysParams As String(), ByVal USER_ID As String, ByVal strType As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return strID
    End Function

End Class
