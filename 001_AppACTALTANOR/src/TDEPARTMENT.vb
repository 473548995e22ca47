Imports DBBase
Imports Microsoft.VisualBasic

''' <summary>
''' Lookup for department rows held in TDEPARTMENT.
''' </summary>
Public Class TDEPARTMENT

    Private mTable As String = "TDEPARTMENT"

    ''' <summary>
    ''' Returns all columns of rows whose DEPARTMENT_ACTIVE is "Y", with no other filter. On an
    ''' exception it logs the error and returns Nothing.
    ''' </summary>
    Public Function Get_DEPARTMENT(ByVal sysParams() As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            ' The ConditionItem created at declaration is used directly, because this is the only
            ' condition.
            mCondItem.FldName = "DEPARTMENT_ACTIVE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = "Y"
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_DEPARTMENT(ByVal sysParams As String()) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
