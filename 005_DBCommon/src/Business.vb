' Provides a business-layer base class, DBase, that serves one database table through a DalBase
' object, plus the ACException error type and the ConditionItem search-condition holder. Every
' public DBase operation first calls Initialize(sysParams), which creates the DalBase once and
' keeps it in m_dalBase for all later calls on the same instance. The writes (Add, Delete,
' BusinessDelete, Update) run an overridable before hook, the data call and an after hook inside
' one TransactionScope, and rethrow failures as an ACException. The reads delegate directly to
' DalBase and rethrow the original exception. Failures in both kinds of call are first logged
' through PreHandleBllException.
Imports System.Text
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Transactions
Imports System.ComponentModel

'数据操作基类
Public Class DBase

    '数据操作类
    Protected m_dalBase As DalBase = Nothing
    '表名
    Protected m_TableName As String = String.Empty

    ''' <summary>
    ''' Only records the table name, so constructing a DBase never touches the database; the
    ''' data-access object is built lazily by the first operation.
    ''' </summary>
    Public Sub New(ByVal TableName As String)
        m_TableName = TableName
    End Sub

    '向数据库表插入一条记录
    Public Overridable Function Add(ByVal sysParams() As String, ByVal ds As DataSet) As DataSet

        ' The scope makes AddBefore, the insert and AddAfter one unit: any database work that a
        ' derived hook does joins the same ambient transaction and is rolled back if a later step
        ' throws, because Complete is then never reached.
        Using myTransaction As New TransactionScope
            Try
                Initialize(sysParams)
                ' Debug.Assert is evaluated only in debug builds, so a derived Initialize that
                ' leaves m_dalBase as Nothing fails here in debug builds and with a
                ' NullReferenceException on the next line in release builds.
                Debug.Assert(Not m_dalBase Is Nothing)
                AddBefore(sysParams, ds)
                Dim dv As DataSet = m_dalBase.Add(sysParams, ds)
                AddAfter(sysParams, ds)
                ' Complete only marks the transaction as ready to commit; the actual commit
                ' happens when the scope is disposed, after the DataSet returned by the data layer
                ' has been captured.
                myTransaction.Complete()
                Return dv
            Catch ex As Exception
                Dim methodInfo As String = "DataSet Add(string[] sysParams,DataSet ds)"
                PreHandleBllException(sysParams, Me, methodInfo, ex)
                ' The new ACException is built from the text of the caught exception only, so
                ' callers see the message but not the original exception type or stack; the full
                ' exception is what PreHandleBllException wrote to the log.
                Throw (New ACException(ex.Message))
            Finally
                ' Disposing a scope whose Complete was not called rolls the transaction back; on
                ' the success path Complete has already run, so disposal commits.
                myTransaction.Dispose()
            End Try
        End Using

    End Function

    '添加前触发事件
    Protected Overridable Sub AddBefore(ByVal sysParams() As String, ByVal ds As DataSet)

    End Sub

    '添加后触发事件
    Protected Overridable Sub AddAfter(ByVal sysParams() As String, ByVal ds As DataSet)

    End Sub

    '删除数据库表一条记录(不删除业务主键记录)
    ' 修改为不返回数据，因为技术主键是自动增长的，不应该对其进行更新
    Public Overridable Function Delete(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        ' Follows the same transactional pattern as Add with the DeleteBefore and DeleteAfter
        ' hooks. The method never returns False: it either commits and returns True or throws an
        ' ACException.
        Using myTransaction As New TransactionScope
            Try
                Initialize(sysParams)
                Debug.Assert(Not m_dalBase Is Nothing)
                '删除前触发事件
                DeleteBefore(sysParams, fldCol)
                '删除数据
                m_dalBase.Delete(sysParams, fldCol)
                '删除后触发事件
                DeleteAfter(sysParams, fldCol)
                myTransaction.Complete()
                ' The result of m_dalBase.Delete is discarded, so True means only that no
                ' exception occurred, not that a row was found.
                Return True
            Catch ex As Exception
                Dim methodInfo As String = "bool Delete(string[] sysParams,FieldCollection fldCol)"
                PreHandleBllException(sysParams, Me, methodInfo, ex)
                Throw (New ACException(ex.Message))
            Finally
                myTransaction.Dispose()

            End Try
        End Using

    End Function

    '删除前触发事件（默认不执行任何操作）
    Protected Overridable Sub DeleteBefore(ByVal sysParams() As String, ByVal fldCol As FieldCollection)

    End Sub

    '删除后触发事件(默认不执行任何操作)
    Protected Overridable Sub DeleteAfter(ByVal sysParams() As String, ByVal fldCol As FieldCollection)

    End Sub

    '删除数据库表一条记录（删除包括业务主键的记录）
    Public Overridable Function BusinessDelete(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        ' Uses the same transaction and hook sequence as Delete but calls the data layer's
        ' BusinessDelete and the separate BusinessDeleteBefore and BusinessDeleteAfter hooks, so
        ' overriding one set of hooks does not affect the other delete path.
        Using myTransaction As New TransactionScope
            Try
                Initialize(sysParams)
                Debug.Assert(Not m_dalBase Is Nothing)
                '删除前触发事件
                BusinessDeleteBefore(sysParams, fldCol)
                '删除数据
                m_dalBase.BusinessDelete(sysParams, fldCol)
                '删除后触发事件
                BusinessDeleteAfter(sysParams, fldCol)
                myTransaction.Complete()
                Return True
            Catch ex As Exception
                Dim methodInfo As String = "bool BusinessDelete(string[] sysParams,FieldCollection fldCol)"
                PreHandleBllException(sysParams, Me, methodInfo, ex)
                Throw (New ACException(ex.Message))
            Finally
                myTransaction.Dispose()
            End Try
        End Using

    End Function
    '删除前触发事件（默认不执行任何操作）
    Protected Overridable Sub BusinessDeleteBefore(ByVal sysParams() As String, ByVal fldCol As FieldCollection)

    End Sub
    '删除后触发事件(默认不执行任何操作)
    Protected Overridable Sub BusinessDeleteAfter(ByVal sysParams() As String, ByVal fldCol As FieldCollection)

    End Sub

    '更新数据库表的一条记录(不能更新业务主键记录)
    Public Overridable Function Update(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
        ' Uses the same transaction pattern with UpdateBefore and UpdateAfter. Any value that
        ' m_dalBase.Update returns is ignored, and success is reported as True.
        Using myTransaction As New TransactionScope
            Try
                Initialize(sysParams)
                Debug.Assert(Not m_dalBase Is Nothing)
                '更新前触发事件
                UpdateBefore(sysParams, ds)
                '更新数据
                m_dalBase.Update(sysParams, ds)
                '更新后触发事件
                UpdateAfter(sysParams, ds)
                myTransaction.Complete()
                Return True
            Catch ex As Exception
                Dim methodInfo As String = "bool Update(string[] sysParams,DataSet ds)"
                PreHandleBllException(sysParams, Me, methodInfo, ex)
                Throw (New ACException(ex.Message))
            Finally
                myTransaction.Dispose()

            End Try
        End Using

    End Function


    '更新前触发事件（默认不执行任何操作）
    Protected Overridable Sub UpdateBefore(ByVal sysParams() As String, ByVal ds As DataSet)

    End Sub
    '更新后触发事件(默认不执行任何操作)
    Protected Overridable Sub UpdateAfter(ByVal sysParams() As String, ByVal ds As DataSet)

    End Sub


    '通过条件获取表的一条记录
    Public Overridable Function GetItemByKey(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As DataSet
        ' The read methods from here on open no TransactionScope. If the caller already has an
        ' ambient transaction, the data call runs under it. Otherwise it runs without one.
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.GetItemByKey(sysParams, fldCol)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet GetItemByKey(string[] sysParams,FieldCollection fldCol)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            ' A bare Throw rethrows the caught exception with its original type and stack, unlike
            ' the write methods, which wrap the message in a new ACException.
            Throw
        End Try
        Return dv
    End Function
    Public Overridable Function GetItemByBusinessKey(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.GetItemByBusinessKey(sysParams, fldCol)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet GetItemByBusinessKey(string[] sysParams,FieldCollection fldCol)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    '获取主键字段
    Public Function GetpkBusinessFileds(ByVal sysParams() As String) As FieldCollection
        ' This empty collection is only a placeholder; it is replaced by the data layer's result.
        ' The method is not Overridable, so derived classes cannot change how key fields are
        ' looked up.
        Dim fldCol As New FieldCollection
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            fldCol = m_dalBase.GetpkBusinessFileds(sysParams)
        Catch ex As Exception
            Dim methodInfo As String = "FieldCollection GetpkBusinessFileds(string[] sysParams)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return fldCol
    End Function
    ''' <summary>
    ''' Returns the data layer's key-field collection as the counterpart of GetpkBusinessFileds,
    ''' with the same non-overridable wrapping.
    ''' </summary>
    Public Function GetpkFileds(ByVal sysParams() As String) As FieldCollection
        Dim fldCol As New FieldCollection
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            fldCol = m_dalBase.GetpkFileds(sysParams)
        Catch ex As Exception
            Dim methodInfo As String = "FieldCollection GetpkFileds(string[] sysParams)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return fldCol
    End Function

    '获取表所有记录
    Public Overridable Function GetList(ByVal sysParams() As String) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.GetList(sysParams)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet GetList(string[] sysParams)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    ''' <summary>
    ''' pageSize and pageNo are passed through unchecked; how zero, negative or out-of-range values
    ''' are treated is decided entirely by DalBase.GetList.
    ''' </summary>
    Public Overridable Function GetList(ByVal sysParams() As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.GetList(sysParams, pageSize, pageNo)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet GetList(string[] sysParams,int pageSize,int pageNo)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function

    '获取表数据结构
    Public Overridable Function GetStruct(ByVal sysParams() As String) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.GetStruct(sysParams)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet GetStruct(string[] sysParams)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function

    '满足条件的数据返回
    Protected Overridable Function Query(ByVal sysParams() As String, ByVal sqlWhere As String) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Query(sysParams, sqlWhere)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Query(string[] sysParams,string sqlWhere)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    '只返回满足条件的指定列数据返回
    Protected Overridable Function Query(ByVal sysParams() As String, ByVal sqlWhere As String, ByVal strCols() As String) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Query(sysParams, sqlWhere, strCols)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Query(string[] sysParams,string sqlWhere,string[] strCols)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function

    ''' <summary>
    ''' Combines the raw where text with paging; both are forwarded to DalBase.Query unchanged.
    ''' </summary>
    Protected Overridable Function Query(ByVal sysParams() As String, ByVal sqlWhere As String, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Query(sysParams, sqlWhere, pageSize, pageNo)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Query(string[] sysParams,string sqlWhere,int pageSize,int pageNo)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function

    Public Overridable Function IsPkBusinessExist(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        Dim flag As Boolean
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            flag = m_dalBase.IsPkBusinessExist(sysParams, fldCol)
        Catch ex As Exception
            ' The logged label reads "bool IsPkExist", so this is the text to search for in the
            ' log when this method fails.
            Dim methodInfo As String = "bool IsPkExist(string[] sysParams,FieldCollection fldCol)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return flag
    End Function

    Public Overridable Function IsDataValid(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
        Dim flag As Boolean
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            flag = m_dalBase.IsDataValid(sysParams, ds)
        Catch ex As Exception
            Dim methodInfo As String = "bool IsDataValid(string[] sysParams,DataSet ds)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return flag
    End Function
    Public Overridable Function IsCanBeDeleted(ByVal sysParams() As String, ByVal fldCol As FieldCollection) As Boolean
        Dim flag As Boolean
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            flag = m_dalBase.IsCanBeDeleted(sysParams, fldCol)
        Catch ex As Exception
            Dim methodInfo As String = "bool IsCanBeDeleted(string[] sysParams,DataSet ds)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return flag
    End Function

    '初始化
    Public Overridable Sub Initialize(ByVal sysParams() As String)
        ' The Nothing check makes creation happen only once per instance. For example, if the
        ' first call passes parameters A and a later call passes B, the data object keeps using A.
        ' A derived class can assign m_dalBase before the first call, or override this method, to
        ' supply its own data-access object.
        If m_dalBase Is Nothing Then
            m_dalBase = New DalBase(sysParams, m_TableName)
        End If
    End Sub
    ''' <summary>
    ''' 用一组条件对象进行查询
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="conCol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Search(ByVal sysParams() As String, ByVal conCol As ConditionCollection) As DataSet
        ' Forwards the condition collection to DalBase.Search, which builds and runs the query
        ' from it; a Nothing collection is passed on as is.
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Search(sysParams, conCol)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Search(string[] sysParams,string sqlWhere,int pageSize,int pageNo)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    ''' <summary>
    ''' 用一组条件对象进行查询
    ''' </summary>
    ''' <param name="sysParams">
    ''' 系统参数
    ''' </param>
    ''' <param name="conCol">
    ''' 条件对象集
    ''' </param>
    ''' <param name="strTop">
    ''' TOP列表
    ''' </param>
    ''' <param name="strGroup">
    ''' 分组列表
    ''' </param>
    ''' <param name="strOrder">
    ''' 排序列表
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Search(ByVal sysParams() As String, ByVal conCol As ConditionCollection, ByVal strTop As String, ByVal strGroup As String, ByVal strOrder As String) As DataSet
        ' The TOP, GROUP and ORDER texts are handed over unchanged as strings, and DalBase decides
        ' how they are placed into the generated query.
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Search(sysParams, conCol, strTop, strGroup, strOrder)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Search(string[] sysParams,string sqlWhere,int pageSize,int pageNo)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    ''' <summary>
    ''' 用一组条件对象进行查询，只返回指定的字段
    ''' </summary>
    ''' <param name="sysParams">
    ''' 系统参数
    ''' </param>
    ''' <param name="conCol">
    ''' 条件对象
    ''' </param>
    ''' <param name="strCols">
    ''' 字段列表
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Search(ByVal sysParams() As String, ByVal conCol As ConditionCollection, ByVal strCols() As String) As DataSet
        ' Limits the returned columns to the names in strCols while filtering with the condition
        ' objects.
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Search(sysParams, conCol, strCols)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Search(string[] sysParams,string sqlWhere,string[] strCols)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    ''' <summary>
    ''' 用一组条件对象分页查询
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="conCol"></param>
    ''' <param name="pageSize"></param>
    ''' <param name="pageNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Search(ByVal sysParams() As String, ByVal conCol As ConditionCollection, ByVal pageSize As Integer, ByVal pageNo As Integer) As DataSet
        ' Combines the condition objects with paging, forwarding pageSize and pageNo unchanged.
        Dim dv As DataSet
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            dv = m_dalBase.Search(sysParams, conCol, pageSize, pageNo)
        Catch ex As Exception
            Dim methodInfo As String = "DataSet Search(string[] sysParams,ConditionCollection conCol,int pageSize,int pageNo)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw
        End Try
        Return dv
    End Function
    ''' <summary>
    ''' Returns the data layer's count for the whole table. On failure the value is never returned
    ''' because the exception is rethrown after logging.
    ''' </summary>
    Public Overridable Function GetRecordCount(ByVal sysParams() As String) As Integer
        Dim allCountNum As Integer
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            allCountNum = m_dalBase.GetRecordCount(sysParams)
        Catch ex As Exception
            Dim methodInfo As String = "int GetRecordCount(string[] sysParams)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw

        End Try
        Return allCountNum
    End Function
    ''' <summary>
    ''' Counts only the rows that match the conditions, which lets a caller pair it with the paged
    ''' Search to work out the number of pages.
    ''' </summary>
    Public Overridable Function GetRecordCount(ByVal sysParams() As String, ByVal conCol As ConditionCollection) As Integer
        Dim allCountNum As Integer
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            allCountNum = m_dalBase.GetRecordCount(sysParams, conCol)
        Catch ex As Exception
            Dim methodInfo As String = "int GetRecordCount(string[] sysParams,ConditionCollection conCol)"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
            Throw

        End Try
        Return allCountNum
    End Function
    '业务处理异常记入日志
    Public Function PreHandleBllException(ByVal sysParams() As String, ByVal raiseErrorObject As Object, ByVal methodInfo As String, ByVal ex As Exception) As Exception
        ' Builds the log label as the full type name, a hyphen and the method text; for example,
        ' type "Shop.Order" and "bool Update(...)" give "Shop.Order-bool Update(...)".
        ' raiseErrorObject must not be Nothing, or GetType throws inside the caller's Catch block
        ' and that exception replaces the one being logged.
        Dim raiseErrorObjectInfo As String = raiseErrorObject.GetType().FullName
        raiseErrorObjectInfo &= "-" & methodInfo
        ApplicationLog.WriteToFile(sysParams, ex, raiseErrorObjectInfo, Nothing)
        ' Returns the same exception it was given so a caller could write Throw
        ' PreHandleBllException(...); the callers in this class ignore the return value and throw
        ' on their own.
        Return ex
    End Function

    '获取UI字段的表
    Public Overridable Function getChsFieldTable(ByVal sysParams() As String, ByRef strField As String, ByVal conCol As ConditionCollection) As DataSet
        ' Starts as Nothing because this method, unlike the others, does not rethrow: on failure
        ' it logs and returns Nothing, so callers must check the result.
        Dim dv As DataSet = Nothing
        Try
            Initialize(sysParams)
            Debug.Assert(Not m_dalBase Is Nothing)
            ' strField is passed ByRef all the way down, so the data layer may change the caller's
            ' variable as well as the returned table.
            dv = m_dalBase.getUIFieldTable(sysParams, strField, m_TableName, conCol)
        Catch ex As Exception
            Dim methodInfo As String = "Public Overridable Function getChsFieldTable(ByVal sysParams As String(), ByVal strField As String) As DataSet"
            PreHandleBllException(sysParams, Me, methodInfo, ex)
        End Try
        Return dv
    End Function
End Class

''' <summary>
''' Stores its own message, inner exception, machine name, creation time and extra name/value data
''' in private fields. The base class is always constructed without a message, which is why Message
''' is overridden to return m_message.
''' </summary>
<Serializable()> _
Public Class ACException
    Inherits ApplicationException

    Private m_message As String
    Private m_innerException As Exception
    Private m_machineName As String
    ''' <summary>
    ''' Set by the field initializer when the object is created, in local time; the deserialization
    ''' constructor overwrites it with the serialized value.
    ''' </summary>
    Private m_createdDateTime As DateTime = DateTime.Now
    ''' <summary>
    ''' Always created empty and exposed by reference, so code that catches the exception can add
    ''' entries that then travel with it through serialization.
    ''' </summary>
    Private m_additionalInformation As New System.Collections.Specialized.NameValueCollection

    ''' <summary>
    ''' Uses the given text as the message unchanged; this is the constructor that DBase's write
    ''' methods use with the caught exception's message.
    ''' </summary>
    Public Sub New(ByVal errorMessage As String)
        MyBase.New()
        InitializeEnvironmentInformation()
        m_message = errorMessage

    End Sub
    ''' <summary>
    ''' 根据错误信息代码从本地化资源管理器中调用出错误信息
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="errorCode">本地化资源中的错误代码名称</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String)
        MyBase.New()
        InitializeEnvironmentInformation()
        ' Reads the message text from ResourceCenter by error code, using sysParams for the
        ' lookup; no other text is added.
        m_message = ResourceCenter.ReadErrorMessage(sysParams, errorCode)
    End Sub
    ''' <summary>
    '''当要添加自定义信息时使用ACException类的此构造函数。
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="errorCode">本地化资源中的错误代码名称</param>
    ''' <param name="errorMessage">自定义错误信息</param>
    ''' <param name="isPrefix">自定义错误信息置于错误信息开始还是结尾。
    ''' 如果为true,则自定义信息置于错误信息前;false则置于错误信息后
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal errorMessage As String, ByVal isPrefix As Boolean)
        MyBase.New()
        InitializeEnvironmentInformation()
        m_message = ResourceCenter.ReadErrorMessage(sysParams, errorCode)
        ' A Nothing custom message is treated as empty so that the Trim call below cannot fail.
        If errorMessage Is Nothing Then
            errorMessage = String.Empty
        End If
        ' Attaches the trimmed custom text on one side of the resource text. For example, with
        ' resource text "Save failed" and errorMessage " Order 7 ", True gives "Order 7Save
        ' failed" and False gives "Save failedOrder 7"; no separator is inserted.
        If isPrefix Then
            m_message = errorMessage.Trim & m_message
        Else
            m_message = m_message & errorMessage.Trim
        End If
    End Sub
    ''' <summary>
    ''' 当要添加前面和后面也要添加自定义信息时使用ACException类的此构造函数。
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="errorCode"></param>
    ''' <param name="prefixErrorMessage"></param>
    ''' <param name="suffixErrorMessage"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal prefixErrorMessage As String, ByVal suffixErrorMessage As String)

        MyBase.New()
        InitializeEnvironmentInformation()

        ' Both custom parts default to empty when Nothing, so either side may be omitted.
        If prefixErrorMessage Is Nothing Then
            prefixErrorMessage = String.Empty
        End If
        If suffixErrorMessage Is Nothing Then
            suffixErrorMessage = String.Empty
        End If

        m_message = ResourceCenter.ReadErrorMessage(sysParams, errorCode)
        ' For example, prefix " [Order] " and suffix " !" around resource text "not found" give
        ' "[Order]not found!", since each part is trimmed and joined without spaces.
        m_message = prefixErrorMessage.Trim & m_message & suffixErrorMessage.Trim

    End Sub
    ''' <summary>
    ''' 当要添加内部异常（innerException）信息时使用ACException类的此构造函数。
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="errorCode"></param>
    ''' <param name="innerException"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal innerException As Exception)
        MyBase.New()
        InitializeEnvironmentInformation()
        m_message = ResourceCenter.ReadErrorMessage(sysParams, errorCode)
        ' The inner exception is kept only in this class's own field. The base Exception is
        ' constructed without one, so code that reads InnerException through an Exception-typed
        ' reference gets the base value instead of this field.
        m_innerException = innerException
    End Sub
    ''' <summary>
    ''' 当要添加自定义信息和内部异常信息时使用ACException类的此构造函数。
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="errorCode"></param>
    ''' <param name="errorMessage"></param>
    ''' <param name="isPrefix"></param>
    ''' <param name="innerException"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal errorMessage As String, ByVal isPrefix As Boolean, ByVal innerException As Exception)
        MyBase.New()
        InitializeEnvironmentInformation()
        m_message = ResourceCenter.ReadErrorMessage(sysParams, errorCode)
        If errorMessage Is Nothing Then
            errorMessage = String.Empty
        End If
        If isPrefix Then
            m_message = errorMessage.Trim & m_message
        Else
            m_message = m_message & errorMessage.Trim
        End If

        ' Combines the one-sided custom text of the four-argument constructor with an inner
        ' exception stored in this class's field.
        m_innerException = innerException
    End Sub

    ''' <summary>
    '''当要添加自定义信息和内部异常信息时使用ACException类的此构造函数。
    ''' </summary>
    ''' <param name="sysParams"></param>
    ''' <param name="errorCode"></param>
    ''' <param name="prefixErrorMessage"></param>
    ''' <param name="suffixErrorMessage"></param>
    ''' <param name="innerException"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal prefixErrorMessage As String, ByVal suffixErrorMessage As String, ByVal innerException As Exception)
        MyBase.New()
        InitializeEnvironmentInformation()

        If prefixErrorMessage Is Nothing Then
            prefixErrorMessage = String.Empty
        End If
        If suffixErrorMessage Is Nothing Then
            suffixErrorMessage = String.Empty
        End If

        m_message = ResourceCenter.ReadErrorMessage(sysParams, errorCode)
        ' The same two-sided joining as the four-argument version, followed by storing the inner
        ' exception.
        m_message = prefixErrorMessage.Trim & m_message & suffixErrorMessage.Trim

        m_innerException = innerException
    End Sub
    ''' <summary>
    ''' Restores every field under the same key names that GetObjectData writes; renaming a key on
    ''' one side alone would make deserialization fail.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        m_message = info.GetString("m_message")
        m_innerException = DirectCast(info.GetValue("m_innerException", GetType(Exception)), Exception)
        m_machineName = info.GetString("m_machineName")
        m_createdDateTime = DirectCast(info.GetValue("m_createdDateTime", GetType(DateTime)), DateTime)
        m_additionalInformation = DirectCast(info.GetValue("m_additionalInformation", GetType(System.Collections.Specialized.NameValueCollection)), System.Collections.Specialized.NameValueCollection)
    End Sub
    ''' <summary>
    ''' The resource text is used as a composite format string. For example, "{0} of {1}" with "3"
    ''' and "10" gives "3 of 10". String.Format throws a FormatException if the text refers to a
    ''' placeholder index that infoArray does not supply.
    ''' </summary>
    <Description("传入infoArray必须严格匹配信息中置换位")> _
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal ParamArray infoArray() As Object)
        MyBase.New()
        InitializeEnvironmentInformation()
        m_message = String.Format(ResourceCenter.ReadErrorMessage(sysParams, errorCode), infoArray)
    End Sub
    ''' <summary>
    ''' A single-object form of the formatting constructor. When the third argument is typed
    ''' Exception, overload resolution picks the inner-exception constructor instead, so that value
    ''' is not formatted into the message.
    ''' </summary>
    Public Sub New(ByVal sysParams() As String, ByVal errorCode As String, ByVal info As Object)
        MyBase.New()
        InitializeEnvironmentInformation()
        m_message = String.Format(ResourceCenter.ReadErrorMessage(sysParams, errorCode), info)
    End Sub

    ''' <summary>
    ''' Writes this class's fields under fixed key names before letting the base class add its own
    ''' data, so both parts survive a round trip through the serialization constructor.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        info.AddValue("m_message", m_message, GetType(String))
        info.AddValue("m_innerException", m_innerException, GetType(System.Exception))
        info.AddValue("m_machineName", m_machineName, GetType(String))
        info.AddValue("m_createdDateTime", m_createdDateTime, GetType(DateTime))
        info.AddValue("m_additionalInformation", m_additionalInformation, GetType(System.Collections.Specialized.NameValueCollection))
        MyBase.GetObjectData(info, context)

    End Sub
    ''' <summary>
    ''' Returns the stored text rather than the base message, which is never set by these
    ''' constructors.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_message
        End Get
    End Property
    ''' <summary>
    ''' This property hides the base member instead of overriding it, so it returns m_innerException
    ''' only when the object is accessed as an ACException.
    ''' </summary>
    Public ReadOnly Property InnerException() As System.Exception
        Get
            Return m_innerException
        End Get
    End Property
    Public ReadOnly Property MachineName() As String
        Get
            Return m_machineName
        End Get
    End Property
    Public ReadOnly Property CreatedDateTime() As DateTime
        Get
            Return m_createdDateTime
        End Get
    End Property

    Public ReadOnly Property AdditionalInformation() As System.Collections.Specialized.NameValueCollection
        Get
            Return m_additionalInformation
        End Get
    End Property
    ''' <summary>
    ''' Called by every non-serialization constructor; it captures only the machine name, because
    ''' the creation time comes from the field initializer.
    ''' </summary>
    Private Sub InitializeEnvironmentInformation()

        m_machineName = System.Environment.MachineName
    End Sub


End Class

#Region "条件集合"

''' <summary>
''' 条件对象
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ConditionItem

    ''' <summary>
    ''' The brackets default to Zero, while the other enum fields default to whichever member has
    ''' the value 0. This means a newly created condition has no brackets.
    ''' </summary>
    Private m_leftBracket As LeftBracketOp = LeftBracketOp.Zero
    Private m_fldName As String
    Private m_fldDataType As FieldDataType
    Private m_compareOp As CompareOp
    ''' <summary>
    ''' The value is kept as text whatever FldDataType says; any conversion or quoting by type has
    ''' to happen where the condition is turned into a query.
    ''' </summary>
    Private m_fldValue As String
    Private m_rightBracket As RightBracketOp = RightBracketOp.Zero
    Private m_logicOp As LogicOp

    Public Property LeftBracket() As LeftBracketOp
        Get
            Return m_leftBracket
        End Get
        Set(ByVal value As LeftBracketOp)
            m_leftBracket = value
        End Set
    End Property
    Public Property RightBracket() As RightBracketOp
        Get
            Return m_rightBracket
        End Get
        Set(ByVal value As RightBracketOp)
            m_rightBracket = value
        End Set
    End Property
    Public Property FldName() As String
        Get
            Return m_fldName
        End Get
        Set(ByVal value As String)
            m_fldName = value
        End Set
    End Property
    Public Property FldValue() As String
        Get
            Return m_fldValue
        End Get
        Set(ByVal value As String)
            m_fldValue = value
        End Set
    End Property
    Public Property FldDataType() As FieldDataType
        Get
            Return m_fldDataType
        End Get
        Set(ByVal value As FieldDataType)
            m_fldDataType = value
        End Set
    End Property
    Public Property CompareOp() As CompareOp
        Get
            Return m_compareOp
        End Get
        Set(ByVal value As CompareOp)
            m_compareOp = value
        End Set
    End Property
    Public Property LogicOp() As LogicOp
        Get
            Return m_logicOp
        End Get
        Set(ByVal value As LogicOp)
            m_logicOp = value
        End Set
    End Property
End Class
#End Region
