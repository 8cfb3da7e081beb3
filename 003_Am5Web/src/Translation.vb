Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Data

Public Class Translation
    Private prvConnStr As String
    Private conn As OleDbConnection
    Private prvLanguage As String
    Private prvApplicationName As String
    Private connected As Boolean = False
    ''' <summary>
    ''' Collects one descriptive line for each lookup that reached the database and found no
    ''' caption. A missed key is cached afterwards, so each cache key adds at most one entry.
    ''' Different screens or tables with the same dbKey can still add several entries.
    ''' </summary>
    Public _untranslated_cache As New List(Of String)
    ''' <summary>
    ''' Keyed as "tableName:screen:dbKey" and holds the exact string tr returns, whether that is a
    ''' caption or the fallback. Entries are never removed, so this instance never sees later
    ''' database changes.
    ''' </summary>
    Private _cache As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Shared by every Translation instance, so it serializes Open and Close calls across all of
    ''' them; the readers are not run under it.
    ''' </summary>
    Private Shared lock As New Object

    ''' <summary>
    ''' Language may be empty; in that case the connectionString setter fills it from the Parameters
    ''' table.
    ''' </summary>
    Public Sub New(ByVal Language As String, ByVal ApplicationName As String)
        prvLanguage = Language
        prvApplicationName = ApplicationName
    End Sub

    Public WriteOnly Property connectionString() As String
        Set(ByVal Value As String)
            prvConnStr = Value
            Me.conn = New OleDbConnection(prvConnStr)
            ' Passing False makes a failure to open throw out of the setter instead of being
            ' logged. Connected then stays False and tr keeps returning defaults.
            Me.isConnectionReady(False)
            If (prvLanguage = "") Then
                ' Set default language reading the parameters table
                Using c As New OleDbCommand("SELECT Lang FROM [Parameters]", Me.conn), rd As OleDbDataReader = c.ExecuteReader()
                    ' Only the first Parameters row is used; with no rows the language stays
                    ' empty.
                    If (rd.Read()) Then
                        prvLanguage = CStr(rd("Lang"))
                    End If
                End Using
            End If
            ' A test lookup runs the same query path as tr (Multilang, Field = 'testValue'), so a
            ' broken table or column throws here before connected is set.
            GetString("testValue", "Field")
            ' Until this line runs, tr never queries and caches its defaults. Those cached
            ' defaults stay in place after the connection becomes available.
            connected = True
        End Set
    End Property

    Public Function getCache() As Dictionary(Of String, String)
        Return Me._cache
    End Function

    Public Function closeConnection() As Boolean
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

    Public Function isConnectionReady(Optional ByVal catchException As Boolean = True) As Boolean
        If (conn Is Nothing) Then
            Return False
        End If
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
            Catch ex As Exception
                If (catchException) Then
                    Log.err(ex, "Could not open database connection for Translation")
                Else
                    Throw ex
                End If
                Return False
            End Try
        End If
        Return True
    End Function

    Public Function tr(ByVal dbKey As String, ByVal defaultValue As String, ByVal screen As String _
                       , Optional ByVal tableName As String = "", Optional fieldName As String = "Field") As String

        ' For example, tr("Save", "", "Main") gives the key ":Main:Save" and, on a miss, caches
        ' and returns "Save". The default table name is empty, which GetString turns into
        ' Multilang.
        Dim k As String = tableName & ":" & screen & ":" & dbKey
        If (defaultValue = "") Then defaultValue = dbKey

        If Not _cache.ContainsKey(k) Then
            If (connected) Then
                Dim result As String = GetString(dbKey, fieldName, tableName, screen)
                If (result = "") Then
                    _cache(k) = defaultValue
                    _untranslated_cache.Add("""" & defaultValue & """; Key: '" & dbKey _
                        & "';Screen: '" & screen & "'; fieldName: '" & fieldName & "'")
                Else
                    ' Ampersands are stripped only from database captions, so "&Save" becomes
                    ' "Save"; fallback defaults keep theirs.
                    result = result.Replace("&", "")
                    _cache(k) = result
                End If
            Else
                _cache(k) = defaultValue
            End If
        End If
        Return _cache(k)

    End Function

    ''' <summary>
    ''' The text serves as both the lookup key and the fallback, in the default table and Field
    ''' column.
    ''' </summary>
    Public Function tr(ByVal defaultValue As String, ByVal screen As String) As String
        Return tr(defaultValue, defaultValue, screen)
    End Function

    ''' <summary>
    ''' The caption is always looked up under screen "Web" and then used as a composite format
    ''' string, so "{0}" in the caption takes args(0). Unbalanced braces, or a placeholder index
    ''' beyond args, make String.Format throw a FormatException.
    ''' </summary>
    Public Function tf(ByVal dbKey As String, ByVal defaultValue As String, ByVal ParamArray args() As Object) As String
        Dim msg As String = tr(dbKey, defaultValue, "Web")
        Return String.Format(msg, args)
    End Function

    Private Function GetString(ByVal FieldValue As String, ByVal FieldName As String _
                            , Optional ByVal table As String = "", Optional ByVal screen As String = "") As String
        If (Not isConnectionReady()) Then
            Log.err(Nothing, "Database connection not open, cannot translate " & FieldValue)
            Return ""
        End If
        ' A field named "id" in any letter case is compared unquoted, as a number; every other
        ' field is quoted with single quotes doubled.
        If (LCase(FieldName) <> "id") Then
            FieldValue = "'" & Replace(FieldValue, "'", "''") & "'"
        End If
        If (table = "") Then
            table = "Multilang"
        End If
        ' For example, FieldName "Field", value O'Neil and language en give: Field = 'O''Neil' and
        ' lang = 'en'.
        Dim sql As String = FieldName & " = " & FieldValue & " and lang = '" & Replace(prvLanguage, "'", "''") & "'"
        If (screen <> "") Then
            sql &= " and  screen='" & Replace(screen, "'", "''") & "'"
        End If
        Dim cmd As String = "Select caption from " & table & " where " & sql
        Dim result As String = ""
        ' Only the first matching row is read; with no rows the result stays "".
        Using c As New OleDbCommand(cmd, conn), rd As OleDbDataReader = c.ExecuteReader()
            If rd.Read Then
                Dim item As String = CStr(rd.Item("Caption"))
                ' Replaces every "<AppName>" (count -1) without regard to letter case.
                item = Replace(item, "<AppName>", prvApplicationName, 1, -1, CompareMethod.Text)
                result = item
            End If
        End Using
        Return result

    End Function
End Class
