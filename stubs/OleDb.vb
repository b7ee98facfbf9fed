' Stand-in for the Jet OLE DB provider, which has no engine on Linux (Mono's own System.Data.OleDb
' is not implemented). It holds only the System.Data.OleDb members that the pages call and hands
' the work on to SQLite through Mono.Data.Sqlite, opening the file named by the connection string's
' Data Source. As in OLE DB, ? markers bind by position and parameter names are ignored.
' Compiled into CustomerGrid.dll, these types take precedence over System.Data's.
Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = DbType.Int32
        Currency = DbType.Currency
        WChar = DbType.StringFixedLength
        VarWChar = DbType.String
    End Enum

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Sqlite = New SqliteConnection("Data Source=" & CStr(builder("Data Source")))
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Sqlite As SqliteCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Sqlite = New SqliteCommand(sql, connection.Sqlite)
            Parameters = New OleDbParameterCollection(Sqlite.Parameters)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Sqlite.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbParameter
        ' A SqliteParameter binds to a ? marker by position only while it has no name.
        Friend ReadOnly Sqlite As SqliteParameter

        Public Sub New(ByVal name As String, ByVal value As Object)
            Sqlite = New SqliteParameter With {.Value = value}
        End Sub

        Friend Sub New(ByVal parameter As SqliteParameter)
            Sqlite = parameter
        End Sub

        Public WriteOnly Property Value() As Object
            Set(ByVal value As Object)
                Sqlite.Value = value
            End Set
        End Property

        Public WriteOnly Property SourceVersion() As DataRowVersion
            Set(ByVal value As DataRowVersion)
                Sqlite.SourceVersion = value
            End Set
        End Property
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly sqlite As SqliteParameterCollection

        Friend Sub New(ByVal parameters As SqliteParameterCollection)
            sqlite = parameters
        End Sub

        Public Function Add(ByVal parameter As OleDbParameter) As OleDbParameter
            sqlite.Add(parameter.Sqlite)
            Return parameter
        End Function

        Public Function Add(ByVal name As String, ByVal type As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(New SqliteParameter(CType(type, DbType))))
        End Function

        Public Function Add(ByVal name As String, ByVal type As OleDbType, ByVal size As Integer, _
                            ByVal sourceColumn As String) As OleDbParameter
            Return Add(New OleDbParameter(New SqliteParameter(CType(type, DbType), size, sourceColumn)))
        End Function
    End Class

    Public Class OleDbDataAdapter
        Friend ReadOnly Sqlite As SqliteDataAdapter

        Public Sub New(ByVal selectSql As String, ByVal connection As OleDbConnection)
            Sqlite = New SqliteDataAdapter(selectSql, connection.Sqlite)
        End Sub

        Public Function Fill(ByVal table As DataTable) As Integer
            Return Sqlite.Fill(table)
        End Function

        ' Raises DBConcurrencyException when an UPDATE or DELETE touches no row.
        Public Function Update(ByVal table As DataTable) As Integer
            Return Sqlite.Update(table)
        End Function

        Public WriteOnly Property InsertCommand() As OleDbCommand
            Set(ByVal value As OleDbCommand)
                Sqlite.InsertCommand = value.Sqlite
            End Set
        End Property

        Public WriteOnly Property UpdateCommand() As OleDbCommand
            Set(ByVal value As OleDbCommand)
                Sqlite.UpdateCommand = value.Sqlite
            End Set
        End Property

        Public WriteOnly Property DeleteCommand() As OleDbCommand
            Set(ByVal value As OleDbCommand)
                Sqlite.DeleteCommand = value.Sqlite
            End Set
        End Property
    End Class

    ' Gives the adapter INSERT, UPDATE and DELETE derived from its SELECT: the autonumber key is
    ' left out of INSERT, and UPDATE and DELETE match the row's original values.
    Public Class OleDbCommandBuilder
        Private ReadOnly sqlite As SqliteCommandBuilder

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            sqlite = New SqliteCommandBuilder(adapter.Sqlite)
        End Sub
    End Class

End Namespace
