''' <summary>
''' Queries the VWEF_P_CONTENT view through DBCommon.DBase. Get_P_CONTENT lists one process's
''' content rows in PROCESS_C_INDEX order, and Get_PC_Content fetches rows by content id. Each call
''' runs Initialize with sysParams, builds AND-joined conditions that include PROCESS_C_FLAG = 0,
''' and on error passes the exception to the base class handler before rethrowing it.
''' </summary>
Public Class VWEF_P_CONTENT
    Inherits DBCommon.DBase

    Public Sub New()
        MyBase.new("VWEF_P_CONTENT")
    End Sub
    ''' <summary>
    ''' Four conditions are joined by AND, and all of them are always added; PROCESS_C_STATUS and
    ''' PROCESS_STATUS are compared with an empty value rather than left out.
    ''' </summary>
    Public Function Get_P_CONTENT(ByVal sysParams As String(), ByVal ProcessID As String) As DataSet
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection

            Dim item As New DBCommon.ConditionItem
            item = New DBCommon.ConditionItem()
            With item
                .FldName = "PRECESS_C_PRECESS_ID"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = ProcessID
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)

            item = New DBCommon.ConditionItem()
            With item
                .FldName = "PROCESS_C_STATUS"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = ""
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)

            item = New DBCommon.ConditionItem()
            With item
                .FldName = "PROCESS_C_FLAG"
                ' Here the flag is compared as a number, while Get_PC_Content compares the same
                ' column as the string "0".
                .FldDataType = DBCommon.FieldDataType.FldNumber
                .FldValue = "0"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)
            item = New DBCommon.ConditionItem()
            With item
                .FldName = "PROCESS_STATUS"
                .FldDataType = DBCommon.FieldDataType.FldNumber
                .FldValue = ""
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)
            ' The trailing argument adds an order by PROCESS_C_INDEX clause, so the rows come back
            ' in step index order.
            Return MyBase.Search(sysParams, acs, "*", "", "order by PROCESS_C_INDEX")

        Catch ex As Exception
            Me.PreHandleBllException(sysParams, Me, "Public Function Get_P_CONTENT(ByVal sysParams As String(), ByVal FormID As String) As DataSet", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Matches the given PRECESS_C_ID among rows whose flag is "0"; an empty id is still added as a
    ''' condition, not dropped.
    ''' </summary>
    Public Function Get_PC_Content(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As DataSet
        Dim content As String = ""
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection

            Dim item As New DBCommon.ConditionItem
            With item
                .FldName = "PROCESS_C_FLAG"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = "0"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)
            item = New DBCommon.ConditionItem()
            With item
                .FldName = "PRECESS_C_ID"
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
