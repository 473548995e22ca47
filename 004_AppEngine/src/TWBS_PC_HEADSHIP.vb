' Reads manager settings from TWBS_PC_HEADSHIP, whose columns carry a B prefix. One overload
' returns the rows for a process-content id, and another narrows them to one headship id.
' Get_PC_THEADSHIP_LIST joins the headship ids of the matching rows into one delimited string.
' Each method logs exceptions through ApplicationLog and returns Nothing or an empty string
' instead of throwing.
Option Strict On

Imports DBBase

''' <summary>
''' 提供給WBS元件使用
''' </summary>
Public Class TWBS_PC_HEADSHIP
    Dim mTable As String = "TWBS_PC_HEADSHIP"
    ''' <summary>
    ''' 取得經辦設定資料
    ''' </summary>
    Public Function Get_PC_THEADSHIP(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String) As DataSet
        Dim dtM As DataSet = Nothing
        Try
            Dim ccM As New ConditionCollection
            Dim ciM As New ConditionItem
            ' An empty id adds no condition, so the query runs with an empty condition collection
            ' and is not narrowed to any process content.
            If PC_HEADSHIP_PC_ID <> "" Then
                ciM = New ConditionItem
                ciM.FldName = "BPC_HEADSHIP_PC_ID"
                ciM.FldDataType = FieldDataType.FldString
                ciM.FldValue = PC_HEADSHIP_PC_ID
                ciM.CompareOp = CompareOp.Equal
                ciM.LogicOp = LogicOp.And
                ccM.Add(ciM)
            End If


            dtM = AppDB.QueryData(sysParams, ccM, mTable, "*", "", "")

        Catch ex As Exception
            Dim strErrMsg As String = " Public Function Get_PC_THEADSHIP(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String) As DataSet"
            Call ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)
        End Try
        Return dtM
    End Function
    ''' <summary>
    ''' 取得經辦設定資料
    ''' </summary>
    Public Function Get_PC_THEADSHIP_LIST(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String) As String
        ' Returned as "" when nothing matches or the query throws.
        Dim strList As String = ""
        Dim dtM As DataSet = Nothing
        Try

            Dim ccM As New ConditionCollection
            Dim ciM As New ConditionItem

            ' As in the overload above, an empty id leaves the query without a filter.
            If PC_HEADSHIP_PC_ID <> "" Then
                ciM = New ConditionItem
                ciM.FldName = "BPC_HEADSHIP_PC_ID"
                ciM.FldDataType = FieldDataType.FldString
                ciM.FldValue = PC_HEADSHIP_PC_ID
                ciM.CompareOp = CompareOp.Equal
                ciM.LogicOp = LogicOp.And
                ccM.Add(ciM)
            End If

            dtM = AppDB.QueryData(sysParams, ccM, mTable, "*", "", "")
            If dtM.Tables(0).Rows.Count > 0 Then
                Dim dmM As DataRow = dtM.Tables(0).Rows(0)
                ' Each id is followed by "▓", including the last one: ids H1 and H2 give "H1▓H2▓",
                ' so callers splitting on "▓" get a trailing empty item.
                For Each dmM In dtM.Tables(0).Rows
                    strList &= dmM.Item("BPC_HEADSHIP_HS_ID").ToString & "▓"
                Next
            End If

        Catch ex As Exception
            Dim strErrMsg As String = "  Public Function Get_PC_THEADSHIP_LIST(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String) As String"
            Call ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)
        End Try
        Return strList
    End Function
    ''' <summary>
    ''' 取得經辦設定資料
    ''' </summary>
    Public Function Get_PC_THEADSHIP(ByVal sysParams() As String, ByVal PC_HEADSHIP_PC_ID As String, ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        Dim dtM As DataSet = Nothing
        Try
            Dim ccM As New ConditionCollection
            Dim ciM As New ConditionItem
            ' Both conditions are added even when an argument is empty, so an empty id is compared
            ' as an empty string rather than skipped.
            ciM = New ConditionItem
            ciM.FldName = "BPC_HEADSHIP_PC_ID"
            ciM.FldDataType = FieldDataType.FldString
            ciM.FldValue = PC_HEADSHIP_PC_ID
            ciM.CompareOp = CompareOp.Equal
            ciM.LogicOp = LogicOp.And
            ccM.Add(ciM)
            ciM = New ConditionItem
            ciM.FldName = "BPC_HEADSHIP_HS_ID"
            ciM.FldDataType = FieldDataType.FldString
            ciM.FldValue = PC_HEADSHIP_HS_ID
            ciM.CompareOp = CompareOp.Equal
            ciM.LogicOp = LogicOp.And
            ccM.Add(ciM)

            ' Since both conditions use And, a row must match the process-content id and the
            ' headship id together.
            dtM = AppDB.QueryData(sysParams, ccM, mTable, "*", "", "")

        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()"

            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)
        End Try
        Return dtM
    End Function


End Class
