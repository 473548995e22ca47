''' <summary>
''' Looks up rows in the THEADSHIP table, and always restricts them to HEADSHIP_ACTIVE = "Y".
''' Get_THEADSHIP selects active children of a parent headship, and Get_USER_THEADSHIP selects an
''' active headship by its ID. Get_UpHEADSHIP returns the parent ID of a headship, which lets
''' callers walk one level up the hierarchy. Errors are logged and the default (Nothing or "") is
''' returned.
''' </summary>
Public Class THEADSHIP

    ''' <summary>
    ''' Table name used by all three queries.
    ''' </summary>
    Dim mTable As String = "THEADSHIP"

    ''' <summary>
    ''' Returns active headships whose parent is HEADSHIP_PARENT_HEADSHIP. An empty argument returns
    ''' every active headship. Returns Nothing on error.
    ''' </summary>
    Function Get_THEADSHIP(ByVal sysParams() As String, _
    ByVal HEADSHIP_PARENT_HEADSHIP As String) As DataSet

        Dim UserDS As DataSet = Nothing
        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem
            ' The active filter is added unconditionally, so inactive headships never appear in
            ' any result.
            ci.FldName = "HEADSHIP_ACTIVE"
            ci.FldDataType = DBCommon.FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = DBCommon.CompareOp.Equal
            ci.LogicOp = DBCommon.LogicOp.And
            cc.Add(ci)


            If HEADSHIP_PARENT_HEADSHIP <> "" Then
                ci = New DBCommon.ConditionItem
                ci.FldName = "HEADSHIP_PARENT_HEADSHIP"
                ci.FldDataType = DBCommon.FieldDataType.FldString
                ci.FldValue = HEADSHIP_PARENT_HEADSHIP
                ci.CompareOp = DBCommon.CompareOp.Equal
                ci.LogicOp = DBCommon.LogicOp.And
                cc.Add(ci)
            End If

            UserDS = DBBase.AppDB.QueryData(sysParams, cc, mTable)

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_User(ByVal sysParams As String()"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return UserDS
    End Function
    ''' <summary>
    ''' Returns the active headship with this ID. An empty ID returns all active headships, and
    ''' Nothing is returned on error.
    ''' </summary>
    Function Get_USER_THEADSHIP(ByVal sysParams() As String, _
    ByVal HEADSHIP_ID As String) As DataSet

        Dim UserDS As DataSet = Nothing
        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem
            ci.FldName = "HEADSHIP_ACTIVE"
            ci.FldDataType = DBCommon.FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = DBCommon.CompareOp.Equal
            ci.LogicOp = DBCommon.LogicOp.And
            cc.Add(ci)


            If HEADSHIP_ID <> "" Then
                ci = New DBCommon.ConditionItem
                ci.FldName = "HEADSHIP_ID"
                ci.FldDataType = DBCommon.FieldDataType.FldString
                ci.FldValue = HEADSHIP_ID
                ci.CompareOp = DBCommon.CompareOp.Equal
                ci.LogicOp = DBCommon.LogicOp.And
                cc.Add(ci)
            End If

            UserDS = DBBase.AppDB.QueryData(sysParams, cc, mTable)

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_USER_THEADSHIP(ByVal sysParams As String()"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return UserDS
    End Function
    ''' <summary>
    ''' Returns HEADSHIP_PARENT_HEADSHIP of the first matching active row. It returns "" when the
    ''' headship is missing or inactive, or on error. An empty ID reads the parent of whichever
    ''' active row comes first.
    ''' </summary>
    Function Get_UpHEADSHIP(ByVal sysParams() As String, _
    ByVal HEADSHIP_ID As String) As String
        Dim HEADSHIP_PARENT_HEADSHIP As String = ""
        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem
            ci.FldName = "HEADSHIP_ACTIVE"
            ci.FldDataType = DBCommon.FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = DBCommon.CompareOp.Equal
            ci.LogicOp = DBCommon.LogicOp.And
            cc.Add(ci)


            If HEADSHIP_ID <> "" Then
                ci = New DBCommon.ConditionItem
                ci.FldName = "HEADSHIP_ID"
                ci.FldDataType = DBCommon.FieldDataType.FldString
                ci.FldValue = HEADSHIP_ID
                ci.CompareOp = DBCommon.CompareOp.Equal
                ci.LogicOp = DBCommon.LogicOp.And
                cc.Add(ci)
            End If

            Dim ds As DataSet = DBBase.AppDB.QueryData(sysParams, cc, mTable)
            If ds.Tables(0).Rows.Count > 0 Then
                ' Only the first row is read. When HEADSHIP_ID is unique this is the single match.
                HEADSHIP_PARENT_HEADSHIP = ds.Tables(0).Rows(0).Item("HEADSHIP_PARENT_HEADSHIP").ToString
            End If

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_UpHEADSHIP(ByVal sysParams As String()"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return HEADSHIP_PARENT_HEADSHIP
    End Function


End Class
