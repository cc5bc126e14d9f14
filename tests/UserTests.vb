Imports System.IO
Imports GarmeRix.Libraries
Imports GarmeRix.Libraries.DataProviders

''' <summary>
''' GarmeRix.Libraries: users, their domains and user types, against the seed rows of seed.sql.
''' </summary>
Public Class UserTests
    Inherits WebTest

    <Fact>
    Public Sub SignInByEmailAndPassword()
        Dim Owner As New User("owner@example.com", "pass")
        Assert.Equal(1, Owner.UserId)
        Assert.Equal("Owner", Owner.Name)
        ' A failed sign-in gives UserId 0, not an exception.
        Assert.Equal(0, New User("owner@example.com", "wrong").UserId)
    End Sub

    <Fact>
    Public Sub LoadByIdWithIpRecordsTheLogin()
        Assert.Equal("owner@example.com", New User(1, "127.0.0.2").Email)
        ' Reads the row straight from the stored procedure, with the parameter written as
        ' name|value|type, to prove loading with an address stored it and a logon date.
        Dim Row As DataRow = New DataProvider().GetDataTable("[Users.Select]", CommandType.StoredProcedure, New ArrayList From {"@UserId|1|System.Data.SqlDbType.Int"}).Rows(0)
        Assert.Equal("127.0.0.2", Row("LastLogonIp"))
        Assert.False(IsDBNull(Row("LastLogonDate")))
    End Sub

    <Fact>
    Public Sub RegisterCreatesTheUserItsEnterpriseAndItsFolder()
        Dim Cleo As New User("Cleo", "cleo@example.com", "pw", True, 1, "127.0.0.1")
        ' Insert runs inside a request, so the code it calls finds HttpContext.Current set.
        InRequest("http://example.com/register.aspx", Sub() Assert.True(Cleo.Insert()))
        ' Registering creates a folder named _E plus the new enterprise's id under Files.
        Assert.True(Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files", "_E" & Cleo.EnterpriseId)))
        Dim Loaded As New User(Cleo.UserId)
        Assert.Equal("Cleo", Loaded.Name)
        Assert.True(Loaded.Newsletters)
        ' The enterprise id after Insert differs from 1, even though 1 was passed.
        Assert.NotEqual(1, Cleo.EnterpriseId)
    End Sub

    <Fact>
    Public Sub UpdateUserChangesWhatALaterLoadReturns()
        ' Nothing for that argument still lets the user register.
        Dim Dan As New User("Dan", "dan@example.com", "pw", False, Nothing, "127.0.0.1")
        InRequest("http://example.com/register.aspx", Sub() Dan.Insert())
        Dan.Name = "Daniel"
        Dan.Newsletters = True
        Dan.UpdateUser()
        ' A fresh sign-in proves UpdateUser stored the new name and newsletter choice.
        Dim Loaded As New User("dan@example.com", "pw")
        Assert.Equal("Daniel", Loaded.Name)
        Assert.True(Loaded.Newsletters)
    End Sub

    <Fact>
    Public Sub DomainCollectionGivesTheUsersDomainsInForEach()
        Dim Domains As New List(Of User.Domain)
        ' The collection works in For Each; user 1 has domains 1 and 2 in that order.
        For Each Domain As User.Domain In New User.DomainCollection(1)
            Domains.Add(Domain)
        Next
        Assert.Equal({1, 2}, Domains.Select(Function(D) D.DomainId))
        Assert.Equal(1, Domains(0).UserTypeId)
        ' UserTypeId is nullable, and domain 2 has none.
        Assert.False(Domains(1).UserTypeId.HasValue)
    End Sub

    <Fact>
    Public Sub UserTypesGivesEveryType()
        Dim Types As New Users.Types
        ' Four types in all, with Administrator first.
        Assert.Equal(4, Types.Count)
        Assert.Equal("Administrator", Types(0).UserType)
    End Sub
End Class
