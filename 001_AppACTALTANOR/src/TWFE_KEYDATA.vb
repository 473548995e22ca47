' Reads and writes rows of the TWFE_KEYDATA table through AppDB. Lookups build a
' ConditionCollection of AND-joined ConditionItems, one for each filter that applies, and pass it
' to AppDB.QueryData. AddKeyData and modifyKeyData instead pass fourteen column assignments,
' encoded as name〓value strings, to AppDB.AddNew and AppDB.UpdateData. The methods handle errors
' differently: Get_KEYDATA and Get_KEYDATA_ID log the error and return Nothing or an empty string,
' Get_KEYDATA_VALUE and modifyKeyData log it and throw again, and AddKeyData has no Try at all.
Imports DBBase

Public Class TWFE_KEYDATA
    ''' <summary>
    ''' Table name used by every lookup in this class; the two write methods pass the same name as a
    ''' literal.
    ''' </summary>
    Dim mTable As String = "TWFE_KEYDATA"

    ''' <summary>
    ''' Filters by any combination of ID (exact), type (exact) and name (Like). An empty argument
    ''' adds no condition, so with all three empty the collection reaches QueryData holding no
    ''' conditions. All columns are returned, or Nothing if the query throws, because the error is
    ''' only logged.
    ''' </summary>
    Public Function Get_KEYDATA(ByVal sysParams As String(), ByVal KEYDATA_ID As String, ByVal strType As String, Optional ByVal strName As String = "") As DataSet
        Dim ds As DataSet = Nothing

        Try

            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            If KEYDATA_ID <> "" Then
                cond.FldName = "KEYDATA_ID"
                cond.FldDataType = FieldDataType.FldString
                cond.FldValue = KEYDATA_ID
                cond.CompareOp = CompareOp.Equal
                cond.LogicOp = LogicOp.And
                conds.Add(cond)
            End If

            If strType <> "" Then
                ' A new item is created so the KEYDATA_ID condition already added keeps its own
                ' values; when KEYDATA_ID is empty, the first item is never used.
                cond = New ConditionItem
                cond.FldName = "KEYDATA_TYPE"
                cond.FldDataType = FieldDataType.FldString
                cond.FldValue = strType
                cond.CompareOp = CompareOp.Equal
                cond.LogicOp = LogicOp.And
                conds.Add(cond)
            End If
            If strName <> "" Then
                cond = New ConditionItem
                cond.FldName = "KEYDATA_NAME"
                cond.FldDataType = FieldDataType.FldString
                cond.FldValue = strName
                cond.CompareOp = CompareOp.Like
                cond.LogicOp = LogicOp.And
                conds.Add(cond)
            End If
            ds = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
        Catch ex As Exception
            Dim strMtd As String

            strMtd = "public Get_KEYDATA(sysParams,strType) as DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Lists the key types: it passes no conditions, selects only the KEYDATA_TYPE column and adds
    ''' a group by KEYDATA_TYPE clause, so each type appears in one row. Returns Nothing on error.
    ''' </summary>
    Public Function Get_KEYDATA(ByVal sysParams As String()) As DataSet
        Dim ds As DataSet = Nothing

        Try

            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem
            ds = AppDB.QueryData(sysParams, conds, mTable, "KEYDATA_TYPE", "group by KEYDATA_TYPE", "")
        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Function Get_KEYDATA(ByVal sysParams As String()) As DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns KEYDATA_VALUE of the first row whose KEYDATA_ID equals strID, or an empty string
    ''' when no row matches. Unlike Get_KEYDATA, it logs an error and then throws it again to the
    ''' caller.
    ''' </summary>
    Public Function Get_KEYDATA_VALUE(ByVal sysParams As String(), ByVal strID As String) As String
        Dim ds As DataSet = Nothing
        Dim strValue As String = ""

        Try

            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            cond.FldName = "KEYDATA_ID"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = strID
            cond.CompareOp = CompareOp.Equal
            cond.LogicOp = LogicOp.And
            conds.Add(cond)

            ds = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
            If ds.Tables(0).Rows.Count > 0 Then
                strValue = ds.Tables(0).Rows(0)("KEYDATA_VALUE").ToString
            End If

        Catch ex As Exception
            Dim strMtd As String

            strMtd = "public Get_KEYDATA(sysParams,strType) as DataSet"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
            Throw ex
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' There is no Try block here, so a failing insert reaches the caller. modifyKeyData logs the
    ''' error and then rethrows it.
    ''' </summary>
    Public Function AddKeyData(ByVal sysParams As String(), ByVal KEYDATA_NAME As String, ByVal KEYDATA_VALUE As String, ByVal KEYDATA_TYPE As String, ByVal KEYDATA_F_PARAMS As String, ByVal KEYDATA_F_NAME As String, ByVal KEYDATA_F_FIELD As String, ByVal KEYDATA_F_TYPE As String, ByVal KEYDATA_F_RELATION As String, ByVal KEYDATA_F_VALUE As String, ByVal KEYDATA_D_TYPE As String, ByVal KEYDATA_D_TABLE As String, ByVal KEYDATA_D_NAME As String, ByVal KEYDATA_D_VALUE As String, ByVal KEYDATA_D_SQL As String) As DataSet
        ' Upper bound 13 gives fourteen slots, one for each column except KEYDATA_ID. Each slot
        ' holds the column name, the 〓 separator and the value, which is the format AppDB.AddNew
        ' receives here.
        Dim strFlds(13) As String
        strFlds(0) = "KEYDATA_NAME〓" & KEYDATA_NAME
        strFlds(1) = "KEYDATA_VALUE〓" & KEYDATA_VALUE
        strFlds(2) = "KEYDATA_TYPE〓" & KEYDATA_TYPE
        strFlds(3) = "KEYDATA_F_PARAMS〓" & KEYDATA_F_PARAMS
        strFlds(4) = "KEYDATA_F_NAME〓" & KEYDATA_F_NAME
        strFlds(5) = "KEYDATA_F_FIELD〓" & KEYDATA_F_FIELD
        strFlds(6) = "KEYDATA_F_TYPE〓" & KEYDATA_F_TYPE
        strFlds(7) = "KEYDATA_F_RELATION〓" & KEYDATA_F_RELATION
        strFlds(8) = "KEYDATA_F_VALUE〓" & KEYDATA_F_VALUE
        strFlds(9) = "KEYDATA_D_TYPE〓" & KEYDATA_D_TYPE
        strFlds(10) = "KEYDATA_D_TABLE〓" & KEYDATA_D_TABLE
        strFlds(11) = "KEYDATA_D_NAME〓" & KEYDATA_D_NAME
        strFlds(12) = "KEYDATA_D_VALUE〓" & KEYDATA_D_VALUE
        strFlds(13) = "KEYDATA_D_SQL〓" & KEYDATA_D_SQL
        Return AppDB.AddNew(sysParams, "TWFE_KEYDATA", "KEYDATA_ID", strFlds, True, Nothing)
    End Function
    ''' <summary>
    ''' Overwrites all fourteen columns of the row with this KEYDATA_ID. Every argument must
    ''' therefore carry the value to keep, not only the changed ones. Errors are logged and then
    ''' rethrown, so the caller learns that the update failed.
    ''' </summary>
    Public Sub modifyKeyData(ByVal sysParams As String(), ByVal KEYDATA_ID As String, ByVal KEYDATA_NAME As String, ByVal KEYDATA_VALUE As String, ByVal KEYDATA_TYPE As String, ByVal KEYDATA_F_PARAMS As String, ByVal KEYDATA_F_NAME As String, ByVal KEYDATA_F_FIELD As String, ByVal KEYDATA_F_TYPE As String, ByVal KEYDATA_F_RELATION As String, ByVal KEYDATA_F_VALUE As String, ByVal KEYDATA_D_TYPE As String, ByVal KEYDATA_D_TABLE As String, ByVal KEYDATA_D_NAME As String, ByVal KEYDATA_D_VALUE As String, ByVal KEYDATA_D_SQL As String)
        Try
            ' Holds the same fourteen name〓value entries as AddKeyData, in the same order.
            ' KEYDATA_ID is not among them, so the key only locates the row and is never
            ' rewritten.
            Dim strFlds(13) As String
            strFlds(0) = "KEYDATA_NAME〓" & KEYDATA_NAME
            strFlds(1) = "KEYDATA_VALUE〓" & KEYDATA_VALUE
            strFlds(2) = "KEYDATA_TYPE〓" & KEYDATA_TYPE
            strFlds(3) = "KEYDATA_F_PARAMS〓" & KEYDATA_F_PARAMS
            strFlds(4) = "KEYDATA_F_NAME〓" & KEYDATA_F_NAME
            strFlds(5) = "KEYDATA_F_FIELD〓" & KEYDATA_F_FIELD
            strFlds(6) = "KEYDATA_F_TYPE〓" & KEYDATA_F_TYPE
            strFlds(7) = "KEYDATA_F_RELATION〓" & KEYDATA_F_RELATION
            strFlds(8) = "KEYDATA_F_VALUE〓" & KEYDATA_F_VALUE
            strFlds(9) = "KEYDATA_D_TYPE〓" & KEYDATA_D_TYPE
            strFlds(10) = "KEYDATA_D_TABLE〓" & KEYDATA_D_TABLE
            strFlds(11) = "KEYDATA_D_NAME〓" & KEYDATA_D_NAME
            strFlds(12) = "KEYDATA_D_VALUE〓" & KEYDATA_D_VALUE
            strFlds(13) = "KEYDATA_D_SQL〓" & KEYDATA_D_SQL
            AppDB.UpdateData(sysParams, "TWFE_KEYDATA", "KEYDATA_ID", KEYDATA_ID, False, strFlds, Nothing)
        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Sub modifyKeyData(ByVal sysParams As String(), ByVal KEYDATA_ID As String, ...)"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
            ' A plain Throw rethrows the caught exception with its original stack trace after it
            ' has been logged.
            Throw
        End Try

    End Sub
    '获取值
    Public Function Get_KEYDATA_ID(ByVal sysParams As String(), ByVal KEYDATA_NAME As String, Optional ByVal KEYDATA_ID As String = "") As String
        Dim strID As String = ""
        Try

            Dim conds As New ConditionCollection
            Dim cond As New ConditionItem

            cond.FldName = "KEYDATA_NAME"
            cond.FldDataType = FieldDataType.FldString
            cond.FldValue = KEYDATA_NAME
            cond.CompareOp = CompareOp.Equal
            cond.LogicOp = LogicOp.And
            conds.Add(cond)

            If KEYDATA_ID <> "" Then
                cond = New ConditionItem
                cond.FldName = "KEYDATA_ID"
                cond.FldDataType = FieldDataType.FldString
                cond.FldValue = KEYDATA_ID
                cond.CompareOp = CompareOp.Like
                cond.LogicOp = LogicOp.And
                conds.Add(cond)
            End If
            Dim ds As DataSet = AppDB.QueryData(sysParams, conds, mTable, "*", "", "")
            If ds.Tables(0).Rows.Count > 0 Then
                strID = ds.Tables(0).Rows(0)("KEYDATA_ID").ToString
            End If

        Catch ex As Exception
            Dim strMtd As String

            strMtd = "Public Function Get_KEYDATA_NAME(ByVal sysParams As String(), ByVal KEYDATA_NAME As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, strMtd, Nothing)
        End Try

        Return strID
    End Function
End Class
