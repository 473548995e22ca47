Imports DBBase
Imports Microsoft.VisualBasic

Public Class THEADSHIP

    Private mTable As String = "THEADSHIP"

    ''' <summary>
    ''' Returns active THEADSHIP rows. When a parent is given, it also keeps only that parent's
    ''' children. For example, "" returns every active row, while "H01" returns only active rows
    ''' whose HEADSHIP_PARENT_HEADSHIP is "H01".
    ''' </summary>
    Public Function Get_THEADSHIP(ByVal sysParams() As String, ByVal HEADSHIP_PARENT_HEADSHIP As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "HEADSHIP_ACTIVE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = "Y"
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            ' An empty parent means no parent filter. In Visual Basic a Nothing string also
            ' compares equal to "", so Nothing skips the filter too.
            If HEADSHIP_PARENT_HEADSHIP <> "" Then
                ' A new item is created for the second condition so that the fields of the item
                ' already added to mConds are not reused.
                mCondItem = New ConditionItem
                mCondItem.FldName = "HEADSHIP_PARENT_HEADSHIP"
                mCondItem.FldDataType = FieldDataType.FldString
                mCondItem.FldValue = HEADSHIP_PARENT_HEADSHIP
                mCondItem.CompareOp = CompareOp.Equal
                mCondItem.LogicOp = LogicOp.And
                mConds.Add(mCondItem)
            End If

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_User(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
