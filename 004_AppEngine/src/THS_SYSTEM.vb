''' <summary>
''' Reads the HSS_HEADSHIP value for one HSS_ID from THS_SYSTEM through DBBase.AppDB.
''' </summary>
Public Class THS_SYSTEM

    Dim mTable As String = "THS_SYSTEM"


    ''' <summary>
    ''' Returns HSS_HEADSHIP from the first row matching HSS_ID. It returns "" when nothing matches,
    ''' or when the query throws, in which case the error is logged.
    ''' </summary>
    Function Get_HSSHeadShip(ByVal sysParams() As String, ByVal HSS_ID As String) As String
        Dim HeadShip As String = ""
        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem
            ci.FldName = "HSS_ID"
            ci.FldDataType = DBCommon.FieldDataType.FldString
            ci.FldValue = HSS_ID
            ci.CompareOp = DBCommon.CompareOp.Equal
            ci.LogicOp = DBCommon.LogicOp.And
            cc.Add(ci)
            Dim ds As DataSet = DBBase.AppDB.QueryData(sysParams, cc, mTable, "HSS_HEADSHIP")
            If ds.Tables(0).Rows.Count > 0 Then
                HeadShip = ds.Tables(0).Rows(0).Item("HSS_HEADSHIP").ToString
            End If

        Catch ex As System.Exception
            Dim curMethod As String = " Public Function Get_FormHeadShip(ByVal sysParams As String(), ByVal HSS_ID As String) As String"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return HeadShip
    End Function

End Class
