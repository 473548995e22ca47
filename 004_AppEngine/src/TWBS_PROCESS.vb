' Reads the BPROCESS_CONTENT text of one TWBS_PROCESS row selected by BPROCESS_ID. It returns an
' empty string when no row matches or the query throws; the exception is logged, not rethrown.
Option Strict On

Imports DBBase

''' <summary>
''' 提供給WBS元件使用
''' </summary>
Public Class TWBS_PROCESS
    Dim mTable As String = "TWBS_PROCESS"

    ''' <summary>
    ''' 取得表單設計
    ''' </summary>
    ''' <param name="PROCESS_ID">文件主鍵</param>
    Public Function Get_SvgContent(ByVal sysParams() As String, ByVal PROCESS_ID As String) As String
        Dim dt As DataSet = Nothing
        Dim strContent As String = ""
        Try

            Dim cc As New ConditionCollection
            Dim ci As New ConditionItem

            ci.FldName = "BPROCESS_ID"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = PROCESS_ID
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ' Every column is requested, though only BPROCESS_CONTENT is used.
            dt = AppDB.QueryData(sysParams, cc, mTable, "*", "", "")
            ' Only the first matching row is read; if several rows share the id, the rest are
            ' ignored.
            If dt.Tables(0).Rows.Count > 0 Then
                strContent = dt.Tables(0).Rows(0).Item("BPROCESS_CONTENT").ToString
            End If
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_ProcessContent(ByVal sysParams As String(), ByVal PROCESS_ID As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)

        End Try
        Return strContent
    End Function

End Class
