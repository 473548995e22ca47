Imports DBBase

''' <summary>
''' Queries the TROLE_USER table in both directions, from a user to their roles and from a role to
''' its users. Both queries are limited to the site held in sysParams(0).
''' </summary>
Public Class TROLE_USER


    Private mTable As String = "TROLE_USER"

    ''' <summary>
    ''' Returns the TROLE_USER rows where ROLEU_USER equals userID and ROLEU_SITE equals
    ''' sysParams(0).
    ''' </summary>
    Public Function GetRoleByUser(ByVal sysParams As String(), ByVal userID As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "ROLEU_USER"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = userID
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            mCondItem = New ConditionItem
            mCondItem.FldName = "ROLEU_SITE"
            mCondItem.FldDataType = FieldDataType.FldString
            ' The site comes from the first element of sysParams, so callers must put the site
            ' code there. An empty or Nothing array raises an exception inside the Try, which
            ' leads to the log call and a Nothing result.
            mCondItem.FldValue = sysParams(0)
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "public DataSet GetRoleByUser(string[] sysParams, string userID)"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Works like GetRoleByUser but filters on ROLEU_ROLE instead of ROLEU_USER, with the same site
    ''' rule. For example, roleID "ADMIN" with sysParams(0) "S1" returns rows where ROLEU_ROLE =
    ''' "ADMIN" And ROLEU_SITE = "S1".
    ''' </summary>
    Public Function GetUserByRole(ByVal sysParams As String(), ByVal roleID As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "ROLEU_ROLE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = roleID
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            mCondItem = New ConditionItem
            mCondItem.FldName = "ROLEU_SITE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = sysParams(0)
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "public DataSet GetUserByRole(string[] sysParams, string roleID)"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
