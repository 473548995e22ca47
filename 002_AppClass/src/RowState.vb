''' <summary>
''' A TUI row's UI_ROW_STATE as the privilege screen hands it to Privilege.SetPrivilege: Hold (0, as
''' SetPrivilege leaves each row it has saved) is left alone, Edit grants the role, Del revokes it.
''' </summary>
Public Enum RowState As Integer
    Hold = 0
    Edit = 1
    Del = 2
End Enum
