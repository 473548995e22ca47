' Query classes built on DBCommon.DBase: each constructor gives the base a table or view name, and
' each public query method calls Initialize with sysParams, fills a ConditionCollection with
' ConditionItems and hands it to MyBase.Search, which returns a DataSet. THS_SYSTEM, TSite and
' VSite read system and site rows. AppBase works on UI entries keyed by UI_MID and UI_SID,
' filtered by site (sysParams(0)), active flag and UI_TYPE. Its privilege-aware queries share
' AddPrivilege, which fetches the roles of the user in sysParams(1) through RoleUser and appends
' UI_RIGHT conditions; on failure each public query method reports through PreHandleBllException
' and rethrows.
Imports DBCommon
''' <summary>
''' Reads rows from THS_SYSTEM, the name passed to the base constructor.
''' </summary>
Public Class THS_SYSTEM
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("THS_SYSTEM")

    End Sub

    ''' <summary>
    ''' An empty HSS_SITE, the default, adds no condition, so Search receives an empty collection
    ''' and returns every row; any other value becomes an HSS_SITE equality filter.
    ''' </summary>
    Public Function Get_THS_SYSTEM(ByVal sysParams As String(), Optional ByVal HSS_SITE As String = "") As DataSet
        Try
            '初始化参数，此方法是必须的
            Initialize(sysParams)
            '创建组合条件对象    
            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem
            If HSS_SITE <> "" Then
                ci = New ConditionItem
                ci.FldName = "HSS_SITE"
                ci.FldDataType = FieldDataType.FldString
                ci.FldValue = HSS_SITE
                ci.CompareOp = CompareOp.Equal
                ci.LogicOp = LogicOp.And
                cc.Add(ci)
            End If

            Return MyBase.Search(sysParams, cc)
        Catch ex As Exception
            Dim sMethodName As String = "Public Function Get_THS_SYSTEM(ByVal sysParams As String()) As DataSet"
            ' The exception goes to PreHandleBllException with this label and the sysParams, and
            ' is then rethrown, so the caller still sees the failure after it has been reported.
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function

End Class
''' <summary>
''' Reads TSITE with an empty condition collection, so every row in it is returned.
''' </summary>
Public Class TSite
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TSITE")

    End Sub

    Public Function Get_TSITE(ByVal sysParams As String()) As DataSet
        Try
            '初始化参数，此方法是必须的
            Initialize(sysParams)
            '创建组合条件对象    
            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem
            '执行查询操作
            Return MyBase.Search(sysParams, cc)
        Catch ex As Exception
            Dim sMethodName As String = "Public Function Get_TSITE(ByVal sysParams As String()) As DataSet"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function
End Class
''' <summary>
''' Reads the VWFE_SITE view with no conditions, returning all of its rows.
''' </summary>
Public Class VSite
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("VWFE_SITE")

    End Sub


    Public Function Get_VSITE(ByVal sysParams As String()) As DataSet
        Try
            Initialize(sysParams)
            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem
            Return MyBase.Search(sysParams, cc)
        Catch ex As Exception
            Dim sMethodName As String = "Public Function Get_VSITE(ByVal sysParams As String(), ByVal strType As String) As DataSet"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function
End Class
''' <summary>
''' Queries UI entries in VUI_LANG, where UI_MID and UI_SID hold dotted IDs, UI_TYPE holds a
''' one-letter kind and UI_RIGHT lists the roles that may see an entry.
''' </summary>
Public Class AppBase
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("VUI_LANG")
        ' The base receives the name through its constructor, and m_TableName is set to the same
        ' value here.
        m_TableName = "VUI_LANG"
    End Sub

    ''' <summary>
    ''' Calls the four-argument overload with hasPrivilege True, so only entries the current user's
    ''' roles may see are returned.
    ''' </summary>
    Public Function GetSonPart(ByVal sysParams As String(), ByVal id As String, ByVal type As String) As DataSet
        Try
            Initialize(sysParams)
            Return GetSonPart(sysParams, id, type, True)
        Catch ex As Exception
            Dim sMethodName As String = "public DataSet GetSonPart(string[] sysParams,string id,string type)"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns every active, non-F, non-L entry of the current site whose UI_MID starts with id or
    ''' whose UI_SID equals id, with no privilege filtering.
    ''' </summary>
    Public Function GetAllSonPart(ByVal sysParams As String(), ByVal id As String) As DataSet
        Try
            Initialize(sysParams)
            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem

            '生成查询条件
            '( UI_MID like '1.2.4' or UI_SID = '1.2.4')
            ci.LeftBracket = LeftBracketOp.One
            ci.FldName = "UI_MID"
            ci.FldDataType = FieldDataType.FldString
            ' LIKE is a plain prefix match here: for id "1.2" the pattern "1.2%" matches "1.2.4"
            ' and also "1.20".
            ci.FldValue = id.Trim + "%"
            ci.CompareOp = CompareOp.Like
            ' Read together, the first two items form (UI_MID LIKE id% OR UI_SID = id): each item's
            ' LogicOp joins it to the item before, so the second's Or joins the pair, and the site
            ' condition's And joins the bracketed group to the rest.
            ci.LogicOp = LogicOp.Or
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_SID"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = id.Trim
            ci.CompareOp = CompareOp.Equal
            ci.RightBracket = RightBracketOp.One
            ci.LogicOp = LogicOp.Or
            cc.Add(ci)

            '和Site相等：UI_SITE = "" 
            ci = New ConditionItem
            ci.FldName = "UI_SITE"
            ci.FldDataType = FieldDataType.FldString
            ' sysParams(0) is compared with UI_SITE, so sysParams must not be empty.
            ci.FldValue = sysParams(0)
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_TYPE"
            ci.FldDataType = FieldDataType.FldString
            ' The list is handed over as literal text, parentheses included, so the NotIn
            ' comparison takes it as a complete value list.
            ci.FldValue = "('F','L')"
            ci.CompareOp = CompareOp.NotIn
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            '和Active相等：UI_ACTIVE = "" 
            ci = New ConditionItem
            ci.FldName = "UI_ACTIVE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            '执行查询操作
            Return MyBase.Search(sysParams, cc)

        Catch ex As Exception
            Dim sMethodName As String = "public DataSet GetAllSonPart(string[] sysParams,string id)"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds site, active, type and parent conditions from type, then appends AddPrivilege's
    ''' conditions. For type "Y" it returns M entries whose UI_MID equals id. For "M" it returns M
    ''' and P entries whose UI_SID lies below id. For "P" or "S" it returns F, B, S and L entries
    ''' whose UI_MID equals id.
    ''' </summary>
    Public Function GetSonPart(ByVal sysParams As String(), ByVal id As String, ByVal type As String, ByVal hasPrivilege As Boolean) As DataSet
        Try
            '初始化系统参数
            Initialize(sysParams)
            '创建组合条件对象    
            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem

            '和Site相等：UI_SITE = "" 
            ci.FldName = "UI_SITE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = sysParams(0)
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_ACTIVE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            '和Type相等：UI_TYPE = "" 
            ci = New ConditionItem
            ci.FldName = "UI_TYPE"
            ci.FldDataType = FieldDataType.FldString
            ' ToUpper makes type case-insensitive; any value other than Y, M, P or S raises
            ' ACException with code 01.002.00003 before a query runs.
            Select Case type.ToUpper()
                Case "Y"
                    ci.FldValue = "('M')"
                Case "M"
                    ci.FldValue = "('M','P')"
                Case "P", "S"
                    ci.FldValue = "('F','B','S','L')"
                Case Else
                    Throw New ACException(sysParams, "01.002.00003", "type", "Y、M、P、S")
            End Select
            ci.CompareOp = CompareOp.In
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldDataType = FieldDataType.FldString
            Select Case type.ToUpper()
                Case "M"
                    ci.FldName = "UI_SID"
                    ' With type "M" and id " 1.2 ", the trimmed id gives UI_SID LIKE '1.2.%',
                    ' which matches "1.2.3" but not "1.2" itself or "1.20".
                    ci.FldValue = id.Trim + ".%"
                    ci.CompareOp = CompareOp.Like
                Case "Y", "P", "S"
                    ci.FldName = "UI_MID"
                    ci.FldValue = id
                    ci.CompareOp = CompareOp.Equal
                Case Else
                    Throw New ACException(sysParams, "01.002.00003", "type", "Y、M、P、S")
            End Select
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ' Privilege conditions go last, so their bracketed role chain follows the site,
            ' active, type and parent conditions.
            cc = AddPrivilege(sysParams, id, cc, hasPrivilege)

            '执行查询操作
            Return MyBase.Search(sysParams, cc)

        Catch ex As Exception
            Dim sMethodName As String = "DataSet GetSonPart(string[] sysParams,string id,string type,bool hasPrivilege)"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Appends role-based conditions to cc and returns the same collection. hasPrivilege True keeps
    ''' entries whose UI_RIGHT contains any of the user's roles. False keeps entries containing none
    ''' of them. Pages whose ID starts with "0." are never restricted.
    ''' </summary>
    Private Function AddPrivilege(ByVal sysParams As String(), ByVal pageID As String, ByVal cc As ConditionCollection, ByVal hasPrivilege As Boolean) As ConditionCollection
        '如果页面编号不是以0开头才判断权限
        If Not (pageID.StartsWith("0.")) Then
            ' The ADMIN user, compared after Trim and ToUpper, skips the role lookup and gets a
            ' single constant condition.
            If sysParams(1).Trim().ToUpper() = "ADMIN" Then
                Dim ci As New ConditionItem
                ci.FldDataType = FieldDataType.FldString
                ' Using the literal 1 as the field makes the comparison constant: value "1" holds
                ' for every row, value "2" for none. ADMIN therefore sees all pages when
                ' hasPrivilege is set and none when it is not.
                ci.FldName = "1"
                If hasPrivilege Then
                    ci.FldValue = "1"
                Else
                    ci.FldValue = "2"
                End If
                ci.CompareOp = CompareOp.Equal
                ci.LogicOp = LogicOp.And
                cc.Add(ci)
                Return cc
            End If
            '得到对应的角色
            Dim dsRoleUser As DataSet = New RoleUser().GetRoleByUser(sysParams, sysParams(1))
            ' A user with no roles is allowed no rows when hasPrivilege is set.
            If hasPrivilege AndAlso dsRoleUser.Tables(0).Rows.Count = 0 Then
                Dim ci As New ConditionItem
                ci.FldDataType = FieldDataType.FldString
                ci.FldName = "1"
                ci.FldValue = "2"
                ci.CompareOp = CompareOp.Equal
                ci.LogicOp = LogicOp.And
                cc.Add(ci)
            End If
            '构造查询有权限的页面的内嵌查询条件
            For i As Integer = 0 To dsRoleUser.Tables(0).Rows.Count - 1
                Dim ci As New ConditionItem
                ci.FldDataType = FieldDataType.FldString
                ci.FldName = "UI_RIGHT"
                ' Role "R1" becomes "%" + d + "R1" + d + "%", with the same character d on both
                ' sides. This stops "R1" from matching inside "R10".
                ci.FldValue = "%" + ChrW(&H2593) + dsRoleUser.Tables(0).Rows(i)("ROLEU_ROLE").ToString().Trim() + ChrW(&H2593) + "%"
                If hasPrivilege Then
                    ci.CompareOp = CompareOp.Like
                    ci.LogicOp = LogicOp.Or
                Else
                    ci.CompareOp = CompareOp.NotLike
                    ci.LogicOp = LogicOp.And
                End If

                ' The bracket opens on the first role and closes on the last, so the role chain
                ' stays grouped apart from the site, active and type conditions. With a single
                ' role, both brackets land on the same item. An item's LogicOp joins it to the one
                ' before, so the first role joins the chain to those conditions with And.
                If i = 0 Then
                    ci.LeftBracket = LeftBracketOp.One
                    ci.LogicOp = LogicOp.And
                End If
                If i = dsRoleUser.Tables(0).Rows.Count - 1 Then
                    ci.RightBracket = RightBracketOp.One
                End If
                cc.Add(ci)
            Next
        End If
        Return cc
    End Function
    ''' <summary>
    ''' Answers whether the current user may open PageID, which must be an active P or S entry of
    ''' the site. ADMIN is allowed without a query. Other users are allowed when at least one row
    ''' survives the privilege filter.
    ''' </summary>
    Public Function PrivilegeByPage(ByVal sysParams As String(), ByVal PageID As String) As Boolean
        Try
            Initialize(sysParams)
            If sysParams(1).Trim.ToUpper <> "ADMIN" Then
                '创建组合条件对象    
                Dim cc As ConditionCollection = New ConditionCollection
                Dim ci As New ConditionItem
                ci.FldName = "UI_SID"
                ci.FldDataType = FieldDataType.FldString
                ' PageID is trimmed for the UI_SID match, but the untrimmed value goes to
                ' AddPrivilege. Its "0." prefix test therefore sees any leading spaces.
                ci.FldValue = PageID.Trim
                ci.CompareOp = CompareOp.Equal
                ci.LogicOp = LogicOp.And
                cc.Add(ci)

                '和Site相等：UI_SITE = "" 
                ci = New ConditionItem
                ci.FldName = "UI_SITE"
                ci.FldDataType = FieldDataType.FldString
                ci.FldValue = sysParams(0)
                ci.CompareOp = CompareOp.Equal
                ci.LogicOp = LogicOp.And
                cc.Add(ci)

                '和Active相等：UI_ACTIVE = "" 
                ci = New ConditionItem
                ci.FldName = "UI_ACTIVE"
                ci.FldDataType = FieldDataType.FldString
                ci.FldValue = "Y"
                ci.CompareOp = CompareOp.Equal
                ci.LogicOp = LogicOp.And
                cc.Add(ci)

                ci = New ConditionItem
                ci.FldName = "UI_TYPE"
                ci.FldDataType = FieldDataType.FldString
                ci.FldValue = "('P','S')"
                ci.CompareOp = CompareOp.In
                ci.LogicOp = LogicOp.And
                cc.Add(ci)

                '权限控制
                cc = Me.AddPrivilege(sysParams, PageID, cc, True)

                Dim ds As DataSet = MyBase.Search(sysParams, cc)
                ' An ID that matches no active P or S entry of the site also returns False, the
                ' same as a refused page.
                If ds.Tables(0).Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' ADMIN returns True even when PageID does not exist.
                Return True
            End If

        Catch ex As Exception
            Dim sMethodName As String = "public bool PrivilegeByPage(string[] sysParams,string PageID)"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Lists the active M, P, S and B entries of the site under the modleID prefix whose UI_RIGHT
    ''' contains RoleID. The role pattern is built the same way as in AddPrivilege.
    ''' </summary>
    Public Function GetPrivilegeByRole(ByVal sysParams As String(), ByVal RoleID As String, ByVal modleID As String) As DataSet
        Try
            Initialize(sysParams)

            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem
            ci.FldName = "UI_MID"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = modleID.Trim + "%"
            ci.CompareOp = CompareOp.Like
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_SITE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = sysParams(0)
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_ACTIVE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_TYPE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = "('M','P','S','B')"
            ci.CompareOp = CompareOp.In
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldDataType = FieldDataType.FldString
            ci.FldName = "UI_RIGHT"
            ' RoleID " R1 " is trimmed and wrapped as "%" + d + "R1" + d + "%", with the same
            ' character d on both sides. This matches a UI_RIGHT containing that delimited role
            ' but not one holding only "R12".
            ci.FldValue = "%" + ChrW(&H2593) + RoleID.Trim + ChrW(&H2593) + "%"
            ci.CompareOp = CompareOp.Like
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            Return MyBase.Search(sysParams, cc)

        Catch ex As Exception
            Dim sMethodName As String = "public DataSet GetPrivilegeByRole(string[] sysParams,string RoleID, string modleID)"
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the same module subtree as GetPrivilegeByRole, but without the UI_RIGHT condition,
    ''' so every active M, P, S and B entry under the prefix appears.
    ''' </summary>
    Public Function GetPrivilegeTree(ByVal sysParams As String(), ByVal modleID As String) As DataSet
        Try
            Initialize(sysParams)

            Dim cc As ConditionCollection = New ConditionCollection
            Dim ci As New ConditionItem
            ci.FldName = "UI_MID"
            ci.FldDataType = FieldDataType.FldString
            ' An empty modleID gives the pattern "%", which selects the whole site's tree.
            ci.FldValue = modleID.Trim + "%"
            ci.CompareOp = CompareOp.Like
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_SITE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = sysParams(0)
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_ACTIVE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = "Y"
            ci.CompareOp = CompareOp.Equal
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            ci = New ConditionItem
            ci.FldName = "UI_TYPE"
            ci.FldDataType = FieldDataType.FldString
            ci.FldValue = "('M','P','S','B')"
            ci.CompareOp = CompareOp.In
            ci.LogicOp = LogicOp.And
            cc.Add(ci)

            Return MyBase.Search(sysParams, cc)

        Catch ex As Exception
            Dim sMethodName As String = "public DataSet GetPrivilegeByRole(string[] sysParams,string RoleID, string modleID)"
            ' Reports through PreHandleBllException and rethrows, like the other query methods.
            PreHandleBllException(sysParams, Me, sMethodName, ex)
            Throw ex
        End Try
    End Function
End Class
