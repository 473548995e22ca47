Imports DBCommon

''' <summary>
''' Queries the VWEF_USER_INFO source: one method lists active users by optional filters, and the
''' other maps an e-mail address to a user name.
''' </summary>
Public Class V_User_Info
    Inherits DBase

    Public Sub New()
        MyBase.New("VWEF_USER_INFO")
    End Sub

    ''' <summary>
    ''' Always restricts to USER_ACTIVE = "Y". Department, role and user id each add an equality
    ''' condition only when non-empty, and all conditions are ANDed. For example, DEPARTMENT_ID "D1"
    ''' with the other two empty returns the active users of D1 in any role.
    ''' </summary>
    Public Function Get_User(ByVal sysParams As String(), ByVal DEPARTMENT_ID As String, ByVal ROLE_ID As String, ByVal strUserID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem
            item.FldName = "USER_ACTIVE"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = "Y"
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            If DEPARTMENT_ID <> "" Then
                item = New ConditionItem
                item.FldName = "DEPARTMENT_ID"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = DEPARTMENT_ID
                item.CompareOp = CompareOp.Equal
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If

            If ROLE_ID <> "" Then
                item = New ConditionItem
                item.FldName = "ROLE_ID"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = ROLE_ID
                item.CompareOp = CompareOp.Equal
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If
            If strUserID <> "" Then
                item = New ConditionItem
                item.FldName = "USER_ID"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = strUserID
                item.CompareOp = CompareOp.Equal
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If
            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_User(ByVal sysParams As String(), ByVal DEPARTMENT_ID As String, ByVal ROLE_ID As String) As DataSet", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the USER_NAME of the first active user whose USER_EMAIL equals the argument, or ""
    ''' when none matches. If several active users share the address, only the first row returned by
    ''' search is used.
    ''' </summary>
    Public Function getUserFEmail(ByVal sysParams() As String, ByVal USER_EMAIL As String) As String
        Dim tempPhone As String = ""
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem
            item = New ConditionItem
            item.FldName = "USER_EMAIL"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = USER_EMAIL
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)

            item = New ConditionItem
            item.FldName = "USER_ACTIVE"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = "Y"
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            ' Both conditions are ANDed, so an inactive user with the same e-mail is not returned.
            Dim ds As DataSet = search(sysParams, collect)
            If ds.Tables(0).Rows.Count > 0 Then
                tempPhone = ds.Tables(0).Rows(0).Item("USER_NAME").ToString
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Shared Function getUserFEmail", ex)
            Throw ex             'DL端能 try 住
        End Try
        Return tempPhone
    End Function
End Class
