' Resolves where a named command's data comes from and returns that data as a DataTable. The
' constructor loads default settings from DataProviderDefaultConfiguration.GetConfig and the
' application's connection strings. GetDataTable resets the instance to those defaults and applies
' every specific entry whose CommandText matches. It then either runs the command on SQL Server,
' keeping results in the ASP.NET cache keyed by command and parameter text, or forwards it to the
' WsDataProvider web service. SQL parameters travel as pipe-delimited strings that
' SetSqlCommandParameters turns into SqlParameter objects, and the properties keep the settings of
' the most recent GetDataTable call.
Imports System.IO
Imports System.Xml
Imports System.Configuration
Imports System.Data.SqlClient
Imports GarmeRix.Libraries.DataProviders.WsDataProvider

Public Class DataProvider
    Private DependencyChanged As Boolean = False
#Region "Properties"
    ''' <summary>
    ''' Parsed in the constructor from the configured version string; see the part-count rule there.
    ''' </summary>
    Public Property Version As System.Version
    ''' <summary>
    ''' Never set by the constructor, so a fresh instance holds Database, the enum's first member.
    ''' </summary>
    Public Property DataSource As enumDataSource
    Public Property DatabaseName As enumDatabaseName
    Public Property DatabaseVersion As System.Version
    Public Property DatabaseConnectionStringName As String
    ''' <summary>
    ''' Seconds; the web-service branch multiplies it by 1000.
    ''' </summary>
    Public Property ConnectionTimeOut As Integer
    Public Property WebServiceUrl As String
    Public Property DatabaseConnectionString As String
#End Region
    ''' <summary>
    ''' GetDataTable handles only Database and WebService; None, PlainFile and XML reach the
    ''' exception at its end.
    ''' </summary>
    Public Enum enumDataSource
        Database
        None
        PlainFile
        WebService
        XML
        'Otros
    End Enum
    ''' <summary>
    ''' Only SQL runs a query; MySql and Oracle make GetDataTable return Nothing.
    ''' </summary>
    Public Enum enumDatabaseName
        MySql
        Oracle
        SQL
    End Enum
    Public Sub New()
        Dim strDatabaseVersion As String
        Dim strVersion As String = DataProviderDefaultConfiguration.GetConfig.Version
        Select Case strVersion.Split(".").Length - 1
            Case 0
                Me.Version = New System.Version(strVersion.Split(".")(0), 0, 0, 0) 'd.m.0.0
            Case 1
                Me.Version = New System.Version(strVersion.Split(".")(0), strVersion.Split(".")(1), 0, 0)
            Case 2
                Me.Version = New System.Version(strVersion.Split(".")(0), strVersion.Split(".")(1), strVersion.Split(".")(2), 0)
            Case 3
                Me.Version = New System.Version(strVersion.Split(".")(0), strVersion.Split(".")(1), strVersion.Split(".")(2), strVersion.Split(".")(3))
            Case Else
                Me.Version = New System.Version(1, 0, 0, 0) 'm.0.0.0
        End Select
        Me.DatabaseName = DataProviderDefaultConfiguration.GetConfig.DataBaseName
        strDatabaseVersion = DataProviderDefaultConfiguration.GetConfig.DatabaseVersion
        ' Without a configured database version, DatabaseVersion stays Nothing.
        If Not String.IsNullOrEmpty(strDatabaseVersion) Then
            Select Case strDatabaseVersion.Split(".").Length - 1
                Case 0
                    Me.DatabaseVersion = New System.Version(strDatabaseVersion.Split(".")(0), 0, 0, 0) 'd.m.0.0
                Case 1
                    Me.DatabaseVersion = New System.Version(strDatabaseVersion.Split(".")(0), strDatabaseVersion.Split(".")(1), 0, 0)
                Case 2
                    Me.DatabaseVersion = New System.Version(strDatabaseVersion.Split(".")(0), strDatabaseVersion.Split(".")(1), strDatabaseVersion.Split(".")(2), 0)
                Case 3
                    Me.DatabaseVersion = New System.Version(strDatabaseVersion.Split(".")(0), strDatabaseVersion.Split(".")(1), strDatabaseVersion.Split(".")(2), strDatabaseVersion.Split(".")(3))
                Case Else
                    Me.DatabaseVersion = New System.Version(1, 0, 0, 0) 'm.0.0.0
            End Select
        End If

        Me.DatabaseConnectionStringName = DataProviderDefaultConfiguration.GetConfig.DatabaseConnectionStringName
        Me.ConnectionTimeOut = DataProviderDefaultConfiguration.GetConfig.ConnectionTimeOut
        ' ConnectionStrings returns Nothing for a name it does not hold, so a name missing from
        ' the connectionStrings section makes this line throw.
        Me.DatabaseConnectionString = ConfigurationManager.ConnectionStrings(DatabaseConnectionStringName).ConnectionString
        ' Without a configured URL, WebServiceUrl stays Nothing and the web-service branch leaves
        ' the proxy's Url unset.
        If Not String.IsNullOrEmpty(DataProviderDefaultConfiguration.GetConfig.WebServiceUrl) Then
            Me.WebServiceUrl = DataProviderDefaultConfiguration.GetConfig.WebServiceUrl
        End If
    End Sub
    ''' <summary>
    ''' Shaped as a SqlDependency OnChange handler; it only records that a change notification
    ''' arrived.
    ''' </summary>
    Public Sub OnDependencyChange(ByVal sender As Object, _
       ByVal e As System.Data.SqlClient.SqlNotificationEventArgs)
        DependencyChanged = True
    End Sub
    ''' <summary>
    ''' Shared, so the last removal reason is seen by every instance.
    ''' </summary>
    Private Shared reason As System.Web.Caching.CacheItemRemovedReason
    Private onRemove As System.Web.Caching.CacheItemRemovedCallback
    Private Shared itemRemoved As Boolean = False
    ''' <summary>
    ''' Shaped as a CacheItemRemovedCallback. It casts the current request's handler to Page, so it
    ''' needs a request whose handler is a Page.
    ''' </summary>
    Public Sub RemovedCallback(ByVal k As String, ByVal v As Object, ByVal r As System.Web.Caching.CacheItemRemovedReason)
        itemRemoved = True
        reason = r
        CType(System.Web.HttpContext.Current.Handler, System.Web.UI.Page).Title = "Cache invalidada razon: " + reason.ToString
    End Sub
    ''' <summary>
    ''' Each call rebuilds its settings, picks a branch from DataSource and DatabaseName, and
    ''' returns either a cached table, a freshly filled table, the web service's table or Nothing.
    ''' </summary>
    Public Function GetDataTable(ByVal CommandText As String, Optional ByVal CommandType As System.Data.CommandType = Nothing, Optional ByVal Parameters As System.Collections.ArrayList = Nothing, Optional ByVal DisposeCommandOnFinally As Boolean = True) As Data.DataTable
        ' Each call starts again from the default settings, so the overrides of one command do
        ' not carry over to the next. Every entry whose CommandText matches is then applied in
        ' order, so later matches overwrite earlier ones.
        Dim objDefaults As New DataProvider
        ' Because the constructor never sets DataSource, this copy gives Database unless a
        ' matching entry below names another source.
        Me.DataSource = objDefaults.DataSource
        Me.DatabaseName = objDefaults.DatabaseName
        Me.DatabaseVersion = objDefaults.DatabaseVersion
        Me.DatabaseConnectionStringName = objDefaults.DatabaseConnectionStringName
        Me.DatabaseConnectionString = objDefaults.DatabaseConnectionString
        Me.ConnectionTimeOut = objDefaults.ConnectionTimeOut
        Me.WebServiceUrl = objDefaults.WebServiceUrl
        ' Without a list, the command runs with no parameters.
        If IsNothing(Parameters) Then Parameters = New System.Collections.ArrayList
        For Each objDataProviderSpecificConfiguration As DataProviderDefaultSpecificConfiguration In DataProviderDefaultConfiguration.GetConfig.Specific
            If objDataProviderSpecificConfiguration.CommandText = CommandText Then
                ' Overwritten even when the entry leaves it empty; the guard below then keeps the
                ' default connection string.
                Me.DatabaseConnectionStringName = objDataProviderSpecificConfiguration.DatabaseConnectionStringName
                If Not String.IsNullOrEmpty(Me.DatabaseConnectionStringName) Then
                    Me.DatabaseConnectionString = ConfigurationManager.ConnectionStrings(DatabaseConnectionStringName).ConnectionString
                End If
                ' The configured value is text and converts to Integer on assignment.
                If Not String.IsNullOrEmpty(objDataProviderSpecificConfiguration.ConnectionTimeOut) Then
                    Me.ConnectionTimeOut = objDataProviderSpecificConfiguration.ConnectionTimeOut
                End If
                If Not String.IsNullOrEmpty(objDataProviderSpecificConfiguration.DataBaseName) Then
                    ' Matching ignores case, and an unrecognised name becomes MySql.
                    Me.DatabaseName = CType_StringTo_enumDatabaseName(objDataProviderSpecificConfiguration.DataBaseName)
                End If
                If Not String.IsNullOrEmpty(objDataProviderSpecificConfiguration.DatabaseVersion) Then
                    Me.DatabaseVersion = CType_StringTo_Version(objDataProviderSpecificConfiguration.DatabaseVersion)
                End If
                If Not String.IsNullOrEmpty(objDataProviderSpecificConfiguration.DataSource) Then
                    ' An unrecognised source becomes None, which ends in the exception below.
                    Me.DataSource = CType_StringTo_enumDataSource(objDataProviderSpecificConfiguration.DataSource)
                End If
                If Not String.IsNullOrEmpty(objDataProviderSpecificConfiguration.WebServiceUrl) Then
                    Me.WebServiceUrl = objDataProviderSpecificConfiguration.WebServiceUrl
                End If
            End If
        Next
        If Me.DataSource = enumDataSource.Database Then
            Select Case Me.DatabaseName
                Case enumDatabaseName.SQL
                    Dim I As Integer
                    Dim ParametersText As String = Nothing
                    ' Each parameter's ToString is appended with no separator, so "[Proc]" with
                    ' "@Id|5" gives the key "[Proc]@Id|5".
                    For I = 0 To Parameters.Count - 1
                        ParametersText &= Parameters.Item(I).ToString
                    Next
                    Dim CacheKey As String = CommandText & ParametersText
                    ' A cached table counts as a hit only if it has rows; an empty one sends the
                    ' query to the server again.
                    If Not IsNothing(System.Web.HttpRuntime.Cache.Get(CacheKey)) AndAlso
                        CType(System.Web.HttpRuntime.Cache.Get(CacheKey), Data.DataTable).Rows.Count <> 0 Then
                        ' For this one command, the page title shows whether the result came from
                        ' the cache; this needs a Page handler.
                        If CommandText = "[Languages.Cultures.SelectCulturesByLanguageId]" Then
                            CType(System.Web.HttpContext.Current.Handler, System.Web.UI.Page).Title = "Desde CACHE !" + CacheKey
                        End If

                        Return System.Web.HttpRuntime.Cache.Get(CacheKey)
                    Else
                        If CommandText = "[Languages.Cultures.SelectCulturesByLanguageId]" Then
                            CType(System.Web.HttpContext.Current.Handler, System.Web.UI.Page).Title = "INSERTADA CACHE:- " + CacheKey
                        End If

                        ' Both objects are built only on a cache miss.
                        Dim connection As New SqlConnection(DatabaseConnectionString)
                        Dim command As New SqlCommand(CommandText, connection)
                        command.CommandType = CommandType
                        SetSqlCommandParameters(command, Parameters)
                        Dim ds As New System.Data.DataSet()

                        'It's necessary to open the connection and execute the first command
                        'before creating the SqlCacheDependency . 
                        command.Connection.Open()
                        ' The connection is closed, and its open transaction rolled back, even when
                        ' the fill, the commit or the dependency throws.
                        Try

                            'Si la fecha o dato cambia en SQL (update o insert) se re-ejecutan los registros
                            Dim dependency As New System.Web.Caching.SqlCacheDependency(command)

                            ' NotificationAutoEnlist is True by default; Mono does not implement its setter.

                            Dim Transaction As SqlTransaction
                            ' The fill runs inside a local transaction that is committed straight
                            ' after.
                            Transaction = command.Connection.BeginTransaction()
                            Dim dt As Data.DataTable = Nothing
                            Dim adapter As SqlDataAdapter
                            ' While the connection has a pending local transaction, SqlClient
                            ' refuses to execute a command whose Transaction is not set.
                            command.Transaction = Transaction
                            adapter = New SqlDataAdapter()
                            adapter.SelectCommand = command
                            ' The filled table is named after the command text, which is how the
                            ' next lookup finds it.
                            adapter.Fill(ds, command.CommandText)
                            command.Transaction.Commit()

                            ' If the command returns no result set, Fill adds no table, dt is
                            ' Nothing, nothing is cached and Nothing is returned.
                            dt = ds.Tables(command.CommandText)

                            If Not IsNothing(dt) Then
                                'Inserts the datatable into the cache
                                Try
                                    ' The SqlCacheDependency built from the command ties this
                                    ' entry to the query's change notification. An insert failure
                                    ' is swallowed, so the table is still returned, only uncached.
                                    System.Web.HttpContext.Current.Cache.Insert(CacheKey, dt, dependency)
                                Catch ex As Exception

                                End Try

                            End If


                            'Dispose, Close and Return
                            If DisposeCommandOnFinally Then
                                ' With DisposeCommandOnFinally False the command is left for the
                                ' caller, but the connection is still closed and disposed.
                                command.Dispose()
                            End If
                            command.Connection.Close()

                            Return dt
                        Finally
                            ' Runs on every exit from the Try, including the Return just above.
                            connection.Dispose()
                        End Try
                    End If
                ' MySql and Oracle have no implementation here.
                Case Else : Return Nothing
            End Select
        ElseIf Me.DataSource = enumDataSource.WebService Then
            Dim WebService As New WsDataProvider.DataProvider
            ' ConnectionTimeOut is in seconds, and the web service's Timeout in milliseconds.
            If IsNumeric(Me.ConnectionTimeOut) Then
                ' 30 seconds becomes 30000 milliseconds.
                WebService.Timeout = Me.ConnectionTimeOut * 1000
            End If
            If Not String.IsNullOrEmpty(Me.WebServiceUrl) Then
                WebService.Url = Me.WebServiceUrl
            End If
            ' An empty list declares an array with upper bound -1, giving a zero-length array.
            Dim arrParameters(Parameters.Count - 1) As Object
            For I As Integer = 0 To Parameters.Count - 1
                arrParameters(I) = Parameters.Item(I)
            Next
            Dim wsCommandType As WsDataProvider.CommandType
            ' Other values, including an omitted CommandType, leave wsCommandType at its zero
            ' value.
            Select Case CommandType
                Case Data.CommandType.StoredProcedure : wsCommandType = WsDataProvider.CommandType.StoredProcedure
                Case Data.CommandType.Text : wsCommandType = WsDataProvider.CommandType.Text
                Case Data.CommandType.TableDirect : wsCommandType = WsDataProvider.CommandType.TableDirect
            End Select
            Return WebService.GetDataTable(CommandText, wsCommandType, arrParameters, DisposeCommandOnFinally)
        Else
            ' Reached for None, PlainFile and XML, the sources with no branch.
            Throw New Exception("The project needs to have a minimum of a one valid DataSource specified in the web.config file (inside main BIN directory). Maybe you forgot to specify or maybe the kind of DataSource is not supported on this version." + _
                                vbCrLf + " Me.DataSource = " & Me.DataSource.ToString + "??" + _
                                vbCrLf + " Check web.config")
        End If
    End Function

#Region "Private Methods"
    ''' <summary>
    ''' Same part-count rule as the constructor: "11.0.3" has two dots and becomes 11.0.3.0.
    ''' </summary>
    Private Function CType_StringTo_Version(ByVal strVersion As String) As System.Version
        Select Case strVersion.Split(".").Length - 1
            Case 0
                Return New System.Version(strVersion.Split(".")(0), 0, 0, 0) 'd.m.0.0
            Case 1
                Return New System.Version(strVersion.Split(".")(0), strVersion.Split(".")(1), 0, 0)
            Case 2
                Return New System.Version(strVersion.Split(".")(0), strVersion.Split(".")(1), strVersion.Split(".")(2), 0)
            Case 3
                Return New System.Version(strVersion.Split(".")(0), strVersion.Split(".")(1), strVersion.Split(".")(2), strVersion.Split(".")(3))
            Case Else
                Return New System.Version(1, 0, 0, 0) 'm.0.0.0
        End Select
    End Function
    ''' <summary>
    ''' ToLower makes matching case-insensitive; unknown names default to MySql.
    ''' </summary>
    Private Function CType_StringTo_enumDatabaseName(ByVal strDatabaseName As String) As enumDatabaseName
        Select Case strDatabaseName.ToLower
            Case "mysql" : Return enumDatabaseName.MySql
            Case "oracle" : Return enumDatabaseName.Oracle
            Case "sql" : Return enumDatabaseName.SQL
            Case Else : Return enumDatabaseName.MySql
        End Select
    End Function
    ''' <summary>
    ''' Unknown names default to None.
    ''' </summary>
    Private Function CType_StringTo_enumDataSource(ByVal strDataSource As String) As enumDataSource
        Select Case strDataSource.ToLower
            Case "database" : Return enumDataSource.Database
            Case "none" : Return enumDataSource.None
            Case "plainfile" : Return enumDataSource.PlainFile
            Case "webservice" : Return enumDataSource.WebService
            Case "xml" : Return enumDataSource.XML
            Case Else : Return enumDataSource.None
        End Select
    End Function
    Public Sub SetSqlCommandParameters(ByVal _SqlCommand As System.Data.SqlClient.SqlCommand, ByVal Parameters As Collections.ArrayList)
        ' Declared outside the loop, so a type name matching no case reuses the previous
        ' parameter's type, or BigInt, the enum's zero value, for the first parameter.
        Dim _SqlDbType As System.Data.SqlDbType
        For Each Parameter As Object In Parameters
            If Parameter.ToString.Split("|").Length >= 2 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(0)) AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(1)) Then
                ' The value is passed as the raw string field, and any SqlDbType set below governs
                ' how it is sent.
                _SqlCommand.Parameters.Add(New SqlParameter(Parameter.ToString.Split("|"c)(0), Parameter.ToString.Split("|"c)(1)))
                If Parameter.ToString.Split("|").Length >= 3 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(2)) Then
                    Select Case Parameter.ToString.Split("|"c)(2)
                        Case "System.Data.SqlDbType.Int" : _SqlDbType = System.Data.SqlDbType.Int
                        Case "System.Data.SqlDbType.BigInt" : _SqlDbType = System.Data.SqlDbType.BigInt
                        Case "System.Data.SqlDbType.Binary" : _SqlDbType = System.Data.SqlDbType.Binary
                        Case "System.Data.SqlDbType.Bit" : _SqlDbType = System.Data.SqlDbType.Bit
                        Case "System.Data.SqlDbType.Char" : _SqlDbType = System.Data.SqlDbType.Char
                        Case "System.Data.SqlDbType.Date" : _SqlDbType = System.Data.SqlDbType.Date
                        Case "System.Data.SqlDbType.DateTime" : _SqlDbType = System.Data.SqlDbType.DateTime
                        Case "System.Data.SqlDbType.DateTime2" : _SqlDbType = System.Data.SqlDbType.DateTime2
                        Case "System.Data.SqlDbType.DateTimeOffset" : _SqlDbType = System.Data.SqlDbType.DateTimeOffset
                        Case "System.Data.SqlDbType.Decimal" : _SqlDbType = System.Data.SqlDbType.Decimal
                        Case "System.Data.SqlDbType.Float" : _SqlDbType = System.Data.SqlDbType.Float
                        Case "System.Data.SqlDbType.Image" : _SqlDbType = System.Data.SqlDbType.Image
                        Case "System.Data.SqlDbType.Int" : _SqlDbType = System.Data.SqlDbType.Int
                        Case "System.Data.SqlDbType.Money" : _SqlDbType = System.Data.SqlDbType.Money
                        Case "System.Data.SqlDbType.NChar" : _SqlDbType = System.Data.SqlDbType.NChar
                        Case "System.Data.SqlDbType.NText" : _SqlDbType = System.Data.SqlDbType.NText
                        Case "System.Data.SqlDbType.NVarChar" : _SqlDbType = System.Data.SqlDbType.NVarChar
                        Case "System.Data.SqlDbType.Real" : _SqlDbType = System.Data.SqlDbType.Real
                        Case "System.Data.SqlDbType.SmallDateTime" : _SqlDbType = System.Data.SqlDbType.SmallDateTime
                        Case "System.Data.SqlDbType.SmallInt" : _SqlDbType = System.Data.SqlDbType.SmallInt
                        Case "System.Data.SqlDbType.SmallMoney" : _SqlDbType = System.Data.SqlDbType.SmallMoney
                        Case "System.Data.SqlDbType.Structured" : _SqlDbType = System.Data.SqlDbType.Structured
                        Case "System.Data.SqlDbType.Text" : _SqlDbType = System.Data.SqlDbType.Text
                        Case "System.Data.SqlDbType.Time" : _SqlDbType = System.Data.SqlDbType.Time
                        Case "System.Data.SqlDbType.Timestamp" : _SqlDbType = System.Data.SqlDbType.Timestamp
                        Case "System.Data.SqlDbType.TinyInt" : _SqlDbType = System.Data.SqlDbType.TinyInt
                        Case "System.Data.SqlDbType.Udt" : _SqlDbType = System.Data.SqlDbType.Udt
                        Case "System.Data.SqlDbType.UniqueIdentifier" : _SqlDbType = System.Data.SqlDbType.UniqueIdentifier
                        Case "System.Data.SqlDbType.VarBinary" : _SqlDbType = System.Data.SqlDbType.VarBinary
                        Case "System.Data.SqlDbType.VarChar" : _SqlDbType = System.Data.SqlDbType.VarChar
                        Case "System.Data.SqlDbType.Variant" : _SqlDbType = System.Data.SqlDbType.Variant
                        Case "System.Data.SqlDbType.Xml" : _SqlDbType = System.Data.SqlDbType.Xml
                    End Select
                    ' The parameter is found again by name, so the first field must be unique
                    ' within the list.
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).SqlDbType = _SqlDbType
                End If
                ' An empty size field is skipped; any other text converts to Integer.
                If Parameter.ToString.Split("|").Length >= 4 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(3)) AndAlso Parameter.ToString.Split("|"c)(3) <> "" Then
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).Size = Parameter.ToString.Split("|"c)(3)
                End If
                If Parameter.ToString.Split("|").Length >= 5 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(4)) Then
                    ' Only "ParameterDirection.Output" is recognised; anything else leaves the
                    ' parameter as Input.
                    Select Case Parameter.ToString.Split("|"c)(4)
                        Case "ParameterDirection.Output" : _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).Direction = System.Data.ParameterDirection.Output
                    End Select
                End If
                If Parameter.ToString.Split("|").Length >= 6 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(5)) Then
                    ' The text converts to Boolean, so it must read True or False.
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).IsNullable = Parameter.ToString.Split("|"c)(5)
                End If
                If Parameter.ToString.Split("|").Length >= 7 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(6)) Then
                    ' Precision and Scale are Byte properties, so these fields must be whole
                    ' numbers from 0 to 255.
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).Precision = Parameter.ToString.Split("|"c)(6)
                End If
                If Parameter.ToString.Split("|").Length >= 8 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(7)) Then
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).Scale = Parameter.ToString.Split("|"c)(7)
                End If
                If Parameter.ToString.Split("|").Length >= 9 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(8)) Then
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).SourceColumn = Parameter.ToString.Split("|"c)(8)
                End If
                If Parameter.ToString.Split("|").Length >= 10 AndAlso Not IsNothing(Parameter.ToString.Split("|"c)(9)) Then
                    _SqlCommand.Parameters(Parameter.ToString.Split("|"c)(0)).SourceVersion = Parameter.ToString.Split("|"c)(9)
                End If
            End If
        Next
    End Sub
#End Region
End Class
