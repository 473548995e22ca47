' Queries and maintains rows of the TWFE_KEYDATA table through DBCommon.DBase, constructed with
' that table name. The lookups build a ConditionCollection of tests marked LogicOp.And, some added
' only when their argument is non-empty, and pass it to Search. The value and ID helpers then read
' one column from the first returned row, or return an empty string. AddKeyData fills a new row
' from GetStruct and hands it to Add. modifyKeyData loads a row by KEYDATA_ID with GetItemByKey,
' overwrites it and calls Update.
Imports DBCommon
Public Class KeyData
    Inherits DBCommon.DBase

    Public Sub New()
        MyBase.New("TWFE_KEYDATA")
    End Sub

    ''' <summary>
    ''' Each of KEYDATA_ID, strType and strName becomes a condition only when non-empty: the first
    ''' two as Equal, the name as Like. For example, ID "", type "T" and name "ab" yield two
    ''' conditions, KEYDATA_TYPE Equal "T" and KEYDATA_NAME Like "ab". With all three empty, Search
    ''' receives an empty collection.
    ''' </summary>
    Public Function Get_KEYDATA(ByVal sysParams() As String, ByVal KEYDATA_ID As String, ByVal strType As String, Optional ByVal strName As String = "") As DataSet

        Try
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem
            ' When KEYDATA_ID is empty, the ConditionItem created above is never added, and the
            ' later branches each build their own item.
            If KEYDATA_ID <> "" Then
                objConds.FldName = "KEYDATA_ID"
                objConds.FldDataType = FieldDataType.FldString
                objConds.FldValue = KEYDATA_ID
                objConds.CompareOp = CompareOp.Equal
                objConds.LogicOp = LogicOp.And
                Conds.Add(objConds)
            End If
            If strType <> "" Then
                objConds = New ConditionItem
                objConds.FldName = "KEYDATA_TYPE"
                objConds.FldDataType = FieldDataType.FldString
                objConds.FldValue = strType
                objConds.CompareOp = CompareOp.Equal
                objConds.LogicOp = LogicOp.And
                Conds.Add(objConds)
            End If
            If strName <> "" Then
                objConds = New ConditionItem
                objConds.FldName = "KEYDATA_NAME"
                objConds.FldDataType = FieldDataType.FldString
                objConds.FldValue = strName
                objConds.CompareOp = CompareOp.Like
                objConds.LogicOp = LogicOp.And
                Conds.Add(objConds)
            End If

            Return Search(sysParams, Conds)

        Catch ex As Exception
            Dim strErr As String = "public Get_KEYDATA(sysParams,strType) as DataSet"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Builds no conditions. Instead it passes KEYDATA_TYPE, the clause text group by KEYDATA_TYPE
    ''' and an empty string as further Search arguments. The ConditionItem created here is never
    ''' used.
    ''' </summary>
    Public Function Get_KEYDATA(ByVal sysParams() As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem
            Return Search(sysParams, Conds, "KEYDATA_TYPE", "group by KEYDATA_TYPE", "")
        Catch ex As Exception
            Dim strErr As String = "Public Function Get_KEYDATA(ByVal sysParams As String()) As DataSet"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns KEYDATA_VALUE of the first row whose KEYDATA_ID equals strID, or an empty string
    ''' when none matches. A DBNull value also comes back as an empty string through ToString.
    ''' </summary>
    Public Function Get_KEYDATA_VALUE(ByVal sysParams() As String, ByVal strID As String) As String
        Dim strReturn As String = ""
        Dim objDs As DataSet
        Try
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem
            objConds.FldName = "KEYDATA_ID"
            objConds.FldDataType = FieldDataType.FldString
            objConds.FldValue = strID
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)
            objDs = Search(sysParams, Conds)
            If objDs.Tables(0).Rows.Count > 0 Then
                strReturn = objDs.Tables(0).Rows(0)("KEYDATA_VALUE").ToString
            End If
        Catch ex As Exception
            Dim strErr As String = "public Get_KEYDATA(sysParams,strType) as DataSet"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Inserts one key-data row and returns whatever Add returns for the DataSet. KEYDATA_CODE is
    ''' always written as an empty string, and KEYDATA_ID is not set here. There is no Try block, so
    ''' errors reach the caller without PreHandleBllException.
    ''' </summary>
    Public Function AddKeyData(ByVal sysParams() As String, ByVal KEYDATA_NAME As String, ByVal KEYDATA_VALUE As String, ByVal KEYDATA_TYPE As String, ByVal KEYDATA_F_PARAMS As String, ByVal KEYDATA_F_NAME As String, ByVal KEYDATA_F_FIELD As String, ByVal KEYDATA_F_TYPE As String, ByVal KEYDATA_F_RELATION As String, ByVal KEYDATA_F_VALUE As String, ByVal KEYDATA_D_TYPE As String, ByVal KEYDATA_D_TABLE As String, ByVal KEYDATA_D_NAME As String, ByVal KEYDATA_D_VALUE As String) As DataSet
        Dim DS As DataSet = GetStruct(sysParams)
        Dim DR As DataRow = DS.Tables(0).NewRow
        DR("KEYDATA_CODE") = ""
        DR("KEYDATA_NAME") = KEYDATA_NAME
        DR("KEYDATA_VALUE") = KEYDATA_VALUE
        DR("KEYDATA_TYPE") = KEYDATA_TYPE
        DR("KEYDATA_F_PARAMS") = KEYDATA_F_PARAMS
        DR("KEYDATA_F_NAME") = KEYDATA_F_NAME
        DR("KEYDATA_F_FIELD") = KEYDATA_F_FIELD
        DR("KEYDATA_F_TYPE") = KEYDATA_F_TYPE
        DR("KEYDATA_F_RELATION") = KEYDATA_F_RELATION
        DR("KEYDATA_F_VALUE") = KEYDATA_F_VALUE
        DR("KEYDATA_D_TYPE") = KEYDATA_D_TYPE
        DR("KEYDATA_D_TABLE") = KEYDATA_D_TABLE
        DR("KEYDATA_D_NAME") = KEYDATA_D_NAME
        DR("KEYDATA_D_VALUE") = KEYDATA_D_VALUE
        DS.Tables(0).Rows.Add(DR)
        Return Add(sysParams, DS)
    End Function

    ''' <summary>
    ''' Overwrites thirteen columns, every one AddKeyData writes except KEYDATA_CODE, so callers
    ''' must pass the current values of fields they want to keep. A missing ID throws ACException
    ''' 01.002.00003, which the Catch routes through PreHandleBllException and rethrows.
    ''' </summary>
    Public Sub modifyKeyData(ByVal sysParams() As String, ByVal KEYDATA_ID As String, ByVal KEYDATA_NAME As String, ByVal KEYDATA_VALUE As String, ByVal KEYDATA_TYPE As String, ByVal KEYDATA_F_PARAMS As String, ByVal KEYDATA_F_NAME As String, ByVal KEYDATA_F_FIELD As String, ByVal KEYDATA_F_TYPE As String, ByVal KEYDATA_F_RELATION As String, ByVal KEYDATA_F_VALUE As String, ByVal KEYDATA_D_TYPE As String, ByVal KEYDATA_D_TABLE As String, ByVal KEYDATA_D_NAME As String, ByVal KEYDATA_D_VALUE As String)
        Try
            '取得结构
            Dim dsOld As DataSet
            Dim objFlds As FieldCollection = New FieldCollection '定义字段对象集合
            Dim objFld As Field = New Field              '定义字段对象
            objFld.FldName = "KEYDATA_ID"              '设置键值字段名
            objFld.FldDataType = FieldDataType.FldString
            objFld.FldValue = KEYDATA_ID               '设置键值
            objFlds.Add(objFld)
            '取得数据结构 
            dsOld = GetItemByKey(sysParams, objFlds)
            If dsOld.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit commit all thirteen assignments to the row together before
                ' Update receives the DataSet.
                dsOld.Tables(0).Rows(0).BeginEdit()
                dsOld.Tables(0).Rows(0)("KEYDATA_NAME") = KEYDATA_NAME
                dsOld.Tables(0).Rows(0)("KEYDATA_VALUE") = KEYDATA_VALUE
                dsOld.Tables(0).Rows(0)("KEYDATA_TYPE") = KEYDATA_TYPE
                dsOld.Tables(0).Rows(0)("KEYDATA_F_PARAMS") = KEYDATA_F_PARAMS
                dsOld.Tables(0).Rows(0)("KEYDATA_F_NAME") = KEYDATA_F_NAME
                dsOld.Tables(0).Rows(0)("KEYDATA_F_FIELD") = KEYDATA_F_FIELD
                dsOld.Tables(0).Rows(0)("KEYDATA_F_TYPE") = KEYDATA_F_TYPE
                dsOld.Tables(0).Rows(0)("KEYDATA_F_RELATION") = KEYDATA_F_RELATION
                dsOld.Tables(0).Rows(0)("KEYDATA_F_VALUE") = KEYDATA_F_VALUE
                dsOld.Tables(0).Rows(0)("KEYDATA_D_TYPE") = KEYDATA_D_TYPE
                dsOld.Tables(0).Rows(0)("KEYDATA_D_TABLE") = KEYDATA_D_TABLE
                dsOld.Tables(0).Rows(0)("KEYDATA_D_NAME") = KEYDATA_D_NAME
                dsOld.Tables(0).Rows(0)("KEYDATA_D_VALUE") = KEYDATA_D_VALUE
                dsOld.Tables(0).Rows(0).EndEdit()

                Update(sysParams, dsOld)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As Exception
            Dim strErr As String = "public bool SetPrivilege(string[] sysParams, DataSet ds)"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Looks up an ID by exact KEYDATA_NAME. A non-empty KEYDATA_ID adds a second condition using
    ''' Like rather than Equal. For example, name "a" with no ID argument gives a single condition
    ''' and returns the ID of the first row named "a", or an empty string.
    ''' </summary>
    Public Function Get_KEYDATA_ID(ByVal sysParams() As String, ByVal KEYDATA_NAME As String, Optional ByVal KEYDATA_ID As String = "") As String
        Dim strID As String = ""
        Dim Conds2 As DataSet
        Try
            Initialize(sysParams)
            Dim Conds As ConditionCollection = New ConditionCollection
            Dim objConds As New ConditionItem
            '根据名字搜索
            objConds.FldName = "KEYDATA_NAME"
            objConds.FldDataType = FieldDataType.FldString
            objConds.FldValue = KEYDATA_NAME
            objConds.CompareOp = CompareOp.Equal
            objConds.LogicOp = LogicOp.And
            Conds.Add(objConds)
            If KEYDATA_ID <> "" Then
                objConds = New ConditionItem
                objConds.FldName = "KEYDATA_ID"
                objConds.FldDataType = FieldDataType.FldString
                objConds.FldValue = KEYDATA_ID
                objConds.CompareOp = CompareOp.Like
                objConds.LogicOp = LogicOp.And
                Conds.Add(objConds)
            End If
            Conds2 = Search(sysParams, Conds)
            ' Only the first row is read, so when several rows share a name, the result follows
            ' the order Search returns.
            If Conds2.Tables(0).Rows.Count > 0 Then
                strID = Conds2.Tables(0).Rows(0)("KEYDATA_ID").ToString()
            End If
        Catch ex As Exception
            Dim strErr As String = "Public Function Get_KEYDATA_NAME(ByVal sysParams As String(), ByVal KEYDATA_NAME As String) As String"
            PreHandleBllException(sysParams, Me, strErr, ex)
            Throw ex
        End Try
        Return strID
    End Function
End Class
