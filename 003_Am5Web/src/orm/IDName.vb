Imports System.Data.OleDb
Namespace orm
Public Class IDName
    Inherits BaseItem

    Public Property ID As Long
    Public Property Name As String

    ''' <summary>
    ''' Returns ID and Name for rows of the given table whose Soc appears in userSOC with Mode above
    ''' zero for the session user. With no user in session, User.current() returns Nothing and
    ''' reading .ID throws.
    ''' </summary>
    Public Shared Function SelectList(TableName As String) As List(Of IDName)
        Dim u As Long = User.current().ID
        Dim sql As String = _
            "SELECT ID, Name FROM " & TableName & _
            " WHERE Soc in (SELECT SOC_ID From userSOC WHERE USER_ID=" & u & " AND Mode>0)"
        Return SelectMany(Of IDName)(sql)
    End Function

End Class
End Namespace
