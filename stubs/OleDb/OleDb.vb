' Stand-in for the Jet engine behind System.Data.OleDb, whose every member throws under Mono.
' The classes sit in the global namespace so that "Imports System.Data.OleDb" binds to them
' unchanged; they hand on to SQLite through Mono.Data.Sqlite. Data Source names the database file.
Imports Mono.Data.Sqlite

Public Class OleDbConnection
    Friend Inner As SqliteConnection

    Public Sub New()
    End Sub

    Public Sub New(ByVal ConnectionString As String)
        Dim Builder As New System.Data.Common.DbConnectionStringBuilder
        Builder.ConnectionString = ConnectionString
        Inner = New SqliteConnection("Data Source=" & Builder("Data Source").ToString & ";FailIfMissing=True")
    End Sub

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Sub Close()
        If Inner IsNot Nothing Then Inner.Close()
    End Sub
End Class

Public Class OleDbCommand
    Private Inner As SqliteCommand

    Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
        Inner = New SqliteCommand(CommandText, Connection.Inner)
    End Sub

    Public ReadOnly Property Parameters As OleDbParameterCollection
        Get
            Return New OleDbParameterCollection(Inner.Parameters)
        End Get
    End Property

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(Inner.ExecuteReader())
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function
End Class

' Jet binds its parameters by position, whatever their names.
Public Class OleDbParameterCollection
    Private Inner As SqliteParameterCollection

    Friend Sub New(ByVal Parameters As SqliteParameterCollection)
        Inner = Parameters
    End Sub

    Public Sub AddWithValue(ByVal Name As String, ByVal Value As Object)
        Inner.Add(New SqliteParameter With {.Value = Value})
    End Sub
End Class

Public Class OleDbDataReader
    Private Inner As SqliteDataReader

    Friend Sub New(ByVal Reader As SqliteDataReader)
        Inner = Reader
    End Sub

    Public Function Read() As Boolean
        Return Inner.Read()
    End Function

    Default Public ReadOnly Property Item(ByVal Name As String) As Object
        Get
            Return Inner(Name)
        End Get
    End Property

    Public Sub Close()
        Inner.Close()
    End Sub
End Class
