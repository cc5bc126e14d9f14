Imports System.Data.SqlClient
Imports GarmeRix.Libraries.DataProviders

''' <summary>
''' DataProvider against the SQL Server stand-in, which hands each call on to PostgreSQL.
''' </summary>
Public Class DataProviderTests
    Inherits WebTest

    ''' <summary>
    ''' Each parameter is one pipe-separated string: name, value as text, SqlDbType name and, for
    ''' text types, a size. The command always runs as a stored procedure, and the final True has it
    ''' disposed when done.
    ''' </summary>
    Private Shared Function Call_(ByVal Provider As DataProvider, ByVal CommandText As String, ParamArray Parameters As String()) As DataTable
        Return Provider.GetDataTable(CommandText, CommandType.StoredProcedure, New ArrayList(Parameters), True)
    End Function

    <Fact>
    Public Sub StoredProcedureGetsEveryParameterTypeAndDefaults()
        Dim Provider As New DataProvider
        Dim User As DataTable = Call_(Provider, "[Users.Insert]", "@Name|Ann|System.Data.SqlDbType.NVarChar|128", "@Email|ann@example.com|System.Data.SqlDbType.NVarChar|128",
                                      "@Password|secret|System.Data.SqlDbType.NVarChar|64", "@Newsletters|True|System.Data.SqlDbType.Bit", "@IP|127.0.0.1|System.Data.SqlDbType.NVarChar|15")
        ' The insert procedure returns the new user row. Its UserId and EnterpriseId are
        ' concatenated as text into the Int parameters of the domain insert that follows.
        Dim UserId As Integer = User.Rows(0)("UserId")
        Dim Domain As DataTable = Call_(Provider, "[Domains.Insert]", "@UserId|" & UserId & "|System.Data.SqlDbType.Int", "@EnterpriseId|" & User.Rows(0)("EnterpriseId") & "|System.Data.SqlDbType.Int",
                                        "@DefaultLanguageId|es|System.Data.SqlDbType.NChar|2", "@DefaultCultureId|ES|System.Data.SqlDbType.NVarChar|16",
                                        "@Url|ann.example.com|System.Data.SqlDbType.NVarChar|64", "@AllowSubDomains|True|System.Data.SqlDbType.Bit")
        ' Reading the domain back shows that parameters the insert did not send take the
        ' procedure's defaults: AllowAffiliedSubDomains is False, PublicAccess is 1 and Title is
        ' DBNull.
        Dim Row As DataRow = Call_(Provider, "[Domains.GetByDomainStr]", "@DomainStr|ann.example.com|System.Data.SqlDbType.NVarChar|128").Rows(0)
        Assert.Equal(Domain.Rows(0)("DomainId"), Row("DomainId"))
        Assert.Equal("es", Row("DefaultLanguageId"))
        Assert.Equal(True, Row("AllowSubDomains"))
        Assert.Equal(False, Row("AllowAffiliedSubDomains"))
        Assert.Equal(1, Row("PublicAccess"))
        Assert.True(IsDBNull(Row("Title")))
        Assert.Equal(True, Call_(Provider, "[Users.Select]", "@UserId|" & UserId & "|System.Data.SqlDbType.Int").Rows(0)("Newsletters"))
    End Sub

    <Fact>
    Public Sub SpecificEntryAppliesToItsCommandOnly()
        Dim Provider As New DataProvider
        ' This overload takes no parameter list. The configuration has an entry for this one
        ' command, which switches the provider to another connection string name, application name
        ' and a 5-second timeout.
        Assert.Equal(4, Provider.GetDataTable("[Users.Types.Select]", CommandType.StoredProcedure).Rows.Count)
        Assert.Equal("GarmeRixSpecific", Provider.DatabaseConnectionStringName)
        Assert.Contains("Application Name=Specific", Provider.DatabaseConnectionString)
        Assert.Equal(5, Provider.ConnectionTimeOut)

        ' The next command has no entry of its own, so the same instance goes back to the general
        ' connection and its 30-second timeout. The settings are chosen anew for each command
        ' rather than kept from the last one.
        Call_(Provider, "[Users.Select]", "@UserId|0|System.Data.SqlDbType.Int")
        Assert.Equal("GarmeRix", Provider.DatabaseConnectionStringName)
        Assert.DoesNotContain("Application Name=Specific", Provider.DatabaseConnectionString)
        Assert.Equal(30, Provider.ConnectionTimeOut)
    End Sub

    <Fact>
    Public Sub UnsupportedDataSourceThrowsAndOtherDatabasesGiveNothing()
        ' The data source configured for this command is not supported, and the error message
        ' points to web.config. The MySql and Oracle commands do not throw; they return Nothing
        ' instead of a table.
        Dim Failure As Exception = Assert.Throws(Of Exception)(Sub() Call_(New DataProvider, "[Files.Select]"))
        Assert.Contains("Check web.config", Failure.Message)
        Assert.Null(Call_(New DataProvider, "[MySql.Select]"))
        Assert.Null(Call_(New DataProvider, "[Oracle.Select]"))
    End Sub

    <Fact>
    Public Sub WebServiceDataSourceRunsTheCommandThroughTheWebService()
        Dim Provider As New DataProvider
        ' The configuration routes this command to the web service, which runs it with its own
        ' DataProvider and returns the table. With @MaxItems 2, exactly two rows come back.
        Dim Pages As DataTable = Call_(Provider, "[Pages.SelectForControlLastPages]", "@DomainId|50|System.Data.SqlDbType.Int", "@PathId|50|System.Data.SqlDbType.Int",
                                       "@LanguageId|EN|System.Data.SqlDbType.NChar|2", "@CultureId|en-us|System.Data.SqlDbType.NVarChar|16", "@GetPages|True|System.Data.SqlDbType.Bit",
                                       "@GetPosts|False|System.Data.SqlDbType.Bit", "@SubItems|False|System.Data.SqlDbType.Bit", "@MaxItems|2|System.Data.SqlDbType.Int")
        ' DataSource reports the source picked for the last command run.
        Assert.Equal(DataProvider.enumDataSource.WebService, Provider.DataSource)
        Assert.Equal({"localhost/about.html", "localhost/Default.html"}, Pages.Rows.Cast(Of DataRow).Select(Function(R) CStr(R("Link"))))
        Assert.Equal("<p>About the example</p>", Pages.Rows(0)("Code"))
    End Sub

    <Fact>
    Public Sub DatabaseErrorSurfacesAsSqlException()
        Dim Parameters As String() = {"@Name|Bo|System.Data.SqlDbType.NVarChar|128", "@Email|bo@example.com|System.Data.SqlDbType.NVarChar|128",
                                      "@Password|x|System.Data.SqlDbType.NVarChar|64", "@Newsletters|False|System.Data.SqlDbType.Bit", "@IP|127.0.0.1|System.Data.SqlDbType.NVarChar|15"}
        ' The first insert succeeds, so repeating it with the same values breaks a unique key, and
        ' the error surfaces as a SqlException.
        Call_(New DataProvider, "[Users.Insert]", Parameters)
        Dim Failure As SqlException = Assert.Throws(Of SqlException)(Sub() Call_(New DataProvider, "[Users.Insert]", Parameters))
        Assert.Contains("duplicate key", Failure.Message)
        ' The only connection of its pool must come back after each failure.
        For Attempt As Integer = 1 To 2
            ' The second attempt can only get a connection if the first failure gave its
            ' connection back; otherwise it would wait instead of throwing.
            Assert.Throws(Of SqlException)(Sub() Call_(New DataProvider, "[Missing.Procedure]"))
        Next
    End Sub

    <Fact>
    Public Sub WebServiceCallGivesUpAfterTheConfiguredTimeout()
        ' This listener accepts connections but never answers. The call to it must end in a
        ' WebException well under 10 seconds instead of hanging.
        Dim Silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 14326)
        Silent.Start()
        Try
            Dim Clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Assert.Throws(Of Net.WebException)(Sub() Call_(New DataProvider, "[Silent.Select]"))
            Assert.True(Clock.Elapsed.TotalSeconds < 10, Clock.Elapsed.ToString)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails, so later runs can
            ' listen on it again.
            Silent.Stop()
        End Try
    End Sub
End Class
