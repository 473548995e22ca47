Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace localhost

    ''' <summary>
    ''' Proxy of the data web service (SOAP, namespace http://tempuri.org/) that AppDB calls in C/S and
    ''' B/S mode; its URL is the setting DBBase_localhost_WebService.
    ''' </summary>
    <WebServiceBinding(Name:="WebServiceSoap", [Namespace]:="http://tempuri.org/"),
     System.ComponentModel.DesignerCategory("code")>
    Partial Public Class WebService
        Inherits SoapHttpClientProtocol

        Public Sub New()
            ' The URL is copied only here, so a proxy already built keeps its address when the
            ' setting later changes.
            Me.Url = My.Settings.DBBase_localhost_WebService
        End Sub

        <SoapDocumentMethod("http://tempuri.org/GetDataSetTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")>
        Public Function GetDataSetTable(ByVal sysParams() As String, ByVal sql As String, ByVal table As String) As DataSet
            ' Invoke sends the named SOAP operation with the array's items as parameters in order,
            ' so the order must match the service method's signature. Element 0 of the returned
            ' array is the return value, which is cast to DataSet.
            Return CType(Me.Invoke("GetDataSetTable", New Object() {sysParams, sql, table})(0), DataSet)
        End Function

        <SoapDocumentMethod("http://tempuri.org/GetDataSetSql", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")>
        Public Function GetDataSetSql(ByVal sysParams() As String, ByVal sql As String) As DataSet
            ' This has the same request shape as GetDataSetTable but has no table argument.
            Return CType(Me.Invoke("GetDataSetSql", New Object() {sysParams, sql})(0), DataSet)
        End Function

        <SoapDocumentMethod("http://tempuri.org/GetDataSetMulSql", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")>
        Public Function GetDataSetMulSql(ByVal sysParams() As String, ByVal sql As String, ByVal table As String) As DataSet
            Return CType(Me.Invoke("GetDataSetMulSql", New Object() {sysParams, sql, table})(0), DataSet)
        End Function

        <SoapDocumentMethod("http://tempuri.org/CommonManipulate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")>
        Public Function CommonManipulate(ByVal sysParams() As String, ByVal ds As DataSet) As Boolean
            ' A SOAP fault is raised by Invoke as an exception instead of being returned as False.
            Return CType(Me.Invoke("CommonManipulate", New Object() {sysParams, ds})(0), Boolean)
        End Function

        <SoapDocumentMethod("http://tempuri.org/ExecuteSql", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")>
        Public Function ExecuteSql(ByVal sysParams() As String, ByVal sql As String) As Integer
            ' The service's integer result is unpacked from element 0 like the others.
            Return CType(Me.Invoke("ExecuteSql", New Object() {sysParams, sql})(0), Integer)
        End Function

        <SoapDocumentMethod("http://tempuri.org/ExecuteScalar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")>
        Public Function ExecuteScalar(ByVal sysParams() As String, ByVal sql As String) As Object
            ' The value is returned uncast, so the caller must convert the deserialized scalar
            ' itself.
            Return Me.Invoke("ExecuteScalar", New Object() {sysParams, sql})(0)
        End Function

    End Class

End Namespace
