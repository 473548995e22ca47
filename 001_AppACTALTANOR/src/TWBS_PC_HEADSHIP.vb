' Reads and adds rows of TWBS_PC_HEADSHIP, each of which pairs a PC ID with an HS ID, through the
' AppDB data layer. Get_PC_THEADSHIP has two overloads: one filters by PC ID alone, and the other
' filters by both IDs together. The reads log errors and return Nothing, while the add has no
' handler, so its errors reach the caller.
Imports Microsoft.VisualBasic
Imports DBBase
Imports System.Web

Public Class TWBS_PC_HEADSHIP
    Dim mTable As String = "TWBS_PC_HEADSHIP"

    Public Function Get_PC_THEADSHIP(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String) As DataSet
        Dim ds As DataSet = Nothing
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            ' An empty PC ID adds no condition, so the query runs without a filter; Nothing
            ' behaves the same way because VB compares Nothing as equal to an empty string.
            If PC_HEADSHIP_PC_ID <> "" Then
                condition = New DBCommon.ConditionItem
                condition.FldName = "BPC_HEADSHIP_PC_ID"
                condition.FldDataType = DBCommon.FieldDataType.FldString
                condition.FldValue = PC_HEADSHIP_PC_ID
                condition.CompareOp = DBCommon.CompareOp.Equal
                condition.LogicOp = DBCommon.LogicOp.And
                conditions.Add(condition)
            End If

            ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
        Catch ex As Exception
            Dim action As String = "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return ds
    End Function
    Public Function Add_PC_HEADSHIP(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String, ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        Dim ObjR
        ObjR = New System.Random
        Dim Parms(2) As String
        ' The code is the current time to the second (14 digits) followed by a random number from
        ' 100 to 998, since Next excludes its upper bound, giving 17 characters; two adds in the
        ' same second can still draw the same suffix.
        Parms(0) = "BPC_HEADSHIP_CODE" & "〓" & Format(Now, "yyyyMMddHHmmss") & ObjR.next(100, 999).ToString
        Parms(1) = "BPC_HEADSHIP_PC_ID" & "〓" & PC_HEADSHIP_PC_ID
        Parms(2) = "BPC_HEADSHIP_HS_ID" & "〓" & PC_HEADSHIP_HS_ID
        ' BPC_HEADSHIP_ID is passed to AppDB as the key column and is never set in Parms; the
        ' DataSet from AddNew is returned as is.
        Add_PC_HEADSHIP = AppDB.AddNew(sysParams, "TWBS_PC_HEADSHIP", "BPC_HEADSHIP_ID", Parms, True, Nothing)
    End Function
    Public Function Get_PC_THEADSHIP(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String, ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        Dim ds As DataSet = Nothing
        Try
            Dim conditions As New DBCommon.ConditionCollection
            Dim condition As New DBCommon.ConditionItem
            ' Both conditions are always added, even for empty IDs, so an empty argument is
            ' compared against the empty string rather than dropped.
            condition = New DBCommon.ConditionItem
            condition.FldName = "BPC_HEADSHIP_PC_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = PC_HEADSHIP_PC_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)
            condition = New DBCommon.ConditionItem
            condition.FldName = "BPC_HEADSHIP_HS_ID"
            condition.FldDataType = DBCommon.FieldDataType.FldString
            condition.FldValue = PC_HEADSHIP_HS_ID
            condition.CompareOp = DBCommon.CompareOp.Equal
            condition.LogicOp = DBCommon.LogicOp.And
            conditions.Add(condition)

            ds = AppDB.QueryData(sysParams, conditions, mTable, "*", "", "")
        Catch ex As Exception
            Dim action As String = "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()"
            ApplicationLog.WriteToFile(sysParams, ex, action, Nothing)
        End Try
        Return ds
    End Function



End Class
