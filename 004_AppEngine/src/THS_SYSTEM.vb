''' <summary>
''' Reads the headship stored for a system entry.
''' </summary>
Public Class THS_SYSTEM

    Dim mTable As String = "THS_SYSTEM"


    ''' <summary>
    ''' Returns HSS_HEADSHIP of the first row with this HSS_ID, or "" if there is none or the query
    ''' fails.
    ''' </summary>
    Function Get_HSSHeadShip(ByVal sysParams() As String, ByVal HSS_ID As String) As String
        Dim HeadShip As String = ""
        Try
            Dim cc As New DBBase.ConditionCollection
            Dim ci As New DBBase.ConditionItem
            ci.FldName = "HSS_ID"
            ci.FldDataType = DBBase.FieldDataType.NvarChar
            ci.FldValue = HSS_ID
            ci.CompareOp = DBBase.CompareOp.Equals
            ci.LogicOp = DBBase.LogicOp.AND_
            cc.Add(ci)
            Dim ds As DataSet = DBBase.AppDB.QueryData(sysParams, cc, mTable, "HSS_HEADSHIP")
            If ds.Tables(0).Rows.Count > 0 Then
                HeadShip = ds.Tables(0).Rows(0).Item("HSS_HEADSHIP").ToString
            End If

        Catch ex As System.Exception
            Dim curMethod As String = " Public Function Get_FormHeadShip(ByVal sysParams As String(), ByVal HSS_ID As String) As String"
            DBBase.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return HeadShip
    End Function

End Class
