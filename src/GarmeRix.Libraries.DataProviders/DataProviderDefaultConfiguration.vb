Imports System.Configuration

''' <summary>
''' The DataProviderDefaultConfiguration section of web.config or app.config: the default settings
''' of DataProvider and, under Specific, the per-command entries that GetDataTable applies.
''' </summary>
Public Class DataProviderDefaultConfiguration
    Inherits ConfigurationSection

    ''' <summary>
    ''' Each call looks up the section named "DataProviderDefaultConfiguration". When the section is
    ''' missing, this returns Nothing, and DataProvider's constructor throws on the first member it
    ''' reads.
    ''' </summary>
    Public Shared Function GetConfig() As DataProviderDefaultConfiguration
        Return CType(ConfigurationManager.GetSection("DataProviderDefaultConfiguration"), DataProviderDefaultConfiguration)
    End Function

    ''' <summary>
    ''' When the attribute is left out, "1.0" splits into two parts, which gives DataProvider the
    ''' Version 1.0.0.0.
    ''' </summary>
    <ConfigurationProperty("Version", DefaultValue:="1.0")>
    Public ReadOnly Property Version As String
        Get
            Return Me("Version")
        End Get
    End Property

    ''' <summary>
    ''' When the attribute is absent, SQL is the default, so the SqlClient branch of GetDataTable is
    ''' the one chosen.
    ''' </summary>
    <ConfigurationProperty("DataBaseName", DefaultValue:=DataProvider.enumDatabaseName.SQL)>
    Public ReadOnly Property DataBaseName As DataProvider.enumDatabaseName
        Get
            Return Me("DataBaseName")
        End Get
    End Property

    ''' <summary>
    ''' There is no default. When the attribute is left out, DataProvider's empty check leaves
    ''' DatabaseVersion unset.
    ''' </summary>
    <ConfigurationProperty("DatabaseVersion")>
    Public ReadOnly Property DatabaseVersion As String
        Get
            Return Me("DatabaseVersion")
        End Get
    End Property

    ''' <summary>
    ''' Loading the section fails without this attribute. Its value must also name an entry under
    ''' connectionStrings.
    ''' </summary>
    <ConfigurationProperty("DatabaseConnectionStringName", IsRequired:=True)>
    Public ReadOnly Property DatabaseConnectionStringName As String
        Get
            Return Me("DatabaseConnectionStringName")
        End Get
    End Property

    ''' <summary>
    ''' The value is in seconds. The web-service path multiplies it by 1000, so the default 30
    ''' becomes a 30000 ms Timeout.
    ''' </summary>
    <ConfigurationProperty("ConnectionTimeOut", DefaultValue:=30)>
    Public ReadOnly Property ConnectionTimeOut As Integer
        Get
            Return Me("ConnectionTimeOut")
        End Get
    End Property

    ''' <summary>
    ''' This URL is read only when a Specific entry selects the WebService data source.
    ''' </summary>
    <ConfigurationProperty("WebServiceUrl")>
    Public ReadOnly Property WebServiceUrl As String
        Get
            Return Me("WebServiceUrl")
        End Get
    End Property

    ''' <summary>
    ''' GetDataTable walks these entries in document order, and each later match overrides the ones
    ''' before it.
    ''' </summary>
    <ConfigurationProperty("Specific")>
    Public ReadOnly Property Specific As DataProviderDefaultSpecificConfigurationCollection
        Get
            Return Me("Specific")
        End Get
    End Property
End Class

''' <summary>
''' The entries under Specific, kept in the order they are written.
''' </summary>
Public Class DataProviderDefaultSpecificConfigurationCollection
    Inherits ConfigurationElementCollection

    Protected Overrides Function CreateNewElement() As ConfigurationElement
        ' Every child element under Specific is read as a per-command entry.
        Return New DataProviderDefaultSpecificConfiguration
    End Function

    Protected Overrides Function GetElementKey(ByVal element As ConfigurationElement) As Object
        ' The key is the element object itself. Two entries with the same CommandText therefore
        ' both stay in the collection and are both applied.
        Return element
    End Function
End Class

''' <summary>
''' One per-command entry. Every value is text; an empty value leaves the default in force.
''' </summary>
Public Class DataProviderDefaultSpecificConfiguration
    Inherits ConfigurationElement

    ''' <summary>
    ''' This is compared with GetDataTable's CommandText by exact, case-sensitive equality, brackets
    ''' included, for example "[Css.Select]".
    ''' </summary>
    <ConfigurationProperty("CommandText", IsRequired:=True)>
    Public ReadOnly Property CommandText As String
        Get
            Return Me("CommandText")
        End Get
    End Property

    <ConfigurationProperty("DatabaseConnectionStringName")>
    Public ReadOnly Property DatabaseConnectionStringName As String
        Get
            Return Me("DatabaseConnectionStringName")
        End Get
    End Property

    <ConfigurationProperty("ConnectionTimeOut")>
    Public ReadOnly Property ConnectionTimeOut As String
        Get
            ' The value stays as text here. GetDataTable converts it to Integer, so non-numeric
            ' text throws there.
            Return Me("ConnectionTimeOut")
        End Get
    End Property

    <ConfigurationProperty("DataBaseName")>
    Public ReadOnly Property DataBaseName As String
        Get
            Return Me("DataBaseName")
        End Get
    End Property

    <ConfigurationProperty("DatabaseVersion")>
    Public ReadOnly Property DatabaseVersion As String
        Get
            Return Me("DatabaseVersion")
        End Get
    End Property

    <ConfigurationProperty("DataSource")>
    Public ReadOnly Property DataSource As String
        Get
            ' This is the only setting that changes the data source. Unrecognised text becomes
            ' None, which GetDataTable rejects.
            Return Me("DataSource")
        End Get
    End Property

    <ConfigurationProperty("WebServiceUrl")>
    Public ReadOnly Property WebServiceUrl As String
        Get
            Return Me("WebServiceUrl")
        End Get
    End Property
End Class
