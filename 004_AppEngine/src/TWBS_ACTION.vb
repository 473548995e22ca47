' Looks up one row of TWBS_ACTION by process-content id and action name. It passes back the row's
' name, its action and, when the mail flag is set, its mail content, all through the ByRef
' arguments. The Boolean return is True on every path, including after a logged exception.
Option Strict On
Imports DBBase

''' <summary>
''' 提供給WBS元件使用
''' </summary>
Public Class TWBS_ACTION

    Dim mTable As String = "TWBS_ACTION"

    ''' <summary>
    ''' 取得動作
    ''' </summary>
    Public Function Get_TWFE_ACTIONValue(ByVal sysParams() As String, ByVal ACTION_PC_ID As String, _
                     ByRef booResult As String, ByRef booAction As String, ByRef MailContent As String) As Boolean
        Dim booRunning As Boolean = True


        Try

            Dim dtAction As DataSet
            Dim ccA As New ConditionCollection
            Dim ciA As New ConditionItem
            ' The id is matched with Like, while the name condition below uses Equal.
            ciA.FldName = "BACTION_PC_ID"
            ciA.FldDataType = FieldDataType.FldString
            ciA.FldValue = ACTION_PC_ID
            ciA.CompareOp = CompareOp.Like
            ciA.LogicOp = LogicOp.And
            ccA.Add(ciA)

            ciA = New ConditionItem
            ciA.FldName = "BACTION_NAME"
            ciA.FldDataType = FieldDataType.FldString
            ciA.FldValue = booResult
            ciA.CompareOp = CompareOp.Equal
            ciA.LogicOp = LogicOp.And
            ccA.Add(ciA)

            dtAction = AppDB.QueryData(sysParams, ccA, mTable, "*", "", "")
            ' Only the first matching row is read; with no match, all three ByRef arguments keep
            ' the values the caller passed in.
            If dtAction.Tables(0).Rows.Count > 0 Then
                booResult = dtAction.Tables(0).Rows(0).Item("BACTION_NAME").ToString
                booAction = dtAction.Tables(0).Rows(0).Item("BACTION_ACTION").ToString
                ' The flag must convert to exactly the string "True"; otherwise MailContent is
                ' left untouched.
                If dtAction.Tables(0).Rows(0).Item("BACTION_MAIL_TRUE").ToString = "True" Then
                    MailContent = dtAction.Tables(0).Rows(0).Item("BACTION_MAIL_CONTENT").ToString
                End If
            End If
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_TWFE_ACTIONValue(ByVal sysParams As String(), ByVal ACTION_PC_ID As String, ByRef booResult As String, ByRef booAction As String, ByRef MailContent As String) As Boolean"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)

        End Try
        Return booRunning
    End Function

End Class
