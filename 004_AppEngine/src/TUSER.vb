''' <summary>
''' Looks up users who may receive e-mail.
''' </summary>
Public Class TUSER

    Dim mTable As String = "TUSER"

    ''' <summary>
    ''' USER_ID and USER_HEADSHIP are matched with Like_, not Equals, and an empty argument adds no
    ''' filter. Returns Nothing on error.
    ''' </summary>
    Function Get_USER(ByVal sysParams() As String, _
    ByVal USER_ID As String, ByVal USER_HEADSHIP As String) As DataSet

        Dim ds As DataSet = Nothing

        Try
            Dim cc As New DBBase.ConditionCollection
            Dim ci As New DBBase.ConditionItem

            If USER_ID <> "" Then
                ci = New DBBase.ConditionItem
                ci.FldName = "USER_ID"
                ci.FldDataType = DBBase.FieldDataType.NvarChar
                ci.FldValue = USER_ID
                ci.CompareOp = DBBase.CompareOp.Like_
                ci.LogicOp = DBBase.LogicOp.AND_
                cc.Add(ci)
            End If
            If USER_HEADSHIP <> "" Then
                ci = New DBBase.ConditionItem
                ci.FldName = "USER_HEADSHIP"
                ci.FldDataType = DBBase.FieldDataType.NvarChar
                ci.FldValue = USER_HEADSHIP
                ci.CompareOp = DBBase.CompareOp.Like_
                ci.LogicOp = DBBase.LogicOp.AND_
                cc.Add(ci)

            End If
            ' This filter is always added, so users without USER_SEND_EMAIL = 'Y' are never
            ' returned.
            ci = New DBBase.ConditionItem
            ci.FldName = "USER_SEND_EMAIL"
            ci.FldDataType = DBBase.FieldDataType.NvarChar
            ci.FldValue = "Y"
            ci.CompareOp = DBBase.CompareOp.Equals
            ci.LogicOp = DBBase.LogicOp.AND_
            cc.Add(ci)
            ds = DBBase.AppDB.QueryData(sysParams, cc, mTable)

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_USER(ByVal sysParams As String(), ByVal USER_ID As String, ByVal USER_HEADSHIP As String) As DataSet"
            DBBase.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return ds
    End Function

End Class
