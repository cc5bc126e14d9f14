' Fills itself when constructed by running the "[Users.Types.Select]" stored procedure and
' wrapping each row's id and name in a User.Type.
Imports GarmeRix.Libraries.DataProviders
Imports System.Collections
Imports System.Data

Public Class Users

    Public Class Types
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Each instance gets its own DataProvider, which only the constructor uses.
        ''' </summary>
        Private DataProvider As DataProvider = New DataProvider

        Public Sub Add(ByVal Type As User.Type)
            Me.List.Add(Type)
        End Sub


        Default Public ReadOnly Property Item(ByVal Index As Integer) As User.Type
            Get
                Return CType(Me.List.Item(Index), User.Type)
            End Get
        End Property

        Public Function Contains(ByVal Type As User.Type)
            Return Me.List.Contains(Type)
        End Function

        Public Sub New()
            Dim Table As DataTable
            Dim Parameters As New ArrayList

            ' The stored procedure is called with an empty parameter list.
            Table = DataProvider.GetDataTable("[Users.Types.Select]", CommandType.StoredProcedure, Parameters, True)

            For Each Row As DataRow In Table.Rows
                ' A null value in either column fails the conversion, so construction fails.
                Dim Type As New User.Type(CInt(Row.Item("UserTypeId")), CStr(Row.Item("UserType")))
                Me.Add(Type)
            Next
        End Sub
    End Class

End Class
