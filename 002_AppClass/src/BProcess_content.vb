' Reads and maintains the content items of a process stored under the table name
' TWBS_PROCESS_CONTENT, using the inherited DBase search, add, update and key-lookup calls.
' Queries build a ConditionCollection of equality tests joined with And, and many of them keep
' only rows whose BPROCESS_C_FLAG is "0". BPROCESS_C_INDEX holds each item's position within its
' process: Add_PROCESS_CONTENT appends at one past Get_PC_MaxINDEX, and modAuto_PC_Index renumbers
' the flag "0" items 1..n through modify_PC_FlagAndIndex. The four row-editing Subs share one
' pattern: fetch a row by key or business key, edit columns, call Update, or raise ACException
' "01.002.00003" when no row matches. Every method except the constructor and Add_PROCESS_CONTENT
' passes failures to PreHandleBllException with a method label and rethrows them.
Imports DBCommon
Imports DBBase

''' <summary>
''' 事件类
''' </summary>
Public Class BProcess_Content
    Inherits DBCommon.DBase

    ''' <summary>
    ''' Passes "TWBS_PROCESS_CONTENT" to the DBase constructor, so the inherited Search, GetStruct,
    ''' Add, GetItemByKey and Update calls in this class are made for that table name.
    ''' </summary>
    Public Sub New()
        MyBase.New("TWBS_PROCESS_CONTENT")
    End Sub

    ''' <summary>
    ''' 获取流程内容
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="strProcessID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_PROCESS_CONTENT(ByVal sysParams() As String, ByVal strProcessID As String) As DataSet
        ' Returns every flag "0" item of one process; the result is the DataSet from Search, so an
        ' unknown process ID yields an empty table rather than Nothing.
        Try

            ' Each query method calls Initialize with the caller's sysParams before building
            ' conditions, and passes the same sysParams on to every base call.
            Call Initialize(sysParams)
            Dim ds As DataSet
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            ' The single opt variable is reassigned to a New ConditionItem before each condition;
            ' reusing the old object would change the item already added to conds.
            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_PRECESS_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = strProcessID
            opt.CompareOp = CompareOp.Equal
            ' LogicOp.And on every item means a row must satisfy all conditions in the collection,
            ' here the process ID and the flag.
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_FLAG"
            opt.FldDataType = FieldDataType.FldString
            ' Only rows whose flag column holds the string "0" are returned; rows with any other
            ' flag value are left out of this list.
            opt.FldValue = "0"
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            ' Items come back by BPROCESS_C_INDEX, and items sharing an index are ordered by
            ' BPROCESS_C_LAST_DATETIME, the same order modAuto_PC_Index uses when renumbering.
            ds = MyBase.Search(sysParams, conds, "*", "", "order by BPROCESS_C_INDEX,BPROCESS_C_LAST_DATETIME")
            Return ds
        Catch ex As System.Exception
            Dim strObjectName As String = "public Get_PROCESS_CONTENT(sysParams,strProcessID) as DataSet"
            ' PreHandleBllException receives sysParams, this instance, a label for the method and
            ' the exception; the same exception object is then thrown again so callers still see
            ' the failure.
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same query as the two-argument overload with a third And condition on BPROCESS_C_KIND, so
    ''' only items of the given kind within the process are returned, in the same order.
    ''' </summary>
    Public Function Get_PROCESS_CONTENT(ByVal sysParams() As String, ByVal strProcessID As String, ByVal strCType As String) As DataSet
        Try

            Call Initialize(sysParams)
            Dim ds As DataSet
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_PRECESS_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = strProcessID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_KIND"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = strCType
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_FLAG"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = "0"
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            ds = MyBase.Search(sysParams, conds, "*", "", "order by BPROCESS_C_INDEX,BPROCESS_C_LAST_DATETIME")
            Return ds
        Catch ex As System.Exception
            Dim strObjectName As String = "public Get_PROCESS_CONTENT(sysParams,strProcessID) as DataSet"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' 获取KEYDATA内容
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="strID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_KEYDATA_VALUE(ByVal sysParams() As String, ByVal strID As String) As String
        ' Returns "" when no row matches, because strValue keeps its initial value unless a row is
        ' found.
        Dim DS As DataSet
        Dim strValue As String = ""
        Try
            Call Initialize(sysParams)
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            opt = New ConditionItem
            opt.FldName = "KEYDATA_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = strID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)

            ' The search runs on a new KeyData instance, not on this class's table; only the
            ' KEYDATA_ID condition built here is passed to it.
            DS = New KeyData().Search(sysParams, conds)
            ' When several rows share the ID, only the first row's KEYDATA_VALUE is read.
            If DS.Tables(0).Rows.Count > 0 Then
                strValue = DS.Tables(0).Rows(0).Item("KEYDATA_VALUE").ToString()
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "public Get_KEYDATA(sysParams,strType) as DataSet"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' 新增
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_PRECESS_ID"></param>
    ''' <param name="PROCESS_C_CODE"></param>
    ''' <param name="PROCESS_C_NAME"></param>
    ''' <param name="PROCESS_C_TYPE"></param>
    ''' <param name="PROCESS_C_STATUS"></param>
    ''' <returns>BPRECESS_C_ID值</returns>
    ''' <remarks></remarks>
    Public Function Add_PROCESS_CONTENT(ByVal sysParams() As String, ByVal PRECESS_C_PRECESS_ID As String, _
                                  ByVal PROCESS_C_CODE As String, _
                                  ByVal PROCESS_C_NAME As String, _
                                  ByVal PROCESS_C_TYPE As String, _
                                  ByVal PROCESS_C_KIND As String, _
                                  ByVal PROCESS_C_STATUS As String, _
                                  ByVal BPROCESS_C_E_TYPE As String, _
                                  ByVal BPROCESS_C_E_UP As String, _
                                  ByVal BPROCESS_C_E_DOWN As String, _
                                  ByVal PROCESS_C_REMARK As String) As String
        ' GetStruct supplies a DataSet whose first table has the table's columns, so NewRow yields
        ' a row with every column the assignments below name.
        Dim DS As DataSet = MyBase.GetStruct(sysParams)
        Dim dr As DataRow
        dr = DS.Tables(0).NewRow()
        dr.Item("BPRECESS_C_CODE") = PROCESS_C_CODE
        dr.Item("BPRECESS_C_PRECESS_ID") = PRECESS_C_PRECESS_ID
        dr.Item("BPROCESS_C_NAME") = PROCESS_C_NAME
        dr.Item("BPROCESS_C_STATUS") = PROCESS_C_STATUS
        'maxINdex
        dr.Item("BPROCESS_C_INDEX") = (Get_PC_MaxINDEX(sysParams, PRECESS_C_PRECESS_ID) + 1).ToString()
        ' BPROCESS_C_FLAG is not set here, so the new row's flag is whatever the row and the table
        ' give it by default.
        dr.Item("BPROCESS_C_KIND") = PROCESS_C_KIND
        dr.Item("BPROCESS_C_TYPE") = PROCESS_C_TYPE
        dr.Item("BPROCESS_C_E_TYPE") = BPROCESS_C_E_TYPE
        dr.Item("BPROCESS_C_E_UP") = BPROCESS_C_E_UP
        dr.Item("BPROCESS_C_E_DOWN") = BPROCESS_C_E_DOWN
        dr.Item("BPROCESS_C_REMARK") = PROCESS_C_REMARK

        DS.Tables(0).Rows.Add(dr)
        ' Add returns a DataSet, and the first row's BPRECESS_C_ID is read from it as the new
        ' item's ID; there is no Try here, so failures in GetStruct or Add propagate unchanged.
        Return MyBase.Add(sysParams, DS).Tables(0).Rows(0)("BPRECESS_C_ID").ToString()
    End Function
    ''' <summary>
    ''' 获取该流程内容的最大值
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_PRECESS_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_PC_MaxINDEX(ByVal sysParams() As String, ByVal PRECESS_C_PRECESS_ID As String) As Integer
        ' Stays 0 when the process has no rows or the maximum is not numeric, which makes
        ' Add_PROCESS_CONTENT start at index 1.
        Dim MAXID As Integer = 0
        Try
            Call Initialize(sysParams)
            Dim DS As DataSet
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_PRECESS_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = PRECESS_C_PRECESS_ID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            ' The only condition is the process ID, so rows with any flag value count toward the
            ' maximum, not just the flag "0" items listed elsewhere.
            conds.Add(opt)

            ' The column list is an aggregate aliased as maxIndex, so the result is one row whose
            ' maxIndex can be DBNull when nothing matches.
            DS = MyBase.Search(sysParams, conds, "max(BPROCESS_C_INDEX) as maxIndex", "", "")
            If DS.Tables(0).Rows.Count > 0 Then
                ' IsNumeric guards the conversion: DBNull turns into "" through ToString, fails
                ' the test, and MAXID stays 0 instead of throwing.
                If IsNumeric(DS.Tables(0).Rows(0)("maxIndex").ToString()) Then
                    MAXID = CType(DS.Tables(0).Rows(0)("maxIndex").ToString(), Integer)
                End If
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "Public Function Get_PC_MaxINDEX(ByVal sysParams As String(), ByVal PRECESS_C_PRECESS_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
        Return MAXID
    End Function
    ''' <summary>
    ''' 获取当前流程的INDEX
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_CG_INDEX(ByVal sysParams() As String, ByVal PRECESS_C_ID As String) As Integer
        ' Returns 0 when no row has the given ID.
        Dim INDEX As Integer = 0
        Try
            Call Initialize(sysParams)
            Dim DS As DataSet
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = PRECESS_C_ID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)

            ' Search is called with conditions only, so the row is matched by ID alone regardless
            ' of its flag.
            DS = MyBase.Search(sysParams, conds)
            If DS.Tables(0).Rows.Count > 0 Then
                ' Unlike Get_PC_MaxINDEX there is no IsNumeric check, so an empty or non-numeric
                ' index makes CType throw, and the exception goes through the Catch below.
                INDEX = CType(DS.Tables(0).Rows(0)("BPROCESS_C_INDEX").ToString(), Integer)
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "Public Function Get_CG_INDEX(ByVal sysParams As String(), ByVal PRECESS_C_ID As String) As Integer"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
        Return INDEX
    End Function
    ''' <summary>
    ''' 更新流程的flag状态
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_ID"></param>
    ''' <param name="PROCESS_C_FLAG"></param>
    ''' <remarks></remarks>
    Public Sub modify_PC_FlagAndIndex(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, _
                        ByVal PROCESS_C_FLAG As String, _
                        ByVal PROCESS_C_INDEX As String)
        ' Writes a new flag and index into one item found by primary key; modAuto_PC_Index calls
        ' it once per row with flag "0" to renumber.
        Try
            Dim DS As DataSet
            Dim fdc As FieldCollection = New FieldCollection
            Dim fd As Field

            fd = New Field
            fd.FldName = "BPRECESS_C_ID"
            fd.FldDataType = FieldDataType.FldString
            fd.FldValue = PRECESS_C_ID
            fdc.Add(fd)
            ' GetItemByKey takes a FieldCollection of key fields, here just BPRECESS_C_ID, rather
            ' than a ConditionCollection.
            DS = MyBase.GetItemByKey(sysParams, fdc)
            If DS.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit group the two column changes into one edit of the row
                ' before Update sends the DataSet back.
                DS.Tables(0).Rows(0).BeginEdit()
                DS.Tables(0).Rows(0).Item("BPROCESS_C_FLAG") = PROCESS_C_FLAG
                DS.Tables(0).Rows(0).Item("BPROCESS_C_INDEX") = PROCESS_C_INDEX
                DS.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, DS)
            Else
                ' This ACException is raised inside the Try, so it is also caught below, passed to
                ' PreHandleBllException and rethrown.
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "Public Sub modify_PC_FlagAndIndex"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' 更新抽查项关联
    ''' </summary>
    ''' <param name="BPRECESS_C_CODE"></param>
    ''' <param name="BPROCESS_C_E_UP"></param>
    ''' <param name="BPROCESS_C_E_DOWN"></param>
    ''' <remarks></remarks>
    Public Sub modify_PC_Connect(ByVal sysParams() As String, ByVal BPRECESS_C_CODE As String, _
                        ByVal BPROCESS_C_E_UP As String, _
                        ByVal BPROCESS_C_E_DOWN As String)
        ' Finds the item by its code through GetItemByBusinessKey, not by the primary key used by
        ' the other modify methods.
        Try
            Dim DS As DataSet
            Dim fdc As FieldCollection = New FieldCollection
            Dim fd As Field

            fd = New Field
            fd.FldName = "BPRECESS_C_CODE"
            fd.FldDataType = FieldDataType.FldString
            fd.FldValue = BPRECESS_C_CODE
            fdc.Add(fd)
            DS = MyBase.GetItemByBusinessKey(sysParams, fdc)
            If DS.Tables(0).Rows.Count > 0 Then
                DS.Tables(0).Rows(0).BeginEdit()
                ' "-" means leave this column unchanged. Example: arguments ("X", "-") set
                ' BPROCESS_C_E_UP to "X" and keep the stored BPROCESS_C_E_DOWN; ("-", "-") still
                ' calls Update with no column changed.
                If Not BPROCESS_C_E_UP = "-" Then
                    DS.Tables(0).Rows(0).Item("BPROCESS_C_E_UP") = BPROCESS_C_E_UP
                End If
                If Not BPROCESS_C_E_DOWN = "-" Then
                    DS.Tables(0).Rows(0).Item("BPROCESS_C_E_DOWN") = BPROCESS_C_E_DOWN
                End If
                DS.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, DS)
            Else
                ' Same error code as the other row-editing Subs when the code matches no row.
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "    Public Sub modify_PC_Connect(ByVal sysParams As String(), ByVal PRECESS_C_ID As String, ByVal BPROCESS_C_E_UP As String, ByVal BPROCESS_C_E_DOWN As String)"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' 自动排序
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_PRECESS_ID"></param>
    ''' <remarks></remarks>
    Public Function modAuto_PC_Index(ByVal sysParams() As String, ByVal PRECESS_C_PRECESS_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet
        ' Renumbers the flag "0" items of a process to 1, 2, 3… in query order and returns the
        ' DataSet that was read.
        Try
            Dim ds As DataSet
            Dim dr As DataRow
            Dim index As Integer
            Call Initialize(sysParams)

            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_PRECESS_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = PRECESS_C_PRECESS_ID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            ' Rows whose flag is not "0" are not read, so they keep their old index and take no
            ' number in the new sequence.
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_FLAG"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = "0"
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            If Not booDesc Then
                ds = MyBase.Search(sysParams, conds, "*", "", "order by BPROCESS_C_INDEX,BPROCESS_C_LAST_DATETIME")
            Else
                ' The desc applies only to BPROCESS_C_LAST_DATETIME; the index still sorts
                ' ascending, so booDesc only reverses the order of items sharing an index.
                ds = MyBase.Search(sysParams, conds, "*", "", "order by BPROCESS_C_INDEX,BPROCESS_C_LAST_DATETIME desc")
            End If

            ' Numbering restarts at 1 on each call. Example: stored indexes 2, 2, 7 become 1, 2,
            ' 3, with the two items at 2 ordered by datetime.
            index = 1
            If ds.Tables(0).Rows.Count > 0 Then
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    ' Each row is written through a separate modify_PC_FlagAndIndex call, which
                    ' fetches and updates that row in its own DataSet; a failure partway leaves
                    ' earlier rows already renumbered.
                    modify_PC_FlagAndIndex(sysParams, dr("BPRECESS_C_ID").ToString(), "0", index.ToString)
                    index = index + 1
                Next
            End If
            ' The returned ds is not touched by the updates above, so its BPROCESS_C_INDEX values
            ' are the ones read before renumbering.
            Return ds
        Catch ex As System.Exception
            Dim strObjectName As String = "Public Function modAuto_PC_Index(ByVal sysParams As String(), ByVal PRECESS_C_PRECESS_ID As String, Optional ByVal booDesc As Boolean = False) As DataSet"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 获取主而项内容的ID值
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PROCESS_C_NAME"></param>
    ''' <param name="PRECESS_C_PRECESS_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_P_ContentID(ByVal sysParams() As String, ByVal PROCESS_C_NAME As String, ByVal PRECESS_C_PRECESS_ID As String) As String
        ' Returns "" when no flag "0" item of the process has this exact name.
        Dim strContentID As String = ""
        Try
            Call Initialize(sysParams)
            Dim DS As DataSet
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem

            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_PRECESS_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = PRECESS_C_PRECESS_ID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_NAME"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = PROCESS_C_NAME
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_FLAG"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = "0"
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)

            ' There is no order clause, so when several flag "0" items share the name, which one
            ' is first is left to the query.
            DS = MyBase.Search(sysParams, conds)
            If DS.Tables(0).Rows.Count > 0 Then
                strContentID = DS.Tables(0).Rows(0)("BPRECESS_C_ID").ToString()
            End If

        Catch ex As System.Exception
            Dim strObjectName As String = "Public Function Get_P_ContentID(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
        Return strContentID
    End Function
    ''' <summary>
    ''' 修改主而项内容
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_ID"></param>
    ''' <param name="PROCESS_C_NAME"></param>
    ''' <param name="PROCESS_C_STATUS"></param>
    ''' <param name="PROCESS_C_TYPE"></param>
    ''' <remarks></remarks>
    Public Sub modify_P_Content(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, ByVal PROCESS_C_NAME As String, ByVal PROCESS_C_STATUS As String, ByVal PROCESS_C_TYPE As String, ByVal PROCESS_C_KIND As String, ByVal PROCESS_C_REMARK As String)
        ' Overwrites name, status, type, kind and remark of the item found by ID; code, process
        ' ID, index, flag and the E_ columns are left as stored.
        Try
            Dim DS As DataSet
            Dim fdc As FieldCollection = New FieldCollection
            Dim fd As Field

            fd = New Field
            fd.FldName = "BPRECESS_C_ID"
            fd.FldDataType = FieldDataType.FldString
            fd.FldValue = PRECESS_C_ID
            fdc.Add(fd)
            DS = MyBase.GetItemByKey(sysParams, fdc)
            If DS.Tables(0).Rows.Count > 0 Then
                DS.Tables(0).Rows(0).BeginEdit()
                ' Every one of the five columns is assigned, so passing an empty string clears
                ' that column rather than keeping its value.
                DS.Tables(0).Rows(0).Item("BPROCESS_C_NAME") = PROCESS_C_NAME
                DS.Tables(0).Rows(0).Item("BPROCESS_C_STATUS") = PROCESS_C_STATUS
                DS.Tables(0).Rows(0).Item("BPROCESS_C_TYPE") = PROCESS_C_TYPE
                DS.Tables(0).Rows(0).Item("BPROCESS_C_KIND") = PROCESS_C_KIND
                DS.Tables(0).Rows(0).Item("BPROCESS_C_REMARK") = PROCESS_C_REMARK

                DS.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, DS)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            ' The label passed to PreHandleBllException names a different method than this one.
            Dim strObjectName As String = "Public Sub modify_PC_Group(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' 更新状态
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_ID"></param>
    ''' <param name="PROCESS_C_STATUS"></param>
    ''' <remarks></remarks>
    Public Sub modify_PC_Status(ByVal sysParams() As String, ByVal PRECESS_C_ID As String, ByVal PROCESS_C_STATUS As String)
        ' Changes only BPROCESS_C_STATUS of the item found by ID and raises ACException
        ' "01.002.00003" when the ID is not found.
        Try
            Dim DS As DataSet
            Dim fdc As FieldCollection = New FieldCollection
            Dim fd As Field

            fd = New Field
            fd.FldName = "BPRECESS_C_ID"
            fd.FldDataType = FieldDataType.FldString
            fd.FldValue = PRECESS_C_ID
            fdc.Add(fd)
            DS = MyBase.GetItemByKey(sysParams, fdc)
            If DS.Tables(0).Rows.Count > 0 Then
                DS.Tables(0).Rows(0).BeginEdit()
                DS.Tables(0).Rows(0).Item("BPROCESS_C_STATUS") = PROCESS_C_STATUS
                DS.Tables(0).Rows(0).EndEdit()
                MyBase.Update(sysParams, DS)
            Else
                Throw New ACException(sysParams, "01.002.00003")
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "Public Sub modify_P_Content(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
    End Sub
  
    ''' <summary>
    ''' 获取设备事件内容
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="PRECESS_C_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_PC_Content(ByVal sysParams() As String, ByVal PRECESS_C_ID As String) As DataSet
        ' Returns the item with this ID only while its flag is "0"; otherwise the DataSet's table
        ' is empty.
        Dim ds As DataSet
        Dim strID As String = ""
        Try
            Call Initialize(sysParams)
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem
            opt = New ConditionItem
            opt.FldName = "BPROCESS_C_FLAG"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = "0"
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_ID"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = PRECESS_C_ID
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            ' The result is the raw Search DataSet, so callers must check the row count
            ' themselves.
            ds = MyBase.Search(sysParams, conds)

        Catch ex As System.Exception
            Dim strObjectName As String = "Public Function Get_PC_Content(ByVal sysParams As String()"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' 根据编号获取主键ID
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="BPRECESS_C_CODE"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_PRECESS_C_ID(ByVal sysParams() As String, ByVal BPRECESS_C_CODE As String) As String
        ' Resolves a code to its BPRECESS_C_ID, returning "" when the code is not found.
        Dim DS As DataSet
        Dim strID As String = ""
        Try
            Call Initialize(sysParams)
            Dim conds As ConditionCollection = New ConditionCollection
            Dim opt As ConditionItem
            opt = New ConditionItem
            opt.FldName = "BPRECESS_C_CODE"
            opt.FldDataType = FieldDataType.FldString
            opt.FldValue = BPRECESS_C_CODE
            opt.CompareOp = CompareOp.Equal
            opt.LogicOp = LogicOp.And
            conds.Add(opt)
            ' No flag condition is added, so the lookup also finds items whose flag is not "0",
            ' and the first row is used when a code matches more than one.
            DS = MyBase.Search(sysParams, conds)
            If DS.Tables(0).Rows.Count > 0 Then
                strID = DS.Tables(0).Rows(0)("BPRECESS_C_ID").ToString()
            End If
        Catch ex As System.Exception
            Dim strObjectName As String = "Public Function Get_PRECESS_C_ID(ByVal sysParams As String(), ByVal BPRECESS_C_CODE As String) As String"
            PreHandleBllException(sysParams, Me, strObjectName, ex)
            Throw ex
        End Try
        Return strID
    End Function

End Class
