Imports DBBase

Public Class TROLE_OBJ

    Private mTable As String = "TROLE_OBJ"

    ''' <summary>
    ''' Returns all TROLE_OBJ rows for one role, matched on ROLEO_ROLE only. Unlike the TROLE_USER
    ''' queries, the site is not part of the filter. On failure it logs the error and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetRoleOBJ(ByVal sysParams As String(), ByVal ROLEO_ROLE As String) As DataSet
        Dim result As DataSet = Nothing
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "ROLEO_ROLE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = ROLEO_ROLE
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
    ''' Inserts one TROLE_OBJ row and returns the DataSet that AppDB.AddNew gives back. There is no
    ''' Try here, so exceptions from AddNew reach the caller.
    ''' </summary>
    Public Function Add_ROLE_OBJ(ByVal sysParams As String(), ByVal ROLEO_ROLE As String, ByVal ROLEO_SITE As String, ByVal ROLEO_OBJECT As String, ByVal ROLEO_OBJECT_CATALOG As String) As DataSet
        ' The bound 3 gives four entries (0 to 3), one per column. Each entry is the column name
        ' and its value joined by the 〓 character, which is the form AddNew receives here.
        Dim colValue(3) As String
        colValue(0) = "ROLEO_ROLE〓" + ROLEO_ROLE
        colValue(1) = "ROLEO_SITE〓" + ROLEO_SITE
        colValue(2) = "ROLEO_OBJECT〓" + ROLEO_OBJECT
        colValue(3) = "ROLEO_OBJECT_CATALOG〓" + ROLEO_OBJECT_CATALOG
        Return AppDB.AddNew(sysParams, mTable, "", colValue, True, Nothing)
    End Function

End Class
