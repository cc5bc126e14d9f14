' Stand-in for the data-provider web service, which cannot be had here. DataProvider.asmx serves
' it beside the example site; GetDataTable runs the command it receives with the project's own
' DataProvider (this application's web.config points it at the SQL Server stand-in) and returns
' the table.
Imports System.Web.Services

<WebService([Namespace]:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class DataProvider
    Inherits WebService

    <WebMethod()>
    Public Function GetDataTable(ByVal CommandText As String, ByVal CommandType As CommandType, ByVal Parameters() As Object, ByVal DisposeCommandOnFinally As Boolean) As DataTable
        Return New GarmeRix.Libraries.DataProviders.DataProvider().GetDataTable(CommandText, CommandType, New ArrayList(Parameters), DisposeCommandOnFinally)
    End Function
End Class
