' Stand-in for the data web service that DBBase's localhost.WebService proxy calls in C/S and B/S
' mode (SOAP, namespace http://tempuri.org/). Each method does its work through DBCommon's DbUtil,
' the same calls direct mode makes. Hosted by xsp4 (stubs/start-webservice.sh).
Imports System.Web.Services
Imports DBCommon

<WebService([Namespace]:="http://tempuri.org/")>
Public Class WebService
    Inherits System.Web.Services.WebService

    <WebMethod()>
    Public Function GetDataSetTable(ByVal sysParams() As String, ByVal sql As String, ByVal table As String) As DataSet
        Return DbUtil.GetDataSetTable(sysParams, sql, table)
    End Function

    <WebMethod()>
    Public Function GetDataSetSql(ByVal sysParams() As String, ByVal sql As String) As DataSet
        Return DbUtil.GetDataSetSql(sysParams, sql)
    End Function

    <WebMethod()>
    Public Function GetDataSetMulSql(ByVal sysParams() As String, ByVal sql As String, ByVal table As String) As DataSet
        Return DbUtil.GetDataSetSql(sysParams, sql, table)
    End Function

    <WebMethod()>
    Public Function CommonManipulate(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
        Return DbUtil.CommonManipulate(sysParams, ds)
    End Function

    <WebMethod()>
    Public Function ExecuteSql(ByVal sysParams() As String, ByVal sql As String) As Integer
        Return DbUtil.ExecuteSql(sysParams, sql)
    End Function

    <WebMethod()>
    Public Function ExecuteScalar(ByVal sysParams() As String, ByVal sql As String) As Object
        Return DbUtil.ExecuteScalar(sysParams, sql)
    End Function

End Class
