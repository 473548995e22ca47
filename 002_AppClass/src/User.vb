Imports DBCommon

''' <summary>
''' Passwords are stored as the MD5 hash produced by strMD5. Every check hashes the supplied text
''' the same way and compares strings, so stored and checked values must both come through strMD5.
''' </summary>
Public Class User
    Inherits DBase

    Public Sub New()
        MyBase.New("TUSER")
        m_TableName = "TUSER"
    End Sub

    ''' <summary>
    ''' Runs before the inherited insert: the first row's USER_PWD is replaced by its trimmed MD5
    ''' hash, then the base AddBefore continues. Only row 0 is hashed; any further rows reach the
    ''' base unchanged, and an empty table skips hashing.
    ''' </summary>
    Protected Overrides Sub AddBefore(ByVal sysParams() As String, ByVal ds As System.Data.DataSet)
        If ds.Tables(0).Rows.Count > 0 Then
            ds.Tables(0).Rows(0).BeginEdit()
            ds.Tables(0).Rows(0)("USER_PWD") = strMD5(ds.Tables(0).Rows(0)("USER_PWD").ToString.Trim)
            ds.Tables(0).Rows(0).EndEdit()
        End If
        MyBase.AddBefore(sysParams, ds)
    End Sub

    ''' <summary>
    ''' Hashes the first row's password as AddBefore does and calls the inherited Add. It returns
    ''' False whatever Add did, and any exception from Add propagates to the caller.
    ''' </summary>
    Public Function AddTest(ByVal sysParams() As String, ByVal ds As System.Data.DataSet) As Boolean
        If ds.Tables(0).Rows.Count > 0 Then
            ds.Tables(0).Rows(0).BeginEdit()
            ds.Tables(0).Rows(0)("USER_PWD") = strMD5(ds.Tables(0).Rows(0)("USER_PWD").ToString.Trim)
            ds.Tables(0).Rows(0).EndEdit()
        End If
        MyBase.Add(sysParams, ds)
        Return False
    End Function

    ''' <summary>
    ''' Calls FormsAuthentication.HashPasswordForStoringInConfigFile with "MD5", which returns the
    ''' hash as a hexadecimal string. Surrounding spaces are trimmed first, so " abc " and "abc"
    ''' hash alike.
    ''' </summary>
    Private Function strMD5(ByVal pwd As String) As String
        Return System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(pwd.Trim, "MD5")
    End Function

    ''' <summary>
    ''' Looks the user up by key USER_ID and returns True only when a row exists and its trimmed
    ''' USER_PWD equals the hash of pwd. An unknown id and a wrong password both return False.
    ''' </summary>
    Public Function checkPWD(ByVal sysParams() As String, _
                                    ByVal userid As String, _
                                    ByVal pwd As String) As Boolean
        Try
            Dim field As Field
            Dim fieldC As New FieldCollection
            field = New Field
            field.FldName = "USER_ID"
            field.FldDataType = FieldDataType.FldString
            field.FldValue = userid
            fieldC.Add(field)
            Dim ds As DataSet = getItemByKey(sysParams, fieldC)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim checkstr As String = strMD5(pwd)
                If ds.Tables(0).Rows(0)("USER_PWD").ToString.Trim = checkstr Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public bool checkPWD(string[] sysParams, string userid, string pwd)", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Searches by USER_CODE and returns the first row's USER_ID when the password hash matches,
    ''' otherwise "".
    ''' </summary>
    Public Function checkPWD_UserCode(ByVal sysParams() As String, _
                                        ByVal usercode As String, _
                                        ByVal pwd As String, Optional ByRef Site As String = "", Optional ByRef HS As String = "") As String
        Dim result As String = ""
        Try
            Dim collect As New ConditionCollection
            Dim item As ConditionItem
            item = New ConditionItem
            item.FldName = "USER_CODE"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = usercode
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            Dim ds As DataSet = Search(sysParams, collect)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim checkstr As String = strMD5(pwd)
                If ds.Tables(0).Rows(0)("USER_PWD").ToString.Trim = checkstr Then
                    result = ds.Tables(0).Rows(0)("USER_ID").ToString
                End If
                ' Site and HS are filled from the first row whenever the code is found, even if
                ' the password did not match. When no row is found, they keep whatever values the
                ' caller passed in.
                Site = ds.Tables(0).Rows(0)("USER_SITE").ToString.Trim
                HS = ds.Tables(0).Rows(0)("USER_HS_SYSTEM").ToString.Trim
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public bool checkPWD(string[] sysParams, string userid, string pwd)", ex)
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Replaces the password only after the old one verifies against the stored hash, then writes
    ''' the row back with the inherited Update.
    ''' </summary>
    Public Sub ModifyPWD(ByVal sysParams() As String, _
                                    ByVal userid As String, _
                                    ByVal oldpwd As String, _
                                    ByVal newpwd As String)
        Try
            Dim field As Field
            Dim fieldC As New FieldCollection
            field = New Field
            field.FldName = "USER_ID"
            field.FldDataType = FieldDataType.FldString
            field.FldValue = userid
            fieldC.Add(field)
            Dim ds As DataSet = getItemByKey(sysParams, fieldC)
            If ds.Tables(0).Rows.Count > 0 Then

                Dim checkstr As String = strMD5(oldpwd.Trim)
                If ds.Tables(0).Rows(0)("USER_PWD").ToString.Trim = checkstr Then
                    Dim cpwd As String = strMD5(newpwd)
                    ds.Tables(0).Rows(0).BeginEdit()
                    ds.Tables(0).Rows(0)("USER_PWD") = cpwd
                    ds.Tables(0).Rows(0).EndEdit()
                    Update(sysParams, ds)
                Else
                    ' The same message code is thrown for a wrong old password and, below, for an
                    ' unknown user id, so callers cannot tell the two cases apart by the code.
                    Throw New ACException(sysParams, "01.002.00003")
                End If
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public bool SetPrivilege(string[] sysParams, DataSet ds)", ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns only users whose USER_ACTIVE is "Y", with no other filter.
    ''' </summary>
    Public Function Get_USER(ByVal sysParams As String()) As DataSet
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
            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_USER(ByVal sysParams As String()) As DataSet", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Both filters use the In operator, and each argument is passed unchanged to search, which
    ''' decides how an In value is read. Each filter is skipped when empty; with both empty, no
    ''' condition is added, so inactive users are returned too, unlike the one-argument overload.
    ''' </summary>
    Public Function Get_USER(ByVal sysParams As String(), ByVal USER_ID As String, ByVal USER_HEADSHIP As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            If USER_ID <> "" Then
                item = New ConditionItem
                item.FldName = "USER_ID"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = USER_ID
                item.CompareOp = CompareOp.In
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If
            If USER_HEADSHIP <> "" Then
                item = New ConditionItem
                item.FldName = "USER_HEADSHIP"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = USER_HEADSHIP
                item.CompareOp = CompareOp.In
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If
            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_USER(ByVal sysParams As String(), ByVal USER_ID As String, ByVal USER_HEADSHIP As String) As DataSet", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the USER_ID of the first row with this USER_CODE, or "" when none matches. There is
    ''' no try block here, so search errors reach the caller directly.
    ''' </summary>
    Public Function get_UserID(ByVal sysParams() As String, ByVal USER_CODE As String) As String
        Dim result As String = ""
        Dim myCol As New ConditionCollection

        Dim myItem As New ConditionItem
        myItem.FldName = "USER_CODE"
        myItem.FldDataType = FieldDataType.FldString
        myItem.FldValue = USER_CODE
        myItem.CompareOp = CompareOp.Equal
        myItem.LogicOp = LogicOp.And

        myCol.Add(myItem)

        Dim ds As DataSet = search(sysParams, myCol)
        If ds.Tables(0).Rows.Count > 0 Then
            Dim dr As DataRow
            dr = ds.Tables(0).Rows(0)
            result = dr("USER_ID").ToString
        End If
        Return result
    End Function

End Class
