Imports DBBase
Imports Microsoft.VisualBasic

Public Class TUI

    Private mTable As String = "TUI"

    Public Function Get_TUI(ByVal sysParams() As String, ByVal UI_MID As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            ' The first condition uses the item created at declaration, and it is added only when
            ' a UI_MID is given.
            If UI_MID <> "" Then
                mCondItem.FldName = "UI_MID"
                mCondItem.FldDataType = FieldDataType.FldString
                mCondItem.FldValue = UI_MID
                mCondItem.CompareOp = CompareOp.Equal
                mCondItem.LogicOp = LogicOp.And
                mConds.Add(mCondItem)
            End If

            mCondItem = New ConditionItem
            mCondItem.FldName = "UI_TYPE"
            mCondItem.FldDataType = FieldDataType.FldString
            ' For the In operator, the value is a ready-made list in parentheses. Any extra types
            ' must be added inside this string, each in its own quotes.
            mCondItem.FldValue = "('M','P','I')"
            mCondItem.CompareOp = CompareOp.In
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            mCondItem = New ConditionItem
            mCondItem.FldName = "UI_DESCRIPTION"
            mCondItem.FldDataType = FieldDataType.FldString
            ' NotEquNull is given no comparand here, so FldValue is simply set to "".
            mCondItem.FldValue = ""
            mCondItem.CompareOp = CompareOp.NotEquNull
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_TUI(ByVal sysParams As String(), ByVal UI_MID As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
