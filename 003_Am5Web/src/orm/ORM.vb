Imports System.Data.OleDb
Imports System.Sql
Imports System.Data.SqlClient
Imports System.Web
Namespace orm
Public Class ORM
    ''' <summary>
    ''' Text of the most recent command built by createCommand, shared across all callers and
    ''' threads.
    ''' </summary>
    Public Shared lastSQL As String


    Private Shared connStr As String
    ''' <summary>
    ''' One shared connection serves every ORM call; the methods take lock around its use.
    ''' </summary>
    Private Shared conn As OleDbConnection
    Private Shared DEBUG_SQL As Boolean = False
    Private Shared lock As New Object

    Public Shared Property ConnectionString() As String
        Get
            Return connStr
        End Get
        Set(value As String)
            ' The old connection is closed before it is replaced, and the new one is not opened
            ' until isConnectionReady is first called.
            connStr = value
            closeConnection()
            conn = New OleDbConnection(connStr)
        End Set
    End Property


    Public Shared Function isConnectionReady(Optional ByVal catchException As Boolean = True) As Boolean
        If (conn Is Nothing) Then
            Return False
        End If
        ' While the connection is still connecting this returns False, so createCommand throws
        ' rather than waiting.
        If (conn.State = ConnectionState.Connecting) Then
            Return False
        End If
        If (conn.State <> ConnectionState.Open) Then
            Try
                If (conn.State = ConnectionState.Connecting) Then
                    Return False
                End If
                SyncLock (lock)
                    conn.Open()
                End SyncLock
                ' The debug flag is refreshed only when the connection is actually opened, not on
                ' each call.
                DEBUG_SQL = Global_asax.DEBUG_SQL
            Catch ex As Exception
                If (catchException) Then
                    Log.err(ex, "Could not open database connection")
                Else
                    Throw ex
                End If
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when there is nothing to close, and False only if Close or the pool release
    ''' throws.
    ''' </summary>
    Public Shared Function closeConnection() As Boolean
        Try
            If (Not conn Is Nothing) Then
                If (conn.State <> ConnectionState.Closed) Then
                    SyncLock (lock)
                        conn.Close()
                        OleDbConnection.ReleaseObjectPool()
                    End SyncLock
                End If
            End If
            Return True
        Catch ex As Exception
            Log.err(ex, "Error closing database connection")
        End Try
        Return False
    End Function

    Public Shared Function getMaxUsers() As Integer
        Dim sql As String
        ' Reads the Webclients value of the PC row named after this machine. With no such row
        ' ExecuteScalar gives Nothing and CInt turns it into 0; a database null makes CInt throw.
        sql = "SELECT PC.Webclients FROM PC " & "where PC.PC_Name ='" & My.Computer.Name & "'"
        Return CInt(scalar(sql))
    End Function

    Public Shared Function getFromCard(ByVal lastID As Integer) As DataTable
        ' Returns up to four log rows with ID above lastID and trn_Type 61, highest ID first, so
        ' the newest entries come first.
        Dim sql As String = _
            "select top 4 * from log where (ID > " & lastID.ToString & _
            ") and (trn_Type = 61) order by id desc"
        Return ORM.getDataTable(sql)
    End Function

    ''' <summary>
    ''' Backslashes make the colons, slashes and dots literal, so the output does not depend on the
    ''' culture's separators.
    ''' </summary>
    Public Shared sql_date_format = "yyyyMMdd HH\:mm\:ss"
    Public Shared mdb_date_format = "MM\/dd\/yyyy HH.mm.ss"
    Public Shared Function getSQLDateTime(ByVal d As DateTime) As String
        ' A connection string that contains "Microsoft.Jet" in any case gets an Access literal
        ' such as #MM/dd/yyyy HH.mm.ss#; any other gets a quoted 'yyyyMMdd HH:mm:ss'.
        Dim isAccess As Boolean = Not (ConnectionString.IndexOf("Microsoft.Jet", StringComparison.OrdinalIgnoreCase) = -1)
        If (isAccess) Then
            Return "#" & Format(d, mdb_date_format) & "#"
        Else
            Return "'" & Format(d, sql_date_format) & "'"
        End If
    End Function

    Private Shared Sub fill(ByRef o As Object, ByRef reader As OleDbDataReader)
        ' Hashtable targets get every column as a key, which is how SelectOne(Of Hashtable)
        ' returns a whole row.
        If (TypeOf (o) Is Collections.Hashtable) Then
            Dim h As Collections.Hashtable = CType(o, Collections.Hashtable)
            fillHashtable(h, reader)
            Return
        End If
        Dim t As Type = o.GetType()
        Dim i As Integer
        For i = 0 To reader.FieldCount - 1
            Dim propertyName As String = reader.GetName(i)
            Dim v As Object = If(TypeOf (reader(i)) Is DBNull, Nothing, reader(i))
            ' Each column is matched to a public field of the same name first, then to a property;
            ' columns with no match are ignored, and database nulls are stored as Nothing.
            Dim fi As System.Reflection.FieldInfo = t.GetField(propertyName)
            If (Not fi Is Nothing) Then
                fi.SetValue(o, v)
            Else
                Dim pi As System.Reflection.PropertyInfo = t.GetProperty(propertyName)
                If (Not pi Is Nothing) Then
                    pi.SetValue(o, v, Nothing)
                End If
            End If
        Next
    End Sub
    Private Shared Sub fillHashtable(ByRef h As Collections.Hashtable, ByRef reader As OleDbDataReader)
        Dim i As Integer
        For i = 0 To reader.FieldCount - 1
            Dim v As Object = If(TypeOf (reader(i)) Is DBNull, Nothing, reader(i))
            h(reader.GetName(i)) = v
        Next
    End Sub


    ''' <summary>
    ''' If Fill throws, the error goes to the application's setError through HttpContext.Current and
    ''' the possibly empty DataTable is still returned. Outside a request the context is Nothing, so
    ''' that error path itself fails.
    ''' </summary>
    Friend Shared Function getDataTable(ByRef sql As String) As DataTable
        Dim start As DateTime = DateTime.Now
        SyncLock (lock)
            Dim cmd As OleDbCommand = createCommand(sql)
            Dim da As New OleDbDataAdapter(cmd)
            Dim dt As New DataTable
            Try
                da.Fill(dt)
            Catch ex As Exception
                Dim c As HttpContext = HttpContext.Current
                Dim ga As Global_asax = CType(c.ApplicationInstance, Global_asax)
                ga.setError(ex, "An error occurred when getting data from the database")
            End Try
            If (DEBUG_SQL) Then
                Log.debug("SQL executed in " & DateTime.Now.Subtract(start).TotalMilliseconds.ToString & " ms", "")
            End If
            Return dt
        End SyncLock
    End Function
    ''' <summary>
    ''' This takes neither the lock nor timings; SelectOne and SelectMany take the lock first and
    ''' close the reader before releasing it.
    ''' </summary>
    Private Shared Function query(ByRef sql As String) As OleDbDataReader
        Dim cmd As OleDbCommand = createCommand(sql)
        Return cmd.ExecuteReader()
    End Function
    ''' <summary>
    ''' Returns the affected-row count reported by the provider.
    ''' </summary>
    Friend Shared Function nonQuery(ByRef sql As String) As Integer
        Dim start As DateTime = DateTime.Now
        SyncLock (lock)
            Dim cmd As OleDbCommand = createCommand(sql)
            Dim ris As Integer = cmd.ExecuteNonQuery()
            If (DEBUG_SQL) Then
                Log.debug("SQL executed in " & DateTime.Now.Subtract(start).TotalMilliseconds.ToString & " ms", "")
            End If
            Return ris
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there are no rows.
    ''' </summary>
    Friend Shared Function scalar(ByRef sql As String) As Object
        Dim start As DateTime = DateTime.Now
        SyncLock (lock)
            Dim cmd As OleDbCommand = createCommand(sql)
            Dim ris As Object = Nothing
            ris = cmd.ExecuteScalar()
            If (DEBUG_SQL) Then
                Log.debug("SQL executed in " & DateTime.Now.Subtract(start).TotalMilliseconds.ToString & " ms", "")
            End If
            Return ris
        End SyncLock
    End Function
    ''' <summary>
    ''' This opens the connection on demand. If it is not ready, the failure is logged and an
    ''' InvalidOperationException is thrown, so callers never get a command on a closed connection.
    ''' </summary>
    Private Shared Function createCommand(ByRef sql As String) As OleDbCommand
        If (Not isConnectionReady()) Then
            Log.err(Nothing, "Database connection not open, cannot execute sql command: " & sql)
            Throw New InvalidOperationException("Database connection not open, cannot execute sql command: " & sql)
        End If
        Dim cmd As OleDbCommand = New OleDbCommand(sql, conn)
        lastSQL = sql
        If (DEBUG_SQL) Then
            Log.debug("ORM: about to execute sql: " & sql, "")
        End If
        Return cmd
    End Function

    Friend Shared Function SelectOne(Of tp As New)(ByRef sql As String) As tp
        Dim start As DateTime = DateTime.Now
        SyncLock (lock)
            Dim rd As OleDbDataReader = query(sql)
            Dim ris As tp = Nothing
            Try
                ' Only the first row is mapped; with no rows the result is Nothing, not an empty
                ' instance.
                If (rd.Read()) Then
                    ris = New tp
                    fill(ris, rd)
                End If
            Finally
                rd.Close()
            End Try

            If (DEBUG_SQL) Then
                Log.debug("SQL executed in " & DateTime.Now.Subtract(start).TotalMilliseconds.ToString & " ms", "")
            End If
            Return ris
        End SyncLock
    End Function

    Friend Shared Function SelectMany(Of t As New)(ByRef sql As String) As List(Of t)
        Dim start As DateTime = DateTime.Now

        SyncLock (lock)
            Dim rd As OleDbDataReader = query(sql)
            Dim ris As New List(Of t)
            Try
                ' With no rows the result is an empty list, never Nothing.
                If (rd.HasRows) Then
                    While rd.Read()
                        Dim one As New t
                        fill(one, rd)
                        ris.Add(one)
                    End While
                End If
            Finally
                rd.Close()
            End Try

            If (DEBUG_SQL) Then
                Log.debug("SQL executed in " & DateTime.Now.Subtract(start).TotalMilliseconds.ToString & " ms", "")
            End If

            Return ris
        End SyncLock
    End Function

    ''' <summary>
    ''' The checks run in order, so Byte() matches before the final Object test, which catches any
    ''' other non-null value. A Nothing argument fails every TypeOf test and reaches the Throw,
    ''' where o.GetType raises a NullReferenceException.
    ''' </summary>
    Private Shared Function Convert(ByRef o As Object) As OleDbType
        If (TypeOf (o) Is Boolean) Then Return OleDbType.Boolean
        If (TypeOf (o) Is String) Then Return OleDbType.VarWChar
        If (TypeOf (o) Is Decimal) Then Return OleDbType.Decimal
        If (TypeOf (o) Is DateTime) Then Return OleDbType.Date
        If (TypeOf (o) Is TimeSpan) Then Return OleDbType.DBTime
        If (TypeOf (o) Is Double) Then Return OleDbType.Double
        If (TypeOf (o) Is Guid) Then Return OleDbType.Guid
        If (TypeOf (o) Is Integer) Then Return OleDbType.Integer
        If (TypeOf (o) Is Byte()) Then Return OleDbType.VarBinary
        If (TypeOf (o) Is Byte) Then Return OleDbType.UnsignedTinyInt
        If (TypeOf (o) Is Object) Then Return OleDbType.Variant
        Throw New Exception("Unknown type: " & o.GetType.ToString & "; Can't convert it to OleDbType enumeration value")
    End Function

    Private Shared _site As Object = Nothing
    Friend Shared ReadOnly Property Site As Object
        Get
            ' A Nothing result leaves _site unset, so the query repeats on the next read.
            If (_site = Nothing) Then
                ' lo so che il nome del datasite è memorizzato in localdb, nella tabella soc
                ' record numero 1. Quindi, lo leggo una volta per tutte e memorizzo nella variabile _site
                Dim sql As String
                sql = "SELECT Name from soc where id = 1"
                _site = scalar(sql)
            End If
            Return _site
        End Get
    End Property

End Class
End Namespace
