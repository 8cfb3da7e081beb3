Imports System.Data.OleDb
Imports System.Web
Namespace orm
''' <summary>
''' Instances are kept in session state under "user", and Serializable lets them be stored outside
''' the process as well.
''' </summary>
<Serializable()> _
Public Class User
    Inherits BaseItem

    ''' <summary>
    ''' Nothing means the level's AllScreen flag has not been loaded yet; after the first
    ''' getAuthForScreen call it holds the result for this instance.
    ''' </summary>
    Public allScreenAuth As Boolean? = Nothing

    Public ID As Integer
    Public Level As Integer
    Public Name As String
    Public PwdHash As String

    ''' <summary>
    ''' Returns Nothing when there is no HttpContext, no session, or no "user" entry.
    ''' </summary>
    Public Shared Function current() As User
        Dim c As HttpContext = HttpContext.Current
        If Not c Is Nothing Then
            Dim s As SessionState.HttpSessionState = c.Session
            If Not s Is Nothing Then
                Dim u As User = s("user")
                If Not u Is Nothing Then
                    Return u
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Shared Function [Select](ByRef name As String) As User
        ' Returns Nothing when no user has that name; quotes in the name are doubled.
        Dim sql As String = "SELECT * FROM [user] WHERE Name='" & Replace(name, "'", "''") & "'"
        Return BaseItem.SelectOne(Of User)(sql)
    End Function

    Private authCache As New Dictionary(Of Integer, Integer)()
    Public Function getAuthForScreen(ByVal scn As Integer) As Integer
        If (allScreenAuth Is Nothing) Then
            Dim sql As String = "select * from AUTLVL where ID=" & Level.ToString
            Dim lvl As Collections.Hashtable = ORM.SelectOne(Of Collections.Hashtable)(sql)
            ' If AUTLVL has no row for this level, lvl is Nothing and this line throws.
            allScreenAuth = (lvl("AllScreen") = 1)
        End If
        If (allScreenAuth) Then
            Return 1
        End If
        If (Not authCache.ContainsKey(scn)) Then
            ' The screen number is compared as quoted text; for example, Level 3 and screen 12
            ' give Menu='12' and Authlvl=3.
            Dim sql As String = "select Mode from AUTSCN where Menu='" & scn.ToString & _
                "' and Authlvl=" & Level.ToString
            Dim res = ORM.scalar(sql)
            ' A screen with no AUTSCN row caches 0. Each screen is queried at most once per User
            ' instance.
            If res Is Nothing Then res = 0
            authCache(scn) = CInt(res)
        End If
        Return authCache(scn)
    End Function

    Function checkPassword(ByVal pwd As String) As Boolean
        Dim Hash As ClsSHA256 = New ClsSHA256
        Dim HashString As String
        ' The SHA256 hash string is compared exactly with the stored PwdHash.
        HashString = Hash.SHA256(pwd)
        Return (HashString = PwdHash)
    End Function
End Class
End Namespace
