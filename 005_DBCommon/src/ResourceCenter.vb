' Looks up localized error messages in a resource assembly chosen by the language code in
' sysParams(4), under the root folder in sysParams(3). ReadErrorMessage returns one message for
' one code. ReadWebErrorMessage builds a block of JavaScript variable declarations covering all 99
' codes. Both load the assembly and create a new ResourceManager on every call, and return fixed
' English texts rather than throwing when the file or a code is missing.
Imports System.IO
Imports System.Resources
Imports System.Reflection
Imports System.Text

Public NotInheritable Class ResourceCenter
    Private Sub New()

    End Sub
    ''' <summary>
    ''' sysParams(4) is the language code and sysParams(3) the root folder. A missing code is
    ''' set to "EN" in the caller's own array. For "EN" this loads ErrorMessage.EN.dll from the
    ''' _Rem subfolder and reads resources named "ErrorMessage.EN".
    ''' </summary>
    Public Shared Function ReadErrorMessage(ByVal sysParams() As String, ByVal errorCode As String) As String
        If sysParams(4) Is Nothing Then
            sysParams(4) = "EN"
        End If
        ' The file name uses the language code exactly as given, but the resource name uses it
        ' upper-cased and trimmed. So for "en", the code looks for ErrorMessage.en.dll but reads
        ' resources named "ErrorMessage.EN".
        Dim fileName As String = sysParams(3) & "\_Rem\ErrorMessage." & sysParams(4) & ".dll"
        Dim resName As String = "ErrorMessage." & sysParams(4).ToUpper().Trim()

        If Not File.Exists(fileName) Then
            Return "The error resource file is not found!"
        End If

        Dim aname As AssemblyName = AssemblyName.GetAssemblyName(fileName)
        Dim asm As Assembly = Assembly.Load(aname)
        Dim rm As New ResourceManager(resName, asm)
        Dim re As String = rm.GetString(errorCode)
        ' A missing or empty entry yields a fixed English notice instead of Nothing, so callers
        ' always receive a displayable string.
        If re Is Nothing OrElse re = "" Then
            Return "The error code is not fount!"
        End If
        Return re
    End Function

    ''' <summary>
    ''' Same lookup. It covers codes "02.001.00001" to
    ''' "02.001.00099".
    ''' </summary>
    Public Shared Function ReadWebErrorMessage(ByVal sysParams() As String) As String
        If sysParams(4) Is Nothing Then
            sysParams(4) = "EN"
        End If
        ' Unlike ReadErrorMessage, this also upper-cases and trims the language code in the file
        ' name.
        Dim fileName As String = sysParams(3) & "\_REM\ErrorMessage." & sysParams(4).ToUpper.Trim() & ".dll"
        Dim resName As String = "ErrorMessage." & sysParams(4).ToUpper.Trim()

        If Not File.Exists(fileName) Then
            ReadWebErrorMessage = "The error resource file is not found!"
            Exit Function
        End If

        Dim aname As AssemblyName = AssemblyName.GetAssemblyName(fileName)
        Dim asm As Assembly = Assembly.Load(aname)
        Dim rm As New ResourceManager(resName, asm)
        Dim dbErrCode As String = String.Empty
        Dim dgErrMsg As String = String.Empty
        Dim sb As New StringBuilder
        Dim prefix As String = "02.001."
        ' Each code is built by left-padding i to five digits. For i = 7, "000007" keeps its last
        ' five characters, giving "02.001.00007". For i = 42, "0000042" gives "02.001.00042".
        For i As Integer = 1 To 99
            dbErrCode = "00000" & i
            dbErrCode = prefix & dbErrCode.Substring(CInt(IIf((5 > dbErrCode.Length), 0, dbErrCode.Length - 5)))
            dgErrMsg = rm.GetString(dbErrCode)
            If dgErrMsg Is Nothing OrElse dgErrMsg = "" Then
                dgErrMsg = "The error code is not fount!"
            End If
            ' Each message becomes one JavaScript line named after the last five characters of the
            ' code, for example var _ERROR_00007 = '...';. Backslashes are doubled before single
            ' quotes are escaped, so the backslashes added for quotes are not doubled again.
            sb.Append("var _ERROR_" + dbErrCode.Substring(CInt(IIf((5 > dbErrCode.Length), 0, dbErrCode.Length - 5))) + " = '" + dgErrMsg.Replace("\", "\\").Replace("'", "\'") + "';" + ControlChars.Lf)
        Next
        Return sb.ToString()
    End Function

End Class
