' Models a cardholder read from rptCardholders rows and sends changes as an XML message on a queue
' instead of writing tables directly. Reads are limited to the mSoc values the current user is
' linked to with Mode above 0. The numeric type is looked up against empType captions in the
' language set in [parameters], in both directions. Delete is a save with the DELETED type.
Namespace orm

Public Class Cardholder
    Inherits BaseItem

    Public Last_Name As String

    Public First_Name As String

    Public Num As String

    Public type As Integer = acAPI.CardholderFields.CardholderTypes.Cardholder

    Public badge As String
    Public photo As String
    Public departmentName As String
    Public accessGroup As String

    Public fromDate As DateTime?
    Public toDate As DateTime?

    Public valid As Boolean = True

    Public isID As Integer

    ''' <summary>
    ''' Rows are kept only when their mSoc appears in userSOC for the current user with Mode&gt;0;
    ''' the optional filter is matched as a substring on EmpName, Num or Code, and results are
    ''' sorted by EmpName.
    ''' </summary>
    Public Shared Function getCardholders(pageSize As Integer, pageIndex As Integer, Optional filter As String = "") As DataTable
        Dim cols() As String = {"EmpName", "Num", "Code"}
        Dim filterClause = getFilterClause(cols, filter)
        Dim userSOC = User.current.ID
        Dim sql = "SELECT * FROM rptCardholders " & _
            " WHERE mSoc in (SELECT SOC_ID From userSOC WHERE USER_ID=" & userSOC & " AND Mode>0)" & _
            filterClause & _
            " ORDER BY EmpName ASC"

        Return getDataTable(sql)

    End Function

    ''' <summary>
    ''' The result starts with " AND", so it only fits after an existing WHERE. An empty filter
    ''' gives "". For filter "O'B" it gives " AND (EmpName LIKE ('%O''B%') OR Num LIKE ('%O''B%') OR
    ''' Code LIKE ('%O''B%'))"; quotes are doubled before the value is placed in the SQL.
    ''' </summary>
    Public Shared Function getFilterClause(ByRef cols() As String, ByRef filter As String) As String
        If filter = "" Then
            Return ""
        End If
        Dim filters As New List(Of String)(cols.Length)
        For Each col In cols
            filters.Add(col + " LIKE ('%" + filter.Replace("'", "''") + "%')")
        Next
        Return " AND (" & String.Join(" OR ", filters.ToArray()) & ")"
    End Function

    Public Sub New()
        isNew = True
    End Sub

    ''' <summary>
    ''' Fields come from rptCardholders column names. The type is not read directly but resolved
    ''' from the Caption text, which runs one lookup query per row built.
    ''' </summary>
    Public Sub New(ByRef dataItem As Object)

        Last_Name = noDBNull(dataItem("Last_Name"))
        First_Name = noDBNull(dataItem("First_Name"))
        Num = noDBNull(dataItem("Num"))

        Dim t = noDBNull(dataItem("Caption"))
        type = captionToType(t)
        badge = noDBNull(dataItem("Code"))
        photo = noDBNull(dataItem("myPhoto"))
        departmentName = noDBNull(dataItem("DPT_Name"))
        accessGroup = noDBNull(dataItem("AG_Name"))
        fromDate = noDBNull(dataItem("Start_Date"))
        toDate = noDBNull(dataItem("TO_Date"))
        valid = noDBNull(dataItem("Valid"))

    End Sub

    ''' <summary>
    ''' A caption with no matching empType row in the current language maps to DELETED rather than
    ''' failing.
    ''' </summary>
    Private Function captionToType(ByRef caption As String) As Integer
        Dim sql = "select id from empType inner join [parameters] on emptype.lang = [parameters].lang where caption = '" & Replace(caption, "'", "''") & "'"
        Dim t = ORM.scalar(sql)
        If t Is Nothing Then
            Return acAPI.CardholderFields.CardholderTypes.DELETED
        End If
        Return t
    End Function

    Private Function typeToCaption(type As Integer) As String
        Dim sql = "select caption from empType inner join [parameters] on emptype.lang = [parameters].lang where id = " & type.ToString()
        Dim caption = ORM.scalar(sql)
        If caption Is Nothing Then
            ' With no matching id, the enum name DELETED is used instead of a caption.
            Return acAPI.CardholderFields.CardholderTypes.DELETED.ToString
        End If
        Return caption
    End Function

    Private Function validate() As Boolean
        ' Num and Last_Name are the only required fields; save refuses to queue anything without
        ' them.
        If Num = "" Or Last_Name = "" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' isNew is cleared only when queueMsg reports success. An empty nullable date's ToString gives
    ''' "", so missing dates are sent as empty elements. The Site element is taken from ORM.Site,
    ''' not from the cardholder.
    ''' </summary>
    Public Function save() As Boolean
        If validate() = False Then
            Return False
        End If

        ' this won't change sometimes, that's why the name of function is ImportOneCardHolderXML (still with the Import in name ;)
        Dim xmlData As String = "<query>" + _
            "<Number>" + xmlText(Num) + "</Number>" + _
            "<Last_Name>" + xmlText(Last_Name) + "</Last_Name>" + _
            "<First_Name>" + xmlText(First_Name) + "</First_Name>" + _
            "<Type>" + type.ToString + "</Type>" + _
            "<Badge>" + xmlText(badge) + "</Badge>" + _
            "<Department>" + xmlText(departmentName) + "</Department>" + _
            "<Access_Group>" + xmlText(accessGroup) + "</Access_Group>" + _
            "<From_Date>" + xmlText(fromDate.ToString()) + "</From_Date>" + _
            "<To_Date>" + xmlText(toDate.ToString()) + "</To_Date>" + _
            "<Validated>" + If(valid, "1", "0") + "</Validated>" + _
            "<Site>" + xmlText(ORM.Site) + "</Site>" + _
            "</query>"

        Dim ret = QueueMsg.queueMsg("ImportOneCardHolderXML", xmlData)
        If ret = True Then
            isNew = False
        End If
        Return ret
    End Function

    ''' <summary>
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with XML entities; Nothing
    ''' becomes an empty string, so optional fields never break the message.
    ''' </summary>
    Private Shared Function xmlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return System.Security.SecurityElement.Escape(value)
    End Function

    ''' <summary>
    ''' The type is set to DELETED and sent through save; if save fails, the earlier type is
    ''' restored so the object is unchanged.
    ''' </summary>
    Public Function delete() As Boolean
        Dim t = type
        type = acAPI.CardholderFields.CardholderTypes.DELETED
        Dim ret = save()
        If Not ret Then type = t
        Return ret
    End Function

    Public Shared Function getByID(ByVal id As Integer) As Cardholder
        Dim s = "SELECT * from rptCardholders where isID = " & id.ToString()
        Return SelectOne(Of Cardholder)(s)
    End Function

    ''' <summary>
    ''' Keys mirror the rptCardholders column names the constructor reads. Caption is derived again
    ''' from type, which costs one query per call.
    ''' </summary>
    Public Function toDictionary() As Dictionary(Of String, Object)
        Dim d = New Dictionary(Of String, Object)
        d("Last_name") = Last_Name
        d("First_name") = First_Name
        d("Num") = Num
        d("type") = type
        d("Caption") = typeToCaption(type)

        d("Code") = badge
        d("myPhoto") = photo

        d("DPT_Name") = departmentName
        d("AG_Name") = accessGroup
        d("Start_Date") = fromDate
        d("TO_Date") = toDate
        d("valid") = valid
        d("isID") = isID
        Return d
    End Function


End Class

End Namespace
