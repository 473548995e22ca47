' Navigates process content in TWBS_PROCESS_CONTENT. Get_PC_Code maps a content id to its code
' and, through an optional ByRef argument, to its process id. Get_PC_UPID calls Get_PC_Code first,
' then finds the row in the given process whose BPROCESS_C_E_UP holds that code. It returns that
' row's id as a quoted, parenthesized list.
Option Strict On

Imports DBBase

''' <summary>
''' 提供給WBS元件使用
''' </summary>
Public Class TWBS_PROCESS_CONTENT

    Dim mTable As String = "TWBS_PROCESS_CONTENT"

    ''' <summary>
    ''' 取得類別編號
    ''' </summary>
    Public Function Get_PC_Code(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, _
                                Optional ByRef ProcessID As String = "") As String
        ' Returned empty when no row matches or the query throws; ProcessID is then left as
        ' passed.
        Dim strCode As String = ""
        Try
            Dim dtC As DataSet
            Dim ccC As New ConditionCollection
            Dim ciC As New ConditionItem
            ciC.FldName = "BPRECESS_C_ID"
            ciC.FldDataType = FieldDataType.FldString
            ciC.FldValue = PRECESS_C_ID
            ciC.CompareOp = CompareOp.Equal
            ciC.LogicOp = LogicOp.And
            ccC.Add(ciC)

            dtC = AppDB.QueryData(sysParams, ccC, mTable, "*", "", "")

            If dtC.Tables(0).Rows.Count > 0 Then
                strCode = dtC.Tables(0).Rows(0).Item("BPRECESS_C_CODE").ToString
                ProcessID = dtC.Tables(0).Rows(0).Item("BPRECESS_C_PRECESS_ID").ToString

            End If
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_PC_Code(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)

        End Try
        Return strCode

    End Function
    ''' <summary>
    ''' 取得上階ID
    ''' </summary>
    Public Function Get_PC_UPID(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, ByVal PRECESS_ID As String) As String
        Dim strUp As String = ""
        Try
            Dim dtC As DataSet
            Dim ccC As New ConditionCollection
            Dim ciC As New ConditionItem
            ciC.FldName = "BPROCESS_C_E_UP"
            ciC.FldDataType = FieldDataType.FldString
            ' Get_PC_Code logs its own errors and returns "" on failure or no match, so this
            ' condition then compares BPROCESS_C_E_UP with an empty string.
            ciC.FldValue = Get_PC_Code(sysParams, PRECESS_C_ID)
            ciC.CompareOp = CompareOp.Equal
            ciC.LogicOp = LogicOp.And
            ccC.Add(ciC)

            ciC = New ConditionItem
            ciC.FldName = "BPRECESS_C_PRECESS_ID"
            ciC.FldDataType = FieldDataType.FldString
            ciC.FldValue = PRECESS_ID
            ciC.CompareOp = CompareOp.Equal
            ciC.LogicOp = LogicOp.And
            ccC.Add(ciC)


            dtC = AppDB.QueryData(sysParams, ccC, mTable, "*", "", "")

            If dtC.Tables(0).Rows.Count > 0 Then
                ' Only the first matching row is added, so the list holds at most one id.
                strUp &= "'" & dtC.Tables(0).Rows(0).Item("BPRECESS_C_ID").ToString & "',"
            End If
            If strUp <> "" Then
                ' Trims the trailing comma and adds parentheses: id 15 gives "'15'," then "'15'"
                ' then "('15')". With no match, strUp stays "" and is returned as is.
                strUp = Left(strUp, strUp.Length - 1)
                strUp = "(" & strUp & ")"
            End If
        Catch ex As Exception
            Dim strErrMsg As String = "Public Function Get_PC_UPID(ByVal sysParams As String(), ByVal PRECESS_C_CODE As String) As String"
            ApplicationLog.WriteToFile(sysParams, ex, strErrMsg, Nothing)

        End Try
        Return strUp

    End Function
End Class
