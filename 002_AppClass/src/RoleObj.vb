''' <summary>
''' Reads and adds TROLE_OBJ rows that link a role, site, object and object catalog. GetRoleOBJ
''' searches by ROLEO_ROLE alone, with no site condition. Add_ROLE_OBJ fills one row from the layout
''' GetStruct returns and passes it to Add.
''' </summary>
Public Class RoleOBJ
    Inherits DBCommon.DBase

    Public Sub New()
        MyBase.New("TROLE_OBJ")
        ' Sets m_TableName to the same name already given to the base constructor.
        m_TableName = "TROLE_OBJ"
    End Sub
    ''' <summary>
    ''' 获得某个角色的Obj
    ''' </summary>
    ''' <param name="sysParams">数组</param>
    ''' <param name="ROLEO_ROLE">roleID</param>
    ''' <returns>dataset</returns>
    Public Function GetRoleOBJ(ByVal sysParams() As String, ByVal ROLEO_ROLE As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem

            Con.FldName = "ROLEO_ROLE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = ROLEO_ROLE
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            Return Me.Search(sysParams, Cons)

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "public DataSet GetRoleByUser(string[] sysParams, string userID)", ex)
            Throw ex
        End Try
    End Function

    '添加TROLE_OBJ数据
    Public Function Add_ROLE_OBJ(ByVal sysParams() As String, ByVal ROLEO_ROLE As String, ByVal ROLEO_SITE As String, ByVal ROLEO_OBJECT As String, ByVal ROLEO_OBJECT_CATALOG As String) As DataSet
        ' There is no Try block here, so GetStruct or Add failures reach the caller without
        ' PreHandleBllException. All four columns are written exactly as given, empty strings
        ' included.
        Dim ds As DataSet = Me.GetStruct(sysParams)
        Dim newRow As DataRow
        newRow = ds.Tables(0).NewRow
        newRow("ROLEO_ROLE") = ROLEO_ROLE
        newRow("ROLEO_SITE") = ROLEO_SITE
        newRow("ROLEO_OBJECT") = ROLEO_OBJECT
        newRow("ROLEO_OBJECT_CATALOG") = ROLEO_OBJECT_CATALOG
        ds.Tables(0).Rows.Add(newRow)
        Return Me.Add(sysParams, ds)
    End Function

End Class
