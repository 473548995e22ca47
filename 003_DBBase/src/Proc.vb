' Runs a stored procedure or a block of SQL text against the database whose connection string sits
' at index 2 of sysParams. Both functions choose the provider the same way: a string containing
' "Provider" goes through OleDb, and any other string goes through SqlClient. Each call opens its
' own connection and closes it in a Finally block. Errors propagate to the caller, so a normal
' return always yields True.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.oledb        '引用命名空同
Imports System.Collections
Imports System.Text.RegularExpressions
Public Class Proc
    Public Shared Function SqlProc1(ByVal sysParams() As String, ByVal ProcName As String) As Boolean

        Dim strConnection As String
        strConnection = sysParams(2)
        Dim ReturnValue As Boolean
        ReturnValue = False


        ' The match is case-sensitive, so a string with a lowercase "provider" falls to the
        ' SqlClient branch.
        If (strConnection.IndexOf("Provider") >= 0) Then
            Dim sglConnection As New OleDbConnection(strConnection)
            Try
                sglConnection.Open()
                Dim sglCommand As New OleDbCommand(ProcName, sglConnection)
                sglCommand.CommandType = CommandType.StoredProcedure
                sglCommand.ExecuteNonQuery()
                ' Set only after the command runs. If Open or ExecuteNonQuery throws, the
                ' exception leaves the method before the return.
                ReturnValue = True

            Finally
                If sglConnection.State = ConnectionState.Open Then
                    sglConnection.Close()
                End If
            End Try
        Else

            Dim sglConnection As New SqlConnection(strConnection)
            Try
                sglConnection.Open()
                Dim sglCommand As New SqlCommand(ProcName, sglConnection)
                sglCommand.CommandType = CommandType.StoredProcedure
                sglCommand.ExecuteNonQuery()
                ReturnValue = True

            Finally
                If sglConnection.State = ConnectionState.Open Then
                    sglConnection.Close()
                End If
            End Try
        End If
        Return ReturnValue
    End Function
    Public Shared Function ExcuGoSql(ByVal sysParams() As String, ByVal GoSQL As String) As Boolean

        Dim strConnection As String
        strConnection = sysParams(2)
        Dim ReturnValue As Boolean
        ReturnValue = False


        If (strConnection.IndexOf("Provider") >= 0) Then
            Dim sglConnection As New OleDbConnection(strConnection)
            Try
                sglConnection.Open()
                Dim sglCommand As New OleDbCommand()
                sglCommand.Connection = sglConnection
                ' On the OleDb path the whole text is sent as one command, without splitting out
                ' GO lines.
                sglCommand.CommandText = GoSQL
                sglCommand.CommandType = CommandType.Text
                sglCommand.ExecuteNonQuery()
                ReturnValue = True

            Finally
                If sglConnection.State = ConnectionState.Open Then
                    sglConnection.Close()
                End If
            End Try
        Else

            Dim sglConnection As New SqlConnection(strConnection)
            Try
                sglConnection.Open()
                Dim sglCommand As New SqlCommand()
                sglCommand.Connection = sglConnection

                Dim strList As New ArrayList()
                ' Multiline lets ^ and $ match at each line, so only a line holding "go" plus
                ' whitespace separates batches. ExplicitCapture stops Split from returning the
                ' groups. For example, "CREATE TABLE t(a int)\nGO\nINSERT t VALUES(1)" yields two
                ' batches.
                Dim regex As New Regex("^(\s*)go(\s*)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.ExplicitCapture Or RegexOptions.Compiled)
                strList.AddRange(regex.Split(GoSQL))

                For Each sqp As String In strList
                    sglCommand.CommandText = sqp.Trim()
                    ' Pieces that are empty after Trim, such as text before a leading GO, are
                    ' skipped. The rest run in order on the same connection.
                    If sglCommand.CommandText.Length > 0 Then
                        sglCommand.ExecuteNonQuery()
                    End If
                Next

                ReturnValue = True

            Finally
                If sglConnection.State = ConnectionState.Open Then
                    sglConnection.Close()
                End If
            End Try
        End If
        Return ReturnValue
    End Function
End Class
