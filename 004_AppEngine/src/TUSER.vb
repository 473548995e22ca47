''' <summary>
''' Queries TUSER through DBBase.AppDB for users filtered by ID list and headship. The result is
''' always limited to users whose USER_SEND_EMAIL is "Y".
''' </summary>
Public Class TUSER

    Dim mTable As String = "TUSER"

    ''' <summary>
    ''' USER_ID is a list such as ('U1','U2') matched with IN, USER_HEADSHIP is matched with Like,
    ''' and an empty argument adds no filter. Returns Nothing on error.
    ''' </summary>
    Function Get_USER(ByVal sysParams() As String, _
    ByVal USER_ID As String, ByVal USER_HEADSHIP As String) As DataSet

        Dim ds As DataSet = Nothing

        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem

            If USER_ID <> "" Then
                ci = New DBCommon.ConditionItem
                ci.FldName = "USER_ID"
                ci.FldDataType = DBCommon.FieldDataType.FldString
                ci.FldValue = USER_ID
                ' In compares USER_ID against the whole list held in USER_ID, rather than testing
                ' a single value.
                ci.CompareOp = DBCommon.CompareOp.In
                ci.LogicOp = DBCommon.LogicOp.And
                cc.Add(ci)
            End If
            If USER_HEADSHIP <> "" Then
                ci = New DBCommon.ConditionItem
                ci.FldName = "USER_HEADSHIP"
                ci.FldDataType = DBCommon.FieldDataType.FldString
                ci.FldValue = USER_HEADSHIP
                ' Like allows a partial headship match within USER_HEADSHIP.
                ci.CompareOp = DBCommon.CompareOp.Like
                ci.LogicOp = DBCommon.LogicOp.And
                cc.Add(ci)

            End If
            ' This condition is added unconditionally. Even with both arguments empty, only users
            ' with USER_SEND_EMAIL = "Y" are returned.
            ci = New DBCommon.ConditionItem
            ci.FldName = "USER_SEND_EMAIL"
            ci.FldDataType = DBCommon.FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = DBCommon.CompareOp.Equal
            ci.LogicOp = DBCommon.LogicOp.And
            cc.Add(ci)
            ds = DBBase.AppDB.QueryData(sysParams, cc, mTable)

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_USER(ByVal sysParams As String(), ByVal USER_ID As String, ByVal USER_HEADSHIP As String) As DataSet"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return ds
    End Function

End Class
