''' <summary>
''' Shared constants: a time format pattern, two separator values and the root user ID. The private
''' constructor prevents instances.
''' </summary>
Public NotInheritable Class SysConst

    Public Const TIME_FORMAT As String = "HH:mm:ss"
    Public Const SPLIT_CHAR As Char = "▓"c
    Public Const SPLIT_CHAR_SHORT_LINE As String = "-"
    Public Const ROOT_USER_ID As String = "ADMIN"
    Private Sub New()

    End Sub
End Class
