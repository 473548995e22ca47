' Returns the TWFE_PCTYPE rows whose PCTYPE_FLAG is 0, using a single Search call on the
' DBCommon.DBase base class.
Imports DBCommon
Public Class Pctype
    Inherits DBCommon.DBase


    Public Sub New()
        MyBase.New("TWFE_PCTYPE")
    End Sub
    Public Function Get_Pctype(ByVal sysParams() As String) As DataSet

        Try
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem

            objConds.FldName = "PCTYPE_FLAG"
            ' Unlike the flag tests in ConditionResult, this one is typed FldNumber, though the
            ' value is still passed as the text "0".
            objConds.FldDataType = FieldDataType.FldNumber
            objConds.FldValue = "0"
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)

            Return Search(sysParams, Conds)

        Catch ex As Exception
            Dim strErr As String = "Public Function Get_Pctype(ByVal sysParams As String()) As DataSet"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try

    End Function
End Class
