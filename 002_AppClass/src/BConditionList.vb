' Reads and maintains condition rows of TWBS_CONDITION_LIST, each tied to a condition group
' through BCONDITION_L_CG_ID. Lookups build And-joined equality tests, call Initialize and then
' Search; edits load one row by key, change it inside BeginEdit/EndEdit and call Update. Within a
' group, conditions are ordered by BCONDITION_L_INDEX and then BCONDITION_L_LAST_DATETIME:
' Add_CONDITION_LIST appends at the current maximum plus one, and modAuto_CL_Index renumbers the
' flag "0" rows from 1. New condition codes take their suffix from one shared, locked Random.
#Region "系统引用"
Imports System.Data.SqlClient
Imports DBCommon
#End Region
''' <summary>
''' Gets its table-bound data calls from DBase; the constructor fixes the table.
''' </summary>
Public Class BConditionList
    Inherits DBase
    ''' <summary>
    ''' Shared by all instances, so successive codes draw from one random sequence; Random is not
    ''' thread-safe, which is why its use is wrapped in SyncLock.
    ''' </summary>
    Private Shared ReadOnly m_codeRandom As New Random()
#Region "初始化"
    ''' <summary>
    ''' 初始化数据库服务
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Binds Search, GetStruct, Add, Update and GetItemByKey on this instance to
        ' TWBS_CONDITION_LIST.
        MyBase.New("TWBS_CONDITION_LIST")
    End Sub
#End Region

#Region "条件列表模块"

    ''' <summary>
    ''' 获取条件信息
    ''' </summary>
    ''' <returns>KEY DATA</returns>
    ''' <remarks></remarks>
    Public Function Get_CONDITION_LIST(ByVal sysParams() As String, _
                           ByVal strCG_ID As String) As DataSet
        Dim dstResult As DataSet

        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            ' First test selects the conditions of one group; all tests are joined with And.
            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_CG_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strCG_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            ' Keeps only flag "0" rows, the set modAuto_CL_Index renumbers; the sort used here
            ' matches its default order.
            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_FLAG"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = "0"
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            '可以按照排序号检索数据
            dstResult = Me.Search(sysParams, oCondColl, "*", "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME")

        Catch ex As Exception
            Dim strMsgCode As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return dstResult
    End Function
    ''' <summary>
    ''' Same query as the two-argument overload plus an equality test on BCONDITION_L_STATUS.
    ''' </summary>
    Public Function Get_CONDITION_LIST(ByVal sysParams() As String, _
                           ByVal strCG_ID As String, ByVal strStatus As String) As DataSet
        Dim dstResult As DataSet

        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_CG_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strCG_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_FLAG"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = "0"
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)

            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_STATUS"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strStatus
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)
            '可以按照排序号检索数据
            dstResult = Me.Search(sysParams, oCondColl, "*", "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME")

        Catch ex As Exception
            ' The message code repeats the two-argument signature, so both overloads log the same
            ' text.
            Dim strMsgCode As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return dstResult
    End Function
    ''' <summary>
    ''' Returns the largest BCONDITION_L_INDEX in the group across every flag and status, or 0 when
    ''' the group has no conditions, because the aggregate then has no numeric value and IsNumeric
    ''' fails.
    ''' </summary>
    Public Function Get_CONDITION_L_MaxINDEX(ByVal sysParams() As String, ByVal strCG_ID As String) As Integer
        Dim dstResult As DataSet
        Dim strResult As Integer = 0
        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_CG_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = strCG_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)


            '取得最大排序号
            dstResult = Me.Search(sysParams, oCondColl, "max(BCONDITION_L_INDEX) as maxIndex", "", "")

            If dstResult.Tables(0).Rows.Count > 0 Then

                If IsNumeric(dstResult.Tables(0).Rows(0)("maxIndex").ToString()) Then
                    strResult = CInt(dstResult.Tables(0).Rows(0)("maxIndex").ToString())
                End If

            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function Get_CONDITION_L_MaxINDEX(ByVal sysParams As String()) As Integer"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return strResult
    End Function
    ''' <summary>
    ''' Returns the stored index of one condition, or 0 for an unknown ID; a non-numeric stored
    ''' value makes CInt throw into the Catch.
    ''' </summary>
    Public Function Get_CONDITION_L_INDEX(ByVal sysParams() As String, ByVal CONDITION_L_ID As String) As Integer
        Dim dstResult As DataSet
        Dim Index As Integer = 0
        Try
            Initialize(sysParams)
            Dim oCondColl As New ConditionCollection
            Dim oCond As ConditionItem

            oCond = New ConditionItem
            oCond.FldName = "BCONDITION_L_ID"
            oCond.FldDataType = FieldDataType.FldString
            oCond.FldValue = CONDITION_L_ID
            oCond.CompareOp = CompareOp.Equal
            oCond.LogicOp = LogicOp.And
            oCondColl.Add(oCond)


            '取得相应条件的排序号
            dstResult = Me.Search(sysParams, oCondColl)

            If dstResult.Tables(0).Rows.Count > 0 Then
                Index = CInt(dstResult.Tables(0).Rows(0)("BCONDITION_L_INDEX").ToString())

            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Function Get_CONDITION_L_INDEX(ByVal sysParams As String(), ByVal CONDITION_L_ID As String) As Integer"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return Index
    End Function
    ''' <summary>
    ''' Inserts one condition at the end of its group and returns nothing. There is no Try block, so
    ''' failures reach the caller without going through PreHandleBllException.
    ''' </summary>
    Public Sub Add_CONDITION_LIST(ByVal sysParams() As String, ByVal CONDITION_L_CG_ID As String,
                             ByVal CONDITION_L_NAME As String, ByVal CONDITION_L_VALUE As String,
                             ByVal CONDITION_L_VALUE_TYPE As String, ByVal CONDITION_L_RETURN As String,
                             ByVal CONDITION_L_VALUE1 As String, ByVal CONDITION_L_VALUE1_TYPE As String,
                             ByVal CONDITION_L_COMPARE As String, ByVal CONDITION_L_VALUE2 As String, ByVal CONDITION_L_VALUE2_TYPE As String,
                             ByVal CONDITION_L_RELATION As String, ByVal CONDITION_L_STATUS As String, ByVal CONDITION_L_REMARK As String)

        Dim dstResult As DataSet
        Dim drNew As DataRow

        ' GetStruct supplies an empty table with the list's columns to build the new row in.
        dstResult = Me.GetStruct(sysParams)
        drNew = dstResult.Tables(0).NewRow()
        ' The lock stops concurrent calls from using the shared Random at the same time; the code
        ' is a 14-digit timestamp plus a suffix from 100 to 998, 17 characters in total.
        SyncLock m_codeRandom
            drNew("BCONDITION_L_CODE") = Format(Now, "yyyyMMddHHmmss") + m_codeRandom.Next(100, 999).ToString()
        End SyncLock
        drNew("BCONDITION_L_CG_ID") = CONDITION_L_CG_ID
        drNew("BCONDITION_L_NAME") = CONDITION_L_NAME
        drNew("BCONDITION_L_VALUE") = CONDITION_L_VALUE
        drNew("BCONDITION_L_VALUE_TYPE") = CONDITION_L_VALUE_TYPE
        drNew("BCONDITION_L_RETURN") = CONDITION_L_RETURN
        drNew("BCONDITION_L_VALUE1") = CONDITION_L_VALUE1
        drNew("BCONDITION_L_VALUE1_TYPE") = CONDITION_L_VALUE1_TYPE
        drNew("BCONDITION_L_COMPARE") = CONDITION_L_COMPARE
        drNew("BCONDITION_L_VALUE2") = CONDITION_L_VALUE2
        drNew("BCONDITION_L_VALUE2_TYPE") = CONDITION_L_VALUE2_TYPE
        drNew("BCONDITION_L_RELATION") = CONDITION_L_RELATION
        ' With indexes 1, 2 and 4 already in the group, the maximum 4 gives the new condition
        ' index 5.
        drNew("BCONDITION_L_INDEX") = (Get_CONDITION_L_MaxINDEX(sysParams, CONDITION_L_CG_ID) + 1).ToString()
        drNew("BCONDITION_L_STATUS") = CONDITION_L_STATUS
        drNew("BCONDITION_L_REMARK") = CONDITION_L_REMARK
        dstResult.Tables(0).Rows.Add(drNew)
        ' The DataSet returned by Add is not used.
        Me.Add(sysParams, dstResult)

    End Sub

#Region "条件列表序号功能"

    ''' <summary>
    ''' 修改单位/流程/操作状态
    ''' </summary>
    ''' <param name="sysParams">系统参数</param>
    ''' <param name="CONDITION_L_ID">条件ID</param>
    ''' <param name="CONDITION_L_FLAG">条件操作状态</param>
    ''' <param name="CONDITION_L_INDEX">条件index</param>
    ''' <remarks></remarks>
    Public Sub modify_CL_FlagAndIndex(ByVal sysParams() As String, ByVal CONDITION_L_ID As String, ByVal CONDITION_L_FLAG As String, ByVal CONDITION_L_INDEX As String)
        ' Loads one condition by BCONDITION_L_ID, sets flag and index in one edit and saves it; an
        ' unknown ID raises ACException "01.002.00003", which the Catch also passes to
        ' PreHandleBllException.
        Try
            Dim FldColl As New FieldCollection
            Dim FldItem As Field

            FldItem = New Field
            FldItem.FldName = "BCONDITION_L_ID"
            FldItem.FldDataType = FieldDataType.FldString
            FldItem.FldValue = CONDITION_L_ID
            FldColl.Add(FldItem)

            Dim dataPC As DataSet = Me.GetItemByKey(sysParams, FldColl)

            If dataPC.Tables(0).Rows.Count > 0 Then

                dataPC.Tables(0).Rows(0).BeginEdit()
                dataPC.Tables(0).Rows(0)("BCONDITION_L_FLAG") = CONDITION_L_FLAG
                dataPC.Tables(0).Rows(0)("BCONDITION_L_INDEX") = CONDITION_L_INDEX
                dataPC.Tables(0).Rows(0).EndEdit()
                Me.Update(sysParams, dataPC)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "Public Sub modify_CL_Flag"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' 自动调整排序号
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="strCG_ID"></param>
    ''' <remarks></remarks>
    Function modAuto_CL_Index(ByVal sysParams() As String, ByVal strCG_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        ' Returned after renumbering, but it holds the rows as read, with their old indexes.
        Dim dstResult As DataSet

        Try
            Initialize(sysParams)

            Dim conditionColl As New ConditionCollection
            Dim conditionItem As New ConditionItem

            conditionItem.FldName = "BCONDITION_L_CG_ID"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = strCG_ID
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            conditionColl.Add(conditionItem)

            conditionItem = New ConditionItem
            conditionItem.FldName = "BCONDITION_L_FLAG"
            conditionItem.FldDataType = FieldDataType.FldString
            conditionItem.FldValue = "0"
            conditionItem.CompareOp = CompareOp.Equal
            conditionItem.LogicOp = LogicOp.And
            conditionColl.Add(conditionItem)

            ' desc applies only to BCONDITION_L_LAST_DATETIME: the index still sorts ascending,
            ' and booDesc only puts the newer of two rows sharing an index first.
            If booDesc = False Then
                dstResult = Me.Search(sysParams, conditionColl, "*", "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME")
            Else
                dstResult = Me.Search(sysParams, conditionColl, "*", "", "order by BCONDITION_L_INDEX,BCONDITION_L_LAST_DATETIME desc")

            End If


            ' Stored indexes 3, 3, 7 become 1, 2, 3; with booDesc the newer of the two 3s becomes
            ' 1.
            Dim saveIndex As Integer = 1
            Dim dr As DataRow

            If dstResult.Tables(0).Rows.Count > 0 Then
                dr = dstResult.Tables(0).Rows(0)

                For Each dr In dstResult.Tables(0).Rows
                    ' One reload and update per row through modify_CL_FlagAndIndex; the flag is
                    ' written back as "0", the value the row was selected by.
                    modify_CL_FlagAndIndex(sysParams, dr("BCONDITION_L_ID").ToString(), "0", saveIndex.ToString())
                    saveIndex = saveIndex + 1
                Next
            End If

        Catch ex As Exception
            Dim strMsgCode As String = "public Get_CONDITION_LIST(sysParams,strCG_ID) as DataSet"
            Me.PreHandleBllException(sysParams, Me, strMsgCode, ex)
            Throw ex
        End Try

        Return dstResult
    End Function
#End Region
#End Region


End Class
