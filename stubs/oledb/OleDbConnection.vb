' Stands in for System.Data.OleDb (not implemented in Mono): an OLE DB connection string whose Data Source
' names a SQLite file, opened through Mono.Data.Sqlite. Compiled into the web application, so these types
' win over Mono's. Provider is not read: every provider is answered by SQLite.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection

        Friend Inner As New SqliteConnection()
        Private connStr As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' "Provider=...;Data Source=file": the file is taken relative to the application folder, with
        ''' |DataDirectory| as in ADO.NET. A missing file fails to open, as with a missing Access file.
        ''' </summary>
        Public Overrides Property ConnectionString() As String
            Get
                Return connStr
            End Get
            Set(ByVal value As String)
                connStr = value
                Dim b As New DbConnectionStringBuilder()
                b.ConnectionString = value
                Dim file As String = ""
                If b.ContainsKey("Data Source") Then file = CStr(b("Data Source"))
                Dim dataDir As Object = AppDomain.CurrentDomain.GetData("DataDirectory")
                If dataDir Is Nothing Then dataDir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
                file = file.Replace("|DataDirectory|", CStr(dataDir) & "/").Replace("\", "/")
                file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)
                Inner.ConnectionString = "Data Source=" & file & ";Version=3;FailIfMissing=True"
            End Set
        End Property

        Public Overrides ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        ''' <summary>
        ''' Connections are not pooled here, so there is nothing to release.
        ''' </summary>
        Public Shared Sub ReleaseObjectPool()
        End Sub

        Public Shadows Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Public Overrides ReadOnly Property Database() As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource() As String
            Get
                Return Inner.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion() As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Errors of the database; the original SQLite error is the inner exception.
    ''' </summary>
    Public Class OleDbException
        Inherits DbException
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Enum OleDbType
        [Boolean] = 11
        VarWChar = 202
        [Decimal] = 14
        [Date] = 7
        DBTime = 134
        [Double] = 5
        Guid = 72
        [Integer] = 3
        VarBinary = 204
        UnsignedTinyInt = 17
        [Variant] = 12
    End Enum

    ''' <summary>
    ''' The provider factory registered in web.config under the invariant name System.Data.OleDb, for the
    ''' SqlDataSource controls and the reports. Parameters are SQLite's, bound by position to the "?" marks.
    ''' </summary>
    Public NotInheritable Class OleDbFactory
        Inherits DbProviderFactory
        Public Shared ReadOnly Instance As New OleDbFactory()

        Public Overrides Function CreateConnection() As DbConnection
            Return New OleDbConnection()
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New OleDbCommand()
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New SqliteParameter()
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New OleDbDataAdapter()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter
        Public Sub New()
        End Sub
        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub
    End Class

End Namespace
