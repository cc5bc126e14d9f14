Imports GarmeRix.Libraries.Common
Imports GarmeRix.Libraries.DataProviders

Public Class BuildTests
    Inherits WebTest

    <Fact>
    Public Sub DataProviderReadsItsSectionFromTheConfig()
        ' A new DataProvider already exposes its configuration section's values before any command
        ' runs: the two versions, the database kind, the connection string name and a 30-second
        ' timeout.
        Dim Provider As New DataProvider
        Assert.Equal(New Version(2, 1, 0, 0), Provider.Version)
        Assert.Equal(New Version(10, 50, 1600, 0), Provider.DatabaseVersion)
        Assert.Equal(DataProvider.enumDatabaseName.SQL, Provider.DatabaseName)
        Assert.Equal("GarmeRix", Provider.DatabaseConnectionStringName)
        Assert.Contains("Initial Catalog=garmerix", Provider.DatabaseConnectionString)
        Assert.Equal(30, Provider.ConnectionTimeOut)
    End Sub

    <Fact>
    Public Sub HtmlToolsGivesTheCurrentUrlAndUrlSafeTitles()
        InRequest("http://www.example.com/forum/c12/?l=es&cu=MX",
                  Sub()
                      Dim Tools As New HtmlTools
                      Assert.Equal("http://example.com/forum/c12/?l=es&cu=MX", Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash))
                      ' The title is trimmed, lower-cased and stripped of accents and punctuation,
                      ' and its words are joined by hyphens.
                      Assert.Equal("cafe-y-cana-2024", Tools.FormatForUrlValid("  Café y Caña, 2024!"))
                  End Sub)
    End Sub
End Class
