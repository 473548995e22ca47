''' <summary>
''' Looks up TROLE_USER links between users and roles within one site. GetRoleByUser filters by
''' ROLEU_USER and GetUserByRole filters by ROLEU_ROLE. Both also add ROLEU_SITE equal to
''' sysParams(0), which limits results to the site carried in the first system parameter. Each
''' method initialises with sysParams and searches; on failure it calls PreHandleBllException and
''' rethrows.
''' </summary>
Public Class RoleUser
    Inherits DBCommon.DBase

    Public Sub New()
        MyBase.New("TROLE_USER")
        m_TableName = "TROLE_USER"
    End Sub
    ''' <summary>
    ''' 获得某用户所持有的role
    ''' </summary>
    ''' <param name="sysParams">数组</param>
    ''' <param name="userID">userID</param>
    ''' <returns>dataset</returns>
    Public Function GetRoleByUser(ByVal sysParams() As String, ByVal userID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem

            Con.FldName = "ROLEU_USER"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            ' The user id is added even when empty, so an empty id is matched as a value instead
            ' of dropping the filter.
            Con.FldValue = userID
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)

            Con = New DBCommon.ConditionItem

            Con.FldName = "ROLEU_SITE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            ' sysParams must hold at least one element. An empty array throws
            ' IndexOutOfRangeException here, which is handled and rethrown like any other failure.
            Con.FldValue = sysParams(0)
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public DataSet GetRoleByUser(string[] sysParams, string userID)", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 获得在同一站点拥有相同的role的用户
    ''' </summary>
    ''' <param name="sysParams">数组</param>
    ''' <param name="roleID">roleID</param>
    ''' <returns>dataset</returns>
    Public Function GetUserByRole(ByVal sysParams() As String, ByVal roleID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem

            Con.FldName = "ROLEU_ROLE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = roleID
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)

            Con = New DBCommon.ConditionItem

            Con.FldName = "ROLEU_SITE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            ' This is the same site restriction as in GetRoleByUser, so only users holding the
            ' role in the current site are asked for.
            Con.FldValue = sysParams(0)
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)

            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public DataSet GetUserByRole(string[] sysParams, string roleID)", ex)
            Throw ex
        End Try
    End Function

End Class
