Imports DBBase
Imports Microsoft.VisualBasic
Imports System.Web.Security

Public Class TUSER

    Private mTable As String = "TUSER"

    ''' <summary>
    ''' Checks a login by user code. It returns the row's USER_ID when the MD5 hash of the trimmed
    ''' password equals the trimmed USER_PWD, and "" otherwise. Site and HS are ByRef outputs.
    ''' </summary>
    Public Function checkPWD_UserCode(ByVal sysParams As String(), ByVal usercode As String, ByVal pwd As String, Optional ByRef Site As String = "", Optional ByRef HS As String = "") As String
        Dim result As String = ""
        Try
            Dim mConds As New ConditionCollection
            Dim mCondItem As New ConditionItem

            mCondItem.FldName = "USER_CODE"
            mCondItem.FldDataType = FieldDataType.FldString
            mCondItem.FldValue = usercode
            mCondItem.CompareOp = CompareOp.Equal
            mCondItem.LogicOp = LogicOp.And
            mConds.Add(mCondItem)

            Dim ds As DataSet = AppDB.QueryData(sysParams, mConds, mTable, "", "", "")

            ' Only the first matching row is used. When no row matches, the result stays "" and
            ' Site and HS keep the values the caller passed in.
            If ds.Tables(0).Rows.Count > 0 Then
                ' HashPasswordForStoringInConfigFile returns the hash as uppercase hex, so the
                ' stored USER_PWD must be in that same form to match.
                Dim encryptStr As String = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(pwd.Trim, "MD5")
                If ds.Tables(0).Rows(0)("USER_PWD").ToString.Trim = encryptStr Then
                    result = ds.Tables(0).Rows(0)("USER_ID").ToString
                End If
                ' Site and HS are set whenever the user code exists, even when the password is
                ' wrong. Callers must therefore test the returned ID, not these outputs.
                Site = ds.Tables(0).Rows(0)("USER_SITE").ToString.Trim
                HS = ds.Tables(0).Rows(0)("USER_HS_SYSTEM").ToString.Trim
            End If

        Catch ex As Exception
            Dim functionName As String = "public bool checkPWD(string[] sysParams, string userid, string pwd)"
            ApplicationLog.WriteToFile(sysParams, ex, functionName, Nothing)
        End Try
        Return result
    End Function

End Class
