Imports DBBase

''' <summary>
''' Reads TWBS_ACTION rows by code or by PC id, and inserts new rows.
''' </summary>
Public Class TWBS_ACTION

    Private mTable As String = "TWBS_ACTION"

    ''' <summary>
    ''' Returns all TWBS_ACTION rows whose BACTION_CODE equals the given code. Errors are logged and
    ''' give Nothing.
    ''' </summary>
    Public Function Get_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "BACTION_CODE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = BACTION_CODE
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns rows whose BACTION_PC_ID equals the given id. Unlike Get_TWBS_ACTION, it rethrows
    ''' after logging, so callers get the exception instead of a Nothing result.
    ''' </summary>
    Public Function Get_BACTION_PC_ID(ByVal sysParams As String(), ByVal BACTION_PC_ID As String) As DataSet
        Dim result As DataSet
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "BACTION_PC_ID"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = BACTION_PC_ID
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            result = AppDB.QueryData(sysParams, mConds, mTable, "*", "", "")
        Catch ex As Exception
            Dim functionName As String = "Public Function Get_BACTION_PC_ID(ByVal sysParams As String(), ByVal BACTION_PC_ID As String) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
            ' Because this catch always rethrows, Return result is reached only after a successful
            ' query.
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts one TWBS_ACTION row from eight column values. Exceptions from AddNew are not caught
    ''' here and reach the caller, and the value AddNew returns is discarded.
    ''' </summary>
    Public Sub Add_TWBS_ACTION(ByVal sysParams As String(), ByVal BACTION_CODE As String, _
                                ByVal BACTION_PC_ID As String, ByVal BACTION_NAME As String, _
                                ByVal BACTION_ACTION As String, ByVal BACTION_MAIL_TRUE As String, _
                                ByVal BACTION_MAIL_AUDIT As String, ByVal BACTION_MAIL_CONTENT As String, _
                                ByVal BACTION_REMARK As String)

        ' The bound 7 gives eight slots, indices 0 to 7, one per column, each in the form
        ' "COLUMN〓value". Adding a column means raising this bound and appending an entry.
        Dim colValue(7) As String
        colValue(0) = "BACTION_CODE〓" & BACTION_CODE
        colValue(1) = "BACTION_PC_ID〓" & BACTION_PC_ID
        colValue(2) = "BACTION_NAME〓" & BACTION_NAME
        colValue(3) = "BACTION_ACTION〓" & BACTION_ACTION
        colValue(4) = "BACTION_MAIL_TRUE〓" & BACTION_MAIL_TRUE
        colValue(5) = "BACTION_MAIL_AUDIT〓" & BACTION_MAIL_AUDIT
        colValue(6) = "BACTION_MAIL_CONTENT〓" & BACTION_MAIL_CONTENT
        colValue(7) = "BACTION_REMARK〓" & BACTION_REMARK
        ' BACTION_ID is passed as the third argument here, where TROLE_OBJ passes "". The ID
        ' column is not among the values supplied in colValue.
        AppDB.AddNew(sysParams, mTable, "BACTION_ID", colValue, True, Nothing)
    End Sub

End Class
