Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsDataProvider

    ''' <summary>
    ''' The SOAP client of the data-provider web service, as a web reference holds it.
    ''' </summary>
    <WebServiceBinding(Name:="DataProviderSoap", [Namespace]:="http://tempuri.org/")>
    Public Class DataProvider
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' The SOAP action and the namespaces must match the service's. Wrapped literal style sends
        ''' the four arguments as children of one GetDataTable element.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetDataTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetDataTable(ByVal CommandText As String, ByVal CommandType As CommandType, ByVal Parameters() As Object, ByVal DisposeCommandOnFinally As Boolean) As DataTable
            ' The arguments go in this fixed order, and the first element of the response array is
            ' cast to DataTable.
            Return CType(Me.Invoke("GetDataTable", New Object() {CommandText, CommandType, Parameters, DisposeCommandOnFinally})(0), DataTable)
        End Function
    End Class

    <XmlType([Namespace]:="http://tempuri.org/")>
    Public Enum CommandType
        ''' <summary>
        ''' Text is the first member, so it is also the value DataProvider sends when its
        ''' CommandType maps to none of the three.
        ''' </summary>
        Text
        StoredProcedure
        TableDirect
    End Enum

End Namespace
