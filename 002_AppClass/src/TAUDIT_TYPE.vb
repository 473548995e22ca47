''' <summary>
''' Reads the TAUDIT_TYPE table through DBCommon.DBase with a single query that returns only rows
''' whose AUDIT_TYPE_ACTIVE is "Y", so inactive types never appear. Errors go to the base class
''' handler with a fixed signature text and are then rethrown to the caller.
''' </summary>
Public Class TAUDIT_TYPE
    Inherits DBCommon.DBase

    Public Sub New()
        MyBase.new("TAUDIT_TYPE")
    End Sub
    Public Function Get_TAUDIT_TYPE(ByVal sysParams As String()) As DataSet
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection
            Dim aci As New DBCommon.ConditionItem

            Dim item1 As New DBCommon.ConditionItem
            With item1
                .FldName = "AUDIT_TYPE_ACTIVE"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = "Y"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item1)


            Return MyBase.Search(sysParams, acs)

        Catch ex As Exception
            Me.PreHandleBllException(sysParams, Me, "Public Function Get_TAUDIT_TYPE(ByVal sysParams As String()) As DataSet", ex)
            Throw ex
        End Try
    End Function
End Class
