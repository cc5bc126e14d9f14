Imports Microsoft.VisualBasic

''' <summary>
''' Holds one user's account fields and moves them to and from the database through stored
''' procedures. The constructors load a user by credentials, load one by id, load one by id and
''' record a login, or build an unsaved user for Insert. Every database call goes through
''' DataProvider, and its parameters are packed as pipe-delimited strings in QueryParameters.
''' </summary>
Public Class User
    ''' <summary>
    ''' DataProvider and QueryParameters are shared by every call on one instance. Each method
    ''' clears the list before adding its own entries, so parameters from an earlier call are never
    ''' sent to the next procedure.
    ''' </summary>
    Private DataProvider As New DataProviders.DataProvider
    Private QueryParameters As New ArrayList
    ''' <summary>
    ''' Keeps the result table of whichever method ran last on this instance.
    ''' </summary>
    Private DT As DataTable = Nothing
    Private _UserId As Integer
    Private _Name As String
    Private _Email As String
    Private _Password As String
    Private _Newsletters As Boolean
    ''' <summary>
    ''' Nullable because a new user may or may not be affiliated. Insert sends this parameter only
    ''' when it has a value.
    ''' </summary>
    Private _AffiliedOfEnterpriseId As Nullable(Of Integer)
    ''' <summary>
    ''' Only Insert fills this, from the row returned by the insert procedure. The loading
    ''' constructors leave it at 0.
    ''' </summary>
    Private _EnterpriseId As Integer
    ''' <summary>
    ''' Only the six-argument constructor sets this, and Insert reads it. The id-and-IP constructor
    ''' passes its IP straight to UpdateLogin and never stores it here.
    ''' </summary>
    Private _IP As String

    Public Property UserId() As Integer
        Get
            Return _UserId
        End Get
        Set(ByVal value As Integer)
            _UserId = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public Property Newsletters() As Boolean
        Get
            Return _Newsletters
        End Get
        Set(ByVal value As Boolean)
            _Newsletters = value
        End Set
    End Property

    Public Property AffiliedOfEnterpriseId() As Nullable(Of Integer)
        Get
            Return _AffiliedOfEnterpriseId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _AffiliedOfEnterpriseId = value
        End Set
    End Property

    Public Property EnterpriseId() As Integer
        Get
            Return _EnterpriseId
        End Get
        Set(ByVal value As Integer)
            _EnterpriseId = value
        End Set
    End Property

    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default: 0, Nothing, False, or an empty Nullable.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' The parameter names shadow the private fields, so _Email and _Password here are the
    ''' arguments. Fields are filled only when exactly one row matches. With zero or several rows,
    ''' UserId stays 0 and the strings stay Nothing, so callers can test UserId to tell whether a
    ''' user was found.
    ''' </summary>
    Sub New(ByVal _Email As String, ByVal _Password As String)
        QueryParameters.Clear()
        QueryParameters.Add("@Email|" & _Email & "|System.Data.SqlDbType.NVarChar|128")
        QueryParameters.Add("@Password|" & _Password & "|System.Data.SqlDbType.NVarChar|64")
        DT = DataProvider.GetDataTable("[Users.SelectByEmailAndPassword]", CommandType.StoredProcedure, QueryParameters, True)
        If DT.Rows.Count = 1 Then
            ' Row values are Object, and VB converts them implicitly to the property types. A
            ' DBNull in any of these five columns makes the conversion throw.
            ' AffiliedOfEnterpriseId, EnterpriseId and IP are not loaded.
            Me.UserId = DT.Rows(0)("UserId")
            Me.Email = DT.Rows(0)("Email")
            Me.Password = DT.Rows(0)("Password")
            Me.Name = DT.Rows(0)("Name")
            Me.Newsletters = DT.Rows(0)("Newsletters")
        End If
    End Sub

    ''' <summary>
    ''' Loads the same five fields as the credentials constructor, keyed by UserId instead. The same
    ''' exactly-one-row rule applies.
    ''' </summary>
    Sub New(ByVal _UserId As Integer)
        QueryParameters.Clear()
        QueryParameters.Add("@UserId|" & _UserId & "|System.Data.SqlDbType.Int")
        DT = DataProvider.GetDataTable("[Users.Select]", CommandType.StoredProcedure, QueryParameters, True)
        If DT.Rows.Count = 1 Then
            Me.UserId = DT.Rows(0)("UserId")
            Me.Email = DT.Rows(0)("Email")
            Me.Password = DT.Rows(0)("Password")
            Me.Name = DT.Rows(0)("Name")
            Me.Newsletters = DT.Rows(0)("Newsletters")
        End If
    End Sub

    ''' <summary>
    ''' Loads like the id constructor, then records a login. The stored IP field is left unset.
    ''' </summary>
    Sub New(ByVal _UserId As Integer, ByVal _IP As String)
        QueryParameters.Clear()
        QueryParameters.Add("@UserId|" & _UserId & "|System.Data.SqlDbType.Int")
        DT = DataProvider.GetDataTable("[Users.Select]", CommandType.StoredProcedure, QueryParameters, True)
        If DT.Rows.Count = 1 Then
            Me.UserId = DT.Rows(0)("UserId")
            Me.Email = DT.Rows(0)("Email")
            Me.Password = DT.Rows(0)("Password")
            Me.Name = DT.Rows(0)("Name")
            Me.Newsletters = DT.Rows(0)("Newsletters")
        End If
        ' Uses the arguments rather than the loaded fields. The login is therefore recorded for
        ' the requested id even when the select returned no row.
        UpdateLogin(_UserId, _IP)
    End Sub

    ''' <summary>
    ''' Builds a user that is not yet saved. UserId and EnterpriseId stay 0 until Insert reads them
    ''' back from the database.
    ''' </summary>
    Sub New(ByVal _Name As String, ByVal _Email As String, ByVal _Password As String, ByVal _Newsletters As Boolean, ByVal _AffiliedOfEnterpriseId As Nullable(Of Integer), ByVal _IP As String)
        Me.Email = _Email
        Me.Password = _Password
        Me.Name = _Name
        Me.Newsletters = _Newsletters
        Me.AffiliedOfEnterpriseId = _AffiliedOfEnterpriseId
        Me.IP = _IP
    End Sub

    ''' <summary>
    ''' Inserts the user, then takes the generated UserId and EnterpriseId from the first returned
    ''' row, then makes sure a per-enterprise folder exists. It needs a live HTTP request because it
    ''' uses HttpContext.Current. It only ever returns True; a missing row or a failed call surfaces
    ''' as an exception instead.
    ''' </summary>
    Function Insert() As Boolean
        QueryParameters.Clear()
        QueryParameters.Add("@Name|" & Me.Name & "|System.Data.SqlDbType.NVarChar|128")
        QueryParameters.Add("@Email|" & Me.Email & "|System.Data.SqlDbType.NVarChar|128")
        QueryParameters.Add("@Password|" & Me.Password & "|System.Data.SqlDbType.NVarChar|64")
        ' Concatenating a Boolean produces the text "True" or "False".
        QueryParameters.Add("@Newsletters|" & Me.Newsletters & "|System.Data.SqlDbType.Bit")
        QueryParameters.Add("@IP|" & Me.IP & "|System.Data.SqlDbType.NVarChar|15")
        ' When there is no affiliation, the procedure is called with no @AffiliedOfEnterpriseId
        ' entry at all.
        If Not Me.AffiliedOfEnterpriseId Is Nothing Then _
            QueryParameters.Add("@AffiliedOfEnterpriseId|" & Me.AffiliedOfEnterpriseId & "|System.Data.SqlDbType.Int")
        DT = DataProvider.GetDataTable("[Users.Insert]", CommandType.StoredProcedure, QueryParameters, True)
        Me.UserId = DT.Rows(0)("UserId")
        Me.EnterpriseId = DT.Rows(0)("EnterpriseId")
        ' For example, EnterpriseId 42 maps the virtual path /Files/_E42 to its physical folder on
        ' the server.
        Dim FilesDir As String = System.Web.HttpContext.Current.Server.MapPath("/Files/_E" & Me.EnterpriseId)
        ' CreateDirectory also creates any missing parent folders, such as Files, so this works
        ' even on a first install.
        If Not System.IO.Directory.Exists(FilesDir) Then System.IO.Directory.CreateDirectory(FilesDir)
        Return True
    End Function

    ''' <summary>
    ''' Sends the editable fields keyed by UserId. AffiliedOfEnterpriseId, EnterpriseId and IP are
    ''' not part of the update.
    ''' </summary>
    Function UpdateUser() As Integer
        QueryParameters.Clear()
        QueryParameters.Add("@UserId|" & Me.UserId & "|System.Data.SqlDbType.Int")
        QueryParameters.Add("@Name|" & Me.Name & "|System.Data.SqlDbType.NVarChar|128")
        QueryParameters.Add("@Email|" & Me.Email & "|System.Data.SqlDbType.NVarChar|128")
        QueryParameters.Add("@Password|" & Me.Password & "|System.Data.SqlDbType.NVarChar|64")
        QueryParameters.Add("@Newsletters|" & Me.Newsletters & "|System.Data.SqlDbType.Bit")
        DT = DataProvider.GetDataTable("[Users.Update]", CommandType.StoredProcedure, QueryParameters, True)
        Return -1
    End Function

    ''' <summary>
    ''' Records the last logon IP for the given id. It takes both values as arguments, so the
    ''' id-and-IP constructor can call it without the fields being set. The result table is
    ''' discarded.
    ''' </summary>
    Sub UpdateLogin(ByVal _UserId As Integer, ByVal _IP As String)
        QueryParameters.Clear()
        QueryParameters.Add("@UserId|" & _UserId & "|System.Data.SqlDbType.Int")
        QueryParameters.Add("@LastLogonIp|" & _IP & "|System.Data.SqlDbType.NVarChar|15")
        DataProvider.GetDataTable("[Users.UpdateLogin]", CommandType.StoredProcedure, QueryParameters, True)
    End Sub

    ''' <summary>
    ''' Links a user to a domain, with an optional user type for that link.
    ''' </summary>
    Public Class Domain
        Private _UserId As Integer
        Private _DomainId As Integer
        Private _UserTypeId As Nullable(Of Integer)

        Public Property UserId() As Integer
            Get
                Return _UserId
            End Get
            Set(ByVal value As Integer)
                _UserId = value
            End Set
        End Property

        Public Property DomainId() As Integer
            Get
                Return _DomainId
            End Get
            Set(ByVal value As Integer)
                _DomainId = value
            End Set
        End Property

        Public Property UserTypeId() As Nullable(Of Integer)
            Get
                Return _UserTypeId
            End Get
            Set(ByVal value As Nullable(Of Integer))
                _UserTypeId = value
            End Set
        End Property

        Sub New(ByVal _UserId As Integer, ByVal _DomainId As Integer, ByVal _UserTypeId As Nullable(Of Integer))
            Me.UserId = _UserId
            Me.DomainId = _DomainId
            ' Assigns only when a value is present. Otherwise the property stays an empty
            ' Nullable, which is the same result as assigning the empty value directly.
            If _UserTypeId.HasValue Then Me.UserTypeId = _UserTypeId
        End Sub
    End Class

    ''' <summary>
    ''' Loads every domain link for one user when it is constructed. Typed For Each loops go through
    ''' GetEnumerator over the inner list.
    ''' </summary>
    Public Class DomainCollection
        Inherits System.Collections.CollectionBase
        Implements IEnumerable(Of Domain), IEnumerator(Of Domain)

        Private DataProvider As New DataProviders.DataProvider
        Private QueryParameters As New ArrayList
        Private DT As DataTable = Nothing
        Private disposedValue As Boolean = False        ' To detect redundant calls

        Sub New(ByVal _UserId As Integer)
            QueryParameters.Clear()
            QueryParameters.Add("@UserId|" & _UserId & "|System.Data.SqlDbType.Int")
            DT = DataProvider.GetDataTable("[Domains.Users.Select]", CommandType.StoredProcedure, QueryParameters, True)
            For Each DR As DataRow In DT.Rows
                Dim RowUserId As Integer = DR("UserId")
                Dim RowDomainId As Integer = DR("DomainId")
                ' IIf evaluates both branches and returns Object. A DBNull becomes Nothing, which
                ' converts to an empty Nullable(Of Integer) when passed to Domain. Any other value
                ' is a boxed Integer that converts to a filled Nullable.
                Dim _UserTypeId As Object = IIf(IsDBNull(DR("UserTypeId")), Nothing, DR("UserTypeId"))
                Dim UserDomain As New Domain(RowUserId, RowDomainId, _UserTypeId)
                Me.Add(UserDomain)
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Domain
            Get
                ' An index outside 0 to Count-1 throws from the underlying list.
                Return CType(Me.List(Index), Domain)
            End Get
        End Property

        ''' <summary>
        ''' Adding through List rather than InnerList lets CollectionBase run its OnValidate and
        ''' OnInsert hooks.
        ''' </summary>
        Sub Add(ByVal Domain As Domain)
            Me.List.Add(Domain)
        End Sub

        ''' <summary>
        ''' Domain does not override Equals, so this compares references. A new Domain with the same
        ''' ids as a stored one is reported as absent.
        ''' </summary>
        Function Contains(ByVal Domain As Domain)
            Return Me.List.Contains(Domain)
        End Function

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Domain) Implements System.Collections.Generic.IEnumerable(Of Domain).GetEnumerator
            ' Cast(Of Domain) creates a new enumerator on each call. This lets nested or repeated
            ' For Each loops over the same collection run independently.
            Return Me.InnerList.Cast(Of Domain)().GetEnumerator()
        End Function

        Public ReadOnly Property Current() As Domain Implements System.Collections.Generic.IEnumerator(Of Domain).Current
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return Nothing
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset

        End Sub

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' A plain holder pairing a user-type id with its display name.
    ''' </summary>
    Public Class Type
        Private _UserTypeId As Integer
        Private _UserType As String

        Public Property UserTypeId() As Integer
            Get
                Return _UserTypeId
            End Get
            Set(ByVal value As Integer)
                _UserTypeId = value
            End Set
        End Property

        Public Property UserType() As String
            Get
                Return _UserType
            End Get
            Set(ByVal value As String)
                _UserType = value
            End Set
        End Property

        Sub New(ByVal UserTypeId As Integer, ByVal UserType As String)
            Me.UserTypeId = UserTypeId
            Me.UserType = UserType
        End Sub
    End Class
End Class
