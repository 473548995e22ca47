''' <summary>
''' Holds one process-wide integer counter, g_AppCount, starting at zero.
''' </summary>
Module Modbas
    Public g_AppCount As Integer = 0
End Module
