''' <summary>
''' Holds the settings of one control as a property bag with no behaviour. It stores text for name,
''' label, type, value, code, the value and code table details, apply name, data types, comparison
''' operator and query, plus a grid column and row and an empty-check flag. Every property reads and
''' writes its backing field directly, except CtlRow, which converts between String and Integer. The
''' class does not override Equals, so ControlCollection matches instances by reference.
''' </summary>
<Serializable()> _
Public Class ControlConditionItem


#Region "private data members"
    ''' <summary>
    ''' Most string fields start as empty strings, but m_ctlType, m_dataType, m_fldDataType and
    ''' m_compareOp start as Nothing, so readers of those four must handle Nothing until they are
    ''' set.
    ''' </summary>
    Private m_ctlName As String = ""
    Private m_ctlLabel As String = ""
    Private m_ctlType As String
    Private m_dataType As String
    Private m_ctlValue As String = ""
    Private m_ctlCode As String = ""
    Private m_ctlValueTable As String = ""
    Private m_ctlValueID As String = ""
    Private m_ctlValueValue As String = ""
    Private m_ctlCodeTable As String = ""
    Private m_ctlCodeID As String = ""
    Private m_ctlCodeValue As String = ""
    Private m_ctlApplyName As String = ""
    ''' <summary>
    ''' Column and row both default to 0 on a new item.
    ''' </summary>
    Private m_ctlCol As Integer = 0
    Private m_ctlRow As Integer = 0
    Private m_fldDataType As String
    Private m_compareOp As String
    ''' <summary>
    ''' EmptyCheck starts as True, so a new item has it switched on unless a caller sets it to
    ''' False.
    ''' </summary>
    Private m_EmptyCheck As Boolean = True
    Private m_Query As String = ""
#End Region


#Region "Proterties"

    ''' <summary>
    ''' The query text is stored exactly as given; this class neither checks nor runs it.
    ''' </summary>
    Public Property CtlQuery() As String
        Get
            Return m_Query
        End Get
        Set(ByVal Value As String)
            m_Query = Value
        End Set
    End Property

    Public Property EmptyCheck() As Boolean
        Get
            Return m_EmptyCheck
        End Get
        Set(ByVal Value As Boolean)
            m_EmptyCheck = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike CtlRow, CtlCol is exposed as an Integer with no conversion.
    ''' </summary>
    Public Property CtlCol() As Integer
        Get
            Return m_ctlCol
        End Get
        Set(ByVal Value As Integer)
            m_ctlCol = Value
        End Set
    End Property
    ''' <summary>
    ''' CtlRow stores an Integer but is typed as String. The getter formats with CStr, so 3 becomes
    ''' "3". The setter parses with CInt, so "3" stores 3, "2.5" rounds to 2 by banker's rounding,
    ''' and a non-numeric string throws InvalidCastException.
    ''' </summary>
    Public Property CtlRow() As String
        Get
            Return CStr(m_ctlRow)
        End Get
        Set(ByVal Value As String)
            m_ctlRow = CInt(Value)
        End Set
    End Property
    Public Property CtlName() As String
        Get
            Return m_ctlName
        End Get
        Set(ByVal Value As String)
            m_ctlName = Value
        End Set
    End Property
    Public Property CtlLabel() As String
        Get
            Return m_ctlLabel
        End Get
        Set(ByVal Value As String)
            m_ctlLabel = Value
        End Set
    End Property
    Public Property CtlValue() As String
        Get
            Return m_ctlValue
        End Get
        Set(ByVal Value As String)
            m_ctlValue = Value
        End Set
    End Property

    Public Property CtlCode() As String
        Get
            Return m_ctlCode
        End Get
        Set(ByVal Value As String)
            m_ctlCode = Value
        End Set
    End Property
    Public Property CtlType() As String
        Get
            Return m_ctlType
        End Get
        Set(ByVal Value As String)
            m_ctlType = Value
        End Set
    End Property

    Public Property DataType() As String
        Get
            Return m_dataType
        End Get
        Set(ByVal Value As String)
            m_dataType = Value
        End Set
    End Property

    ''' <summary>
    ''' The value table, ID and value properties here, and the code table, ID and value properties
    ''' below, are stored independently; nothing in this class keeps them consistent with CtlValue
    ''' or CtlCode.
    ''' </summary>
    Public Property CtlValuetable() As String
        Get
            Return m_ctlValueTable
        End Get
        Set(ByVal Value As String)
            m_ctlValueTable = Value
        End Set
    End Property

    Public Property CtlValueID() As String
        Get
            Return m_ctlValueID
        End Get
        Set(ByVal Value As String)
            m_ctlValueID = Value
        End Set
    End Property


    Public Property CtlValueValue() As String
        Get
            Return m_ctlValueValue
        End Get
        Set(ByVal Value As String)
            m_ctlValueValue = Value
        End Set
    End Property

    Public Property CtlCodetable() As String
        Get
            Return m_ctlCodeTable
        End Get
        Set(ByVal Value As String)
            m_ctlCodeTable = Value
        End Set
    End Property

    Public Property CtlCodeID() As String
        Get
            Return m_ctlCodeID
        End Get
        Set(ByVal Value As String)
            m_ctlCodeID = Value
        End Set
    End Property


    Public Property CtlCodeValue() As String
        Get
            Return m_ctlCodeValue
        End Get
        Set(ByVal Value As String)
            m_ctlCodeValue = Value
        End Set
    End Property

    Public Property CtlApplyName() As String
        Get
            Return m_ctlApplyName
        End Get
        Set(ByVal Value As String)
            m_ctlApplyName = Value
        End Set
    End Property
    ''' <summary>
    ''' FldDataType is a free-form String here, unlike Field.FldDataType, which uses the
    ''' FieldDataType type.
    ''' </summary>
    Public Property FldDataType() As String
        Get
            Return m_fldDataType
        End Get
        Set(ByVal Value As String)
            m_fldDataType = Value
        End Set
    End Property


    ''' <summary>
    ''' The comparison operator is held as plain text with no check against a set of allowed
    ''' operators, and it starts as Nothing.
    ''' </summary>
    Public Property CompareOp() As String
        Get
            Return m_compareOp
        End Get
        Set(ByVal Value As String)
            m_compareOp = Value
        End Set
    End Property


#End Region


End Class
