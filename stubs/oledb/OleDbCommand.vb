' Stands in for System.Data.OleDb.OleDbCommand (not implemented in Mono): runs the SQL on SQLite through
' Mono.Data.Sqlite, rewriting only what SQLite lacks: "SELECT TOP n ..." becomes "SELECT ... LIMIT n", and
' "SELECT TOP n PERCENT ..." keeps the first n percent of the rows, rounded up.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Inherits DbCommand

        Private Shared ReadOnly topPercent As New Regex("^\s*SELECT\s+TOP\s+(\d+)\s+PERCENT\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly topN As New Regex("^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private inner As New SqliteCommand()
        Private conn As OleDbConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            conn = connection
        End Sub

        Public Overrides Property CommandText() As String

        Private Shared Function ToSqlite(ByVal sql As String) As String
            sql = topPercent.Replace(sql, "SELECT $2 LIMIT (SELECT (COUNT(*) * $1 + 99) / 100 FROM (SELECT $2))")
            ' LIMIT stops at exactly n rows, while Access's TOP also returns rows tied with the
            ' last one in the ORDER BY.
            Return topN.Replace(sql, "SELECT $2 LIMIT $1")
        End Function

        Private Function Prepared() As SqliteCommand
            inner.Connection = If(conn Is Nothing, Nothing, conn.Inner)
            inner.CommandText = ToSqlite(CommandText)
            Return inner
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Try
                Return New OleDbDataReader(Prepared().ExecuteReader(behavior))
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Try
                Return Prepared().ExecuteNonQuery()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Try
                Return Prepared().ExecuteScalar()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Protected Overrides Property DbConnection() As DbConnection
            Get
                Return conn
            End Get
            Set(ByVal value As DbConnection)
                conn = CType(value, OleDbConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection() As DbParameterCollection
            Get
                Return inner.Parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return inner.CreateParameter()
        End Function

        Protected Overrides Property DbTransaction() As DbTransaction
            Get
                Return inner.Transaction
            End Get
            Set(ByVal value As DbTransaction)
                inner.Transaction = CType(value, SqliteTransaction)
            End Set
        End Property

        Public Overrides Property CommandTimeout() As Integer
            Get
                Return inner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType() As CommandType
            Get
                Return inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                inner.CommandType = value
            End Set
        End Property

        ''' <summary>
        ''' Starts False here, while OleDbCommand starts True.
        ''' </summary>
        Public Overrides Property DesignTimeVisible() As Boolean

        ''' <summary>
        ''' Starts at None here, while OleDbCommand starts at Both.
        ''' </summary>
        Public Overrides Property UpdatedRowSource() As UpdateRowSource

        Public Overrides Sub Cancel()
            inner.Cancel()
        End Sub

        ''' <summary>
        ''' Empty in this stub, unlike OleDbCommand, which prepares the command on the data source
        ''' and throws if the connection is not open.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub
    End Class

End Namespace
