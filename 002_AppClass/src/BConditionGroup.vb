' Reads and maintains condition-group rows of TWBS_CONDITION_GROUP, and reads one value from
' KeyData. Lookups build a ConditionCollection of And-joined equality tests, call
' Initialize(sysParams) and then Search. Edits fetch one row with GetItemByKey, change it inside
' BeginEdit/EndEdit and save it with Update. Within a unit, groups are ordered by
' BTCONDITION_G_INDEX, with BTCONDITION_G_LAST_DATETIME breaking ties: Add_CONDITION_GROUP appends
' at the current maximum plus one, and modAuto_CG_Index renumbers the flag "0" rows from 1. Every
' lookup and edit except Add_CONDITION_GROUP passes failures to PreHandleBllException before
' rethrowing them.
#Region "系统引用"
Imports System.Data.SqlClient
Imports DBCommon
#End Region

''' <summary>
''' Gets its table-bound Search, Add, Update, GetStruct and GetItemByKey calls from DBase; the table
''' is fixed by the constructor.
''' </summary>
Public Class BConditionGroup
    Inherits DBase
#Region "初始化"
    ''' <summary>
    ''' 初始化数据库服务
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Binds every inherited data call on this instance to TWBS_CONDITION_GROUP, so Search,
        ' GetStruct and GetItemByKey below never name a table themselves.
        MyBase.New("TWBS_CONDITION_GROUP")
    End Sub
#End Region
#Region "条件组模块"


    ''' <summary>
    ''' 获取条件组信息
    ''' </summary>
    ''' <returns>KEY DATA</returns>
    ''' <remarks></remarks>
    Public Function Get_CONDITION_GROUP(ByVal sysParams() As String, _
                             ByVal strPROCESS_C_ID As String) As DataSet
        ' Declared outside the Try so the Return can use it; it is assigned only when Search
        ' succeeds, and any failure leaves through the rethrow instead.
        Dim dstResult As DataSet

        Try
            ' Prepares the database service from sysParams before searching; each lookup in this
            ' class does this before its Search.
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            ' First test selects the rows of the given unit; every test uses LogicOp.And, so a row
            ' must match all of them.
            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_PC_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strPROCESS_C_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)


            ' Keeps only rows whose BTCONDITION_G_FLAG is "0", the same set that modAuto_CG_Index
            ' renumbers.
            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_FLAG"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = "0"
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            ' After this test is added, the search sorts by index and then by last change time,
            ' the default order that modAuto_CG_Index also uses, so the listed order matches the
            ' numbering it writes.
            oCondColl.Add(oCond)

            '可以按照排序号检索数据
            dstResult = Me.Search(sysParams, oCondColl, "*", "", "order by BTCONDITION_G_INDEX,BTCONDITION_G_LAST_DATETIME")

        Catch ex As Exception
            ' The message code names the method for PreHandleBllException; the caught exception is
            ' then rethrown, so callers still see the failure.
            Dim strMsgCode As String = "public Get_CONDITION_GROUP(sysParams,strPROCESS_C_ID) as DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return dstResult
    End Function
    ''' <summary>
    ''' Same query as the two-argument overload plus an equality test on BTCONDITION_G_STATUS, so
    ''' only flag "0" groups of the unit with exactly strStatus are listed, in the same order.
    ''' </summary>
    Public Function Get_CONDITION_GROUP(ByVal sysParams() As String, _
                             ByVal strPROCESS_C_ID As String, ByVal strStatus As String) As DataSet
        Dim dstResult As DataSet

        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem
            oCond = New ConditionItem
            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_PC_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strPROCESS_C_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)


            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_FLAG"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = "0"
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_STATUS"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strStatus
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)
            '可以按照排序号检索数据
            dstResult = Me.Search(sysParams, oCondColl, "*", "", "order by BTCONDITION_G_INDEX,BTCONDITION_G_LAST_DATETIME")

        Catch ex As Exception
            ' The message code repeats the two-argument signature, so failures from both overloads
            ' log the same text.
            Dim strMsgCode As String = "public Get_CONDITION_GROUP(sysParams,strPROCESS_C_ID) as DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return dstResult
    End Function

    ''' <summary>
    ''' 获取KEY DATA 信息
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="strID">数据ID</param>
    ''' <returns>KEY DATA</returns>
    ''' <remarks></remarks>
    Public Function Get_KEYDATA_VALUE(ByVal sysParams() As String, ByVal strID As String) As String
        Dim dstResult As DataSet
        ' Returned unchanged when no KeyData row has the requested ID.
        Dim strValue As String = ""
        Try
            ' Initialize runs on this instance even though the search below goes through a
            ' separate KeyData object.
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            oCond = New ConditionItem
            oCond.FldName = "KEYDATA_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            ' Searches the KeyData table rather than the table bound to this class; the KEYDATA_ID
            ' test is the only filter.
            dstResult = New KeyData().Search(sysParams, oCondColl)

            ' If several rows share the ID, only the first row's KEYDATA_VALUE is returned.
            If dstResult.Tables(0).Rows.Count > 0 Then
                strValue = dstResult.Tables(0).Rows(0)("KEYDATA_VALUE").ToString()
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "public Get_KEYDATA(sysParams,strType) as DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return strValue
    End Function

    ''' <summary>
    ''' 增加单位/流程/评定单元/评定条件组
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="TCONDITION_G_PC_ID">评定单元ID</param>
    ''' <param name="TCONDITION_G_NAME">条件组名</param>
    ''' <param name="TCONDITION_G_STATUS">条件组状态</param>
    ''' <param name="TCONDITION_G_TYPE">条件组类型</param>
    ''' <param name="TCONDITION_G_REMARK">条件组备注</param>
    ''' <remarks></remarks>
    Public Function Add_CONDITION_GROUP(ByVal sysParams() As String, ByVal TCONDITION_G_PC_ID As String,
                                        ByVal TCONDITION_G_NAME As String, ByVal TCONDITION_G_STATUS As String,
                                            ByVal TCONDITION_G_TYPE As String,
                                               ByVal TCONDITION_G_REMARK As String) As String
        ' Builds the row on the empty table structure from GetStruct, fills it, inserts it with
        ' Add and returns the generated ID. There is no Try block, so failures from GetStruct, the
        ' index lookup or Add reach the caller without going through PreHandleBllException.
        Dim dstResult As DataSet
        Dim drNew As DataRow
        ' A new Random is made on each call; its only use is the suffix of the group code.
        Dim rdmTemp = New Random()

        dstResult = Me.GetStruct(sysParams)
        drNew = dstResult.Tables(0).NewRow()
        ' Code is the 14-digit timestamp (year through second) followed by Next(100, 999), which
        ' yields 100 to 998, so the code is always 17 characters.
        drNew("BTCONDITION_G_CODE") = Format(Now, "yyyyMMddHHmmss") + rdmTemp.next(100, 999).ToString()
        drNew("BTCONDITION_G_PC_ID") = TCONDITION_G_PC_ID
        drNew("BTCONDITION_G_NAME") = TCONDITION_G_NAME
        drNew("BTCONDITION_G_STATUS") = TCONDITION_G_STATUS
        ' Places the group after every existing group of the unit: with indexes 1, 2 and 5
        ' present, Get_CG_MaxINDEX returns 5 and the new row gets 6; the first group of a unit
        ' gets 1.
        drNew("BTCONDITION_G_INDEX") = (Get_CG_MaxINDEX(sysParams, TCONDITION_G_PC_ID) + 1).ToString()
        drNew("BTCONDITION_G_TYPE") = TCONDITION_G_TYPE
        drNew("BTCONDITION_G_REMARK") = TCONDITION_G_REMARK
        dstResult.Tables(0).Rows.Add(drNew)
        dstResult = Me.Add(sysParams, dstResult)

        ' BTCONDITION_G_ID is never set above; it is read back from the first row of the DataSet
        ' that Add returns.
        Dim strID As String = dstResult.Tables(0).Rows(0)("BTCONDITION_G_ID").ToString()

        Return strID
    End Function

#Region "条件组序号功能"

    ''' <summary>
    ''' Returns the largest BTCONDITION_G_INDEX among all groups of the unit, whatever their flag or
    ''' status, or 0 when there is none.
    ''' </summary>
    Public Function Get_CG_MaxINDEX(ByVal sysParams() As String, ByVal strPC_ID As String) As Integer
        Dim dstResult As DataSet
        ' Stays 0 unless the aggregate yields a numeric value.
        Dim strResult As Integer = 0
        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem
            oCond = New ConditionItem

            ' Only the unit filter applies, so rows with any flag count toward the maximum.
            oCond.FldName = "BTCONDITION_G_PC_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strPC_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            '取得最大排序号
            dstResult = Me.Search(sysParams, oCondColl, "max(BTCONDITION_G_INDEX) as maxIndex", "", "")


            If dstResult.Tables(0).Rows.Count > 0 Then

                ' With no matching groups the max aggregate has no value, IsNumeric fails and 0 is
                ' returned, which makes the next added index 1.
                If IsNumeric(dstResult.Tables(0).Rows(0)("maxIndex").ToString()) Then
                    strResult = CInt(dstResult.Tables(0).Rows(0)("maxIndex").ToString())
                End If

            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function Get_CG_MaxINDEX(ByVal sysParams As String(), ByVal strPC_ID As String) As Integer"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Returns the stored BTCONDITION_G_INDEX of one group, or 0 when the ID matches no row.
    ''' </summary>
    Public Function Get_CG_INDEX(ByVal sysParams() As String, ByVal TCONDITION_G_ID As String) As Integer
        Dim dstResult As DataSet
        Dim Index As Integer = 0
        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem
            oCond = New ConditionItem

            oCond.FldName = "BTCONDITION_G_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = TCONDITION_G_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            '取得相应条件组的排序号
            dstResult = Me.Search(sysParams, oCondColl)

            If dstResult.Tables(0).Rows.Count > 0 Then
                ' CInt throws if the stored index is not numeric; that failure goes through the
                ' Catch below and is rethrown.
                Index = CInt(dstResult.Tables(0).Rows(0)("BTCONDITION_G_INDEX").ToString())

            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function Get_CG_INDEX(ByVal sysParams As String(), ByVal TCONDITION_G_ID As String) As Integer"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return Index
    End Function
    ''' <summary>
    ''' 修改单位/流程/操作状态
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="TCONDITION_G_ID">条件组ID</param>
    ''' <param name="TCONDITION_G_FLAG">条件组操作状态</param>  
    ''' <param name="TCONDITION_G_INDEX">条件组index</param>
    ''' <remarks></remarks>
    Public Sub modify_CG_FlagAndIndex(ByVal sysParams() As String, ByVal TCONDITION_G_ID As String, ByVal TCONDITION_G_FLAG As String, ByVal TCONDITION_G_INDEX As String)
        ' Loads one group by key, overwrites flag and index, and saves it; modAuto_CG_Index calls
        ' this once per row it renumbers.
        Try
            Dim FldColl As New FieldCollection
            Dim FldItem As Field

            FldItem = New Field
            FldItem.FldName = "BTCONDITION_G_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = TCONDITION_G_ID
            FldColl.Add(FldItem)

            ' The key collection holds only BTCONDITION_G_ID, so at most the one group with that
            ' ID is edited.
            Dim dataPC As DataSet = Me.GetItemByKey(sysParams, FldColl)

            If dataPC.Tables(0).Rows.Count > 0 Then

                ' BeginEdit/EndEdit make both column changes one edit of the row before Update
                ' writes it.
                dataPC.Tables(0).Rows(0).BeginEdit()
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_FLAG") = TCONDITION_G_FLAG
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_INDEX") = TCONDITION_G_INDEX
                dataPC.Tables(0).Rows(0).EndEdit()
                Me.Update(sysParams, dataPC)
            Else
                ' An unknown ID raises ACException with this message code; the Catch below also
                ' catches it, so it passes through PreHandleBllException before being rethrown.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Sub modify_CG_FlagAndIndex"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' 修改状态
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="TCONDITION_G_ID">条件组ID</param>
    ''' <param name="TCONDITION_G_STATUS">条件组状态</param>
    ''' <remarks></remarks>
    Public Sub modify_CG_Status(ByVal sysParams() As String, ByVal TCONDITION_G_ID As String, ByVal TCONDITION_G_STATUS As String)
        ' Same load, edit and update steps as modify_CG_FlagAndIndex, changing only
        ' BTCONDITION_G_STATUS; flag and index keep their stored values.
        Try
            Dim FldColl As New FieldCollection
            Dim FldItem As Field

            FldItem = New Field
            FldItem.FldName = "BTCONDITION_G_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = TCONDITION_G_ID
            FldColl.Add(FldItem)

            Dim dataPC As DataSet = Me.GetItemByKey(sysParams, FldColl)

            If dataPC.Tables(0).Rows.Count > 0 Then

                dataPC.Tables(0).Rows(0).BeginEdit()
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_STATUS") = TCONDITION_G_STATUS
                dataPC.Tables(0).Rows(0).EndEdit()

                Me.Update(sysParams, dataPC)
            Else
                ' An unknown ID raises the same ACException code as the other edit methods.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Sub modify_CG_Status"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' 自动调整排序号
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="strPC_ID"></param>
    ''' <remarks></remarks>
    Function modAuto_CG_Index(ByVal sysParams() As String, ByVal strPC_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        ' Returned after renumbering, but it holds the rows as read, so its index columns show the
        ' old values.
        Dim dstResult As DataSet

        Try
            Initialize(sysParams)

            Dim conditionColl As New ConditionCollection
            Dim conditionItem As New ConditionItem

            conditionItem.FldName = "BTCONDITION_G_PC_ID"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = strPC_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            conditionColl.Add(conditionItem)

            conditionItem = New ConditionItem
            conditionItem.FldName = "BTCONDITION_G_FLAG"
            conditionItem.FldDataType = FieldDataType.FldString
            ' Only flag "0" rows are renumbered; rows with any other flag keep their indexes.
            conditionItem.FldValue = "0"
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            conditionColl.Add(conditionItem)

            ' In both orders BTCONDITION_G_INDEX sorts ascending; desc applies only to
            ' BTCONDITION_G_LAST_DATETIME, so booDesc only decides which of two rows sharing an
            ' index comes first. Example: A (index 2, older) and B (index 2, newer) become A=1,
            ' B=2 by default and B=1, A=2 with booDesc.
            If booDesc = False Then
                dstResult = Me.Search(sysParams, conditionColl, "*", "", "order by BTCONDITION_G_INDEX,BTCONDITION_G_LAST_DATETIME")
            Else
                dstResult = Me.Search(sysParams, conditionColl, "*", "", "order by BTCONDITION_G_INDEX,BTCONDITION_G_LAST_DATETIME desc")

            End If


            ' Numbering starts at 1 and rises by one per row, closing gaps and ties: stored
            ' indexes 2, 5, 5, 9 become 1, 2, 3, 4.
            Dim saveIndex As Integer = 1
            Dim dr As DataRow

            If dstResult.Tables(0).Rows.Count > 0 Then
                dr = dstResult.Tables(0).Rows(0)

                For Each dr In dstResult.Tables(0).Rows
                    ' Each row is reloaded by ID and updated on its own through
                    ' modify_CG_FlagAndIndex, so n rows cost n lookups and n updates; the flag is
                    ' written back as "0", the value it was selected by.
                    modify_CG_FlagAndIndex(sysParams, dr("BTCONDITION_G_ID").ToString(), "0", saveIndex.ToString())
                    saveIndex = saveIndex + 1
                Next
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function modAuto_CG_Index(ByVal sysParams As String(), ByVal strPC_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return dstResult
    End Function
#End Region

    ''' <summary>
    ''' Finds a group by exact name within one unit and returns its BTCONDITION_G_ID, or an empty
    ''' string when none matches; flag and status are not tested, and if names repeat, the first row
    ''' returned is used.
    ''' </summary>
    Public Function Get_CR_GroupID(ByVal sysParams() As String, ByVal TCONDITION_G_NAME As String,
                                   ByVal TCONDITION_G_PC_ID As String) As String
        Dim dstResult As DataSet
        Dim RG_ID As String = ""
        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            oCond = New ConditionItem

            oCond.FldName = "BTCONDITION_G_PC_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = TCONDITION_G_PC_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_NAME"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = TCONDITION_G_NAME
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            dstResult = Me.Search(sysParams, oCondColl)

            If dstResult.Tables(0).Rows.Count > 0 Then
                RG_ID = dstResult.Tables(0).Rows(0)("BTCONDITION_G_ID").ToString()

            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function Get_CR_GroupID"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return RG_ID
    End Function

    ''' <summary>
    ''' 修改单位/流程/评定单元/评定规则组
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="TCONDITION_G_ID">条件组ID</param>
    ''' <param name="TCONDITION_G_NAME">评定名称</param>
    ''' <param name="TCONDITION_G_STATUS">评定状态</param>
    ''' <param name="TCONDITION_G_TYPE">评定类型</param>
    ''' <param name="TCONDITION_G_REMARK">评定备注</param>
    ''' <remarks></remarks>
    Public Sub modify_PC_Group(ByVal sysParams() As String, ByVal TCONDITION_G_ID As String,
                                     ByVal TCONDITION_G_NAME As String, ByVal TCONDITION_G_STATUS As String,
                                     ByVal TCONDITION_G_TYPE As String, ByVal TCONDITION_G_REMARK As String)
        ' Overwrites name, status, type and remark of one group; code, unit, index and flag are
        ' left alone, so the group keeps its place in the ordering.
        Try
            Dim FldColl As New FieldCollection
            Dim FldItem As Field

            FldItem = New Field
            FldItem.FldName = "BTCONDITION_G_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = TCONDITION_G_ID
            FldColl.Add(FldItem)

            Dim dataPC As DataSet = Me.GetItemByKey(sysParams, FldColl)

            If dataPC.Tables(0).Rows.Count > 0 Then

                dataPC.Tables(0).Rows(0).BeginEdit()
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_NAME") = TCONDITION_G_NAME
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_STATUS") = TCONDITION_G_STATUS
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_TYPE") = TCONDITION_G_TYPE
                dataPC.Tables(0).Rows(0)("BTCONDITION_G_REMARK") = TCONDITION_G_REMARK
                dataPC.Tables(0).Rows(0).EndEdit()

                Me.Update(sysParams, dataPC)
            Else
                ' An unknown ID raises the same ACException code as the other edit methods.
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Sub modify_PC_Group"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' 评定单元是否已配置条件组
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="TCONDITION_G_PC_ID">评定单元ID</param>
    ''' <returns>
    ''' True：是
    ''' False：否</returns>
    ''' <remarks></remarks>
    Public Function boo_PC_Finish(ByVal sysParams() As String, ByVal TCONDITION_G_PC_ID As String) As Boolean
        Dim dstResult As DataSet
        ' Becomes True only if the search below returns at least one row.
        Dim booResult As Boolean = False
        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            oCond = New ConditionItem

            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_PC_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = TCONDITION_G_PC_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            ' Status test joined with And to the unit test; the result depends only on whether any
            ' row of the unit matches both.
            oCond = New ConditionItem
            oCond.FldName = "BTCONDITION_G_STATUS"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = ""
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            ' No column list or ordering is given, since only the row count is used.
            dstResult = Me.Search(sysParams, oCondColl)
            If dstResult.Tables(0).Rows.Count > 0 Then
                booResult = True
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function boo_PC_Finish(ByVal sysParams As String(), ByVal TCONDITION_G_PC_ID As String) As Boolean"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return booResult
    End Function

#End Region


End Class
