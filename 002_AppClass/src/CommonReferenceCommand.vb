Imports DBCommon
Imports System.Windows.Forms

''' <summary>
''' Pairs a name ComboBox with a value ComboBox. Both are filled row by row from the same query
''' result, so item i in one matches item i in the other, and both must be assigned before
''' Get_SYS_DATA runs.
''' </summary>
Public Class GetCommonData
    Private comName As ComboBox
    ''' <summary>
    ''' Gates the SelectedIndexChanged handler. It stays False while the handler is being rewired
    ''' and is True when a selection should be copied from comName to comValue.
    ''' </summary>
    Private booChange As Boolean = False
    '数据库与控件对应
    Public Property mComName() As ComboBox
        Get
            Return comName
        End Get
        Set(ByVal Value As ComboBox)
            comName = Value
        End Set
    End Property
    Private comValue As ComboBox
    '数据库与控件对应
    Public Property mComValue() As ComboBox
        Get
            Return comValue
        End Get
        Set(ByVal Value As ComboBox)
            comValue = Value
        End Set
    End Property
    ''' <summary>
    ''' The table, query and SQL text are handed unchanged to Common.GetDataSet by Get_SYS_DATA;
    ''' nothing in this class builds or checks them.
    ''' </summary>
    Private strTable As String
    Public Property mStrTable() As String
        Get
            Return strTable
        End Get
        Set(ByVal Value As String)
            strTable = Value
        End Set
    End Property
    Private strQuery As String
    Public Property mStrQuery() As String
        Get
            Return strQuery
        End Get
        Set(ByVal Value As String)
            strQuery = Value
        End Set
    End Property
    Private strSql As String
    Public Property mStrSql() As String
        Get
            Return strSql
        End Get
        Set(ByVal Value As String)
            strSql = Value
        End Set
    End Property
    Private strNameField As String
    '数据库与控件对应
    Public Property mStrNameField() As String
        Get
            Return strNameField
        End Get
        Set(ByVal Value As String)
            strNameField = Value
        End Set
    End Property
    Private strValueField As String
    '数据库与控件对应
    Public Property mStrValueField() As String
        Get
            Return strValueField
        End Get
        Set(ByVal Value As String)
            strValueField = Value
        End Set
    End Property
    Private strName As String
    '所选择的值
    Public Property mStrName() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property
    ''' <summary>
    ''' The value to preselect. Get_SYS_DATA fills it from comValue.Tag when it is empty, then
    ''' compares it with each row's value field.
    ''' </summary>
    Private strValue As String
    '所选择的值
    Public Property mStrValue() As String
        Get
            Return strValue
        End Get
        Set(ByVal Value As String)
            strValue = Value
        End Set
    End Property

    '专家系统中查询
    Public Sub Get_SYS_DATA(ByVal sysParams As String(), Optional ByVal booModufy As Boolean = False, Optional ByVal booUnion As Boolean = True)
        ' Both combos are loaded from the first table of the DataSet, a matching row is chosen,
        ' and the name combo is selected so the handler moves the value combo to the same index.
        Dim dsComm As DataSet
        Dim dr As DataRow
        dsComm = Common.GetDataSet(sysParams, strSql, strTable, strQuery, mStrNameField, mStrValueField)

        Dim MaxRows, index As Integer
        MaxRows = 0
        index = 0
        '给ComboBox指定相应的值.
        If comValue.Tag Is Nothing Then comValue.Tag = ""
        ' A null Tag becomes an empty string first, so this fallback never calls ToString on
        ' Nothing.
        If mStrValue = "" Then mStrValue = comValue.Tag.ToString()

        comName.Items.Clear()
        comValue.Items.Clear()

        '设置类型
        If Not booModufy Then
            ' Without booModufy, both lists are locked to DropDownList so only loaded items can be
            ' picked; with it, the user may also type free text.
            comName.DropDownStyle = ComboBoxStyle.DropDownList
            comValue.DropDownStyle = ComboBoxStyle.DropDownList
        Else
            comName.DropDownStyle = ComboBoxStyle.DropDown
            comValue.DropDownStyle = ComboBoxStyle.DropDown
        End If


        ' Because both Add calls run in the same iteration, comName and comValue always hold the
        ' same number of items in the same order.
        If dsComm.Tables(0).Rows.Count > 0 Then
            dr = dsComm.Tables(0).Rows(0)
            For Each dr In dsComm.Tables(0).Rows
                comName.Items.Add(dr(strNameField).ToString())
                comValue.Items.Add(dr(strValueField).ToString())
                ' Later matches overwrite earlier ones, so the last matching row wins. For values
                ' "01","02","03" and strValue "02", index becomes 1; with no match it stays 0.
                If dr(strValueField).ToString() = strValue Then
                    index = MaxRows
                End If
                MaxRows += 1
            Next
        End If

        booChange = False
        If booUnion Then
            ' Removing before adding keeps repeated calls from stacking several copies of the
            ' handler. With booUnion False, this call does not attach it, but one attached earlier
            ' stays.
            RemoveHandler comName.SelectedIndexChanged, AddressOf comName_SelectedIndexChanged
            AddHandler comName.SelectedIndexChanged, AddressOf comName_SelectedIndexChanged
        End If
        booChange = True
        If comName.Items.Count > 0 Then
            ' This assignment raises SelectedIndexChanged, and since booChange is now True the
            ' handler copies the same index into comValue.
            comName.SelectedIndex = index
        End If
    End Sub
    '设置组合框的值
    '入口参数:数值组合框,名称组合框,显示的设备数值
    Public Sub Set_SYS_DATA(ByVal comV As ComboBox, ByVal comN As ComboBox, ByVal strV As String)
        ' Selects, by position, the item in comV whose text equals strV and puts comN on the same
        ' position. If strV is empty, comV.Tag is used instead.
        Dim i, iInd As Integer
        '代入参数
        If comV.Tag Is Nothing Then comV.Tag = ""
        If strV = "" Then strV = comV.Tag.ToString()

        If comV.Items.Count > 0 Then
            ' Default position in case no item matches.
            comN.SelectedIndex = 0
            ' Each candidate is selected in turn so its Text can be compared. For items "A","B"
            ' and strV "B", i=0 fails, i=1 matches and sets comN to 1.
            For i = 0 To comV.Items.Count - 1
                comV.SelectedIndex = i
                If (comV.Text = strV) Then
                    comN.SelectedIndex = i
                    Exit For
                End If
            Next
            ' When the loop ends without Exit For, i equals Items.Count. For strV "C" against two
            ' items, i is 2, so comV falls back to its first item.
            If i = comV.Items.Count Then comV.SelectedIndex = 0
        End If
    End Sub
#Region "事件"
    Private Sub comName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Keeps the value list aligned with the name list by index. This depends on both lists
        ' having been filled in the same order.
        If booChange Then
            comValue.SelectedIndex = comName.SelectedIndex
        End If
    End Sub
#End Region
End Class
''' <summary>
''' The ListBox counterpart of GetCommonData. It has the same index pairing, but no Tag fallback and
''' no dropdown style setting.
''' </summary>
Public Class GetListData
    Private booChange As Boolean = False
    Private listName As ListBox
    '数据库与控件对应
    Public Property mListName() As ListBox
        Get
            Return listName
        End Get
        Set(ByVal Value As ListBox)
            listName = Value
        End Set
    End Property
    Private listValue As ListBox
    '数据库与控件对应
    Public Property mListValue() As ListBox
        Get
            Return listValue
        End Get
        Set(ByVal Value As ListBox)
            listValue = Value
        End Set
    End Property
    Private strTable As String
    Public Property mStrTable() As String
        Get
            Return strTable
        End Get
        Set(ByVal Value As String)
            strTable = Value
        End Set
    End Property
    Private strQuery As String
    Public Property mStrQuery() As String
        Get
            Return strQuery
        End Get
        Set(ByVal Value As String)
            strQuery = Value
        End Set
    End Property
    Private strSql As String
    Public Property mStrSql() As String
        Get
            Return strSql
        End Get
        Set(ByVal Value As String)
            strSql = Value
        End Set
    End Property
    Private strNameField As String
    '数据库与控件对应
    Public Property mStrNameField() As String
        Get
            Return strNameField
        End Get
        Set(ByVal Value As String)
            strNameField = Value
        End Set
    End Property
    Private strValueField As String
    '数据库与控件对应
    Public Property mStrValueField() As String
        Get
            Return strValueField
        End Get
        Set(ByVal Value As String)
            strValueField = Value
        End Set
    End Property
    Private strName As String
    '所选择的值
    Public Property mStrName() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property
    Private strValue As String
    '所选择的值
    Public Property mStrValue() As String
        Get
            Return strValue
        End Get
        Set(ByVal Value As String)
            strValue = Value
        End Set
    End Property

    '专家系统中查询
    Public Sub Get_SYS_DATA(ByVal sysParams As String(), Optional ByVal booUnion As Boolean = True)
        Dim dsComm As DataSet
        Dim dr As DataRow
        ' Unlike the combo version, empty strings are passed for the name and value fields.
        ' strNameField and strValueField are still read from each row below.
        dsComm = Common.GetDataSet(sysParams, strSql, strTable, strQuery, "", "")

        Dim MaxRows, index As Integer
        MaxRows = 0
        index = 0

        listName.Items.Clear()
        listValue.Items.Clear()

        If dsComm.Tables(0).Rows.Count > 0 Then
            dr = dsComm.Tables(0).Rows(0)
            For Each dr In dsComm.Tables(0).Rows
                listName.Items.Add(dr(strNameField).ToString())
                listValue.Items.Add(dr(strValueField).ToString())
                ' The last row whose value equals strValue decides the initial index; with no
                ' match, the first item is selected.
                If dr(strValueField).ToString() = strValue Then
                    index = MaxRows
                End If
                MaxRows += 1
            Next
        End If

        ' The handler keeps its combo-style name but is wired to listName. Selecting an index
        ' below copies it to listValue.
        booChange = False
        If booUnion Then
            RemoveHandler listName.SelectedIndexChanged, AddressOf comName_SelectedIndexChanged
            AddHandler listName.SelectedIndexChanged, AddressOf comName_SelectedIndexChanged
        End If
        booChange = True
        If listName.Items.Count > 0 Then
            listName.SelectedIndex = index
        End If
    End Sub


#Region "事件"
    Private Sub comName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If booChange Then
            listValue.SelectedIndex = listName.SelectedIndex
        End If
    End Sub
#End Region
End Class
''' <summary>
''' Thin wrappers that set the inherited table name and then call the base data methods.
''' </summary>
Public Class DataCommon
    Inherits DBCommon.DBase
    Public Sub New()
        ' The base class is constructed with an empty string.
        MyBase.New("")
    End Sub

    Public Function Get_DataStruct(ByVal sysParams As String(), ByVal TableName As String) As DataSet

        ' The table name reaches the inherited call only through m_TableName, because GetStruct
        ' receives just sysParams, so it must be assigned first.
        m_TableName = TableName
        Get_DataStruct = MyBase.GetStruct(sysParams)
    End Function
    ''' <summary>
    ''' Follows the same pattern: set m_TableName, then look up rows by the keys in fc.
    ''' </summary>
    Public Function Get_DataItemByKey(ByVal sysParams As String(), ByVal TableName As String, ByVal fc As FieldCollection) As DataSet
        m_TableName = TableName
        Get_DataItemByKey = MyBase.GetItemByKey(sysParams, fc)
    End Function
    Public Function del_TableValue(ByVal sysParams As String(), ByVal Table As String, ByVal Field As String, ByVal Value As String) As Boolean
        Dim bolRecord As Boolean = False
        Dim myFunctionName As String
        Try
            ' Deletes every row whose Field equals Value. Single quotes in Value are doubled so it
            ' stays inside the quoted literal; Table and Field are inserted as given.
            Common.GetDataSet(sysParams, "delete from " & Table & " where " & Field & "='" & Replace(Value, "'", "''") & "'", "", "", "", "")
            bolRecord = True
        Catch exp As Exception
            myFunctionName = "Public Function del_TFORM_CONFIG(ByVal sysParams As String(), ByVal FC_ID As String) As Boolean"
            ' The exception is passed to PreHandleBllException and then rethrown, so callers still
            ' see the failure.
            PreHandleBllException(sysParams, Me, myFunctionName, exp)
            Throw exp
        End Try

        ' This is True whenever it is reached, since a failure leaves through the rethrow rather
        ' than by returning False.
        del_TableValue = bolRecord
    End Function
End Class
