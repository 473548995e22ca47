''' <summary>
''' Reads the VWFE_BP_CONTENT view through DBCommon.DBase. Its one query returns the rows whose
''' BPRECESS_C_ID equals the given id and whose BPROCESS_C_FLAG is "0". Errors go to the base class
''' handler and are then rethrown.
''' </summary>
Public Class V_BP_CONTENT
    Inherits DBCommon.DBase

    Public Sub New()
        MyBase.new("VWFE_BP_CONTENT")
    End Sub
    ''' <summary>
    ''' The id condition is always added, so an empty id is matched as a value rather than ignored,
    ''' and both conditions must hold.
    ''' </summary>
    Public Function Get_PC_Content(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As DataSet
        Dim content As String = ""
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection

            Dim item As New DBCommon.ConditionItem
            With item
                .FldName = "BPROCESS_C_FLAG"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = "0"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)
            item = New DBCommon.ConditionItem()
            With item
                .FldName = "BPRECESS_C_ID"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = PRECESS_C_ID
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)
            Return MyBase.Search(sysParams, acs)
        Catch ex As Exception
            Me.PreHandleBllException(sysParams, Me, "Public Function Get_PC_Content(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function

End Class
