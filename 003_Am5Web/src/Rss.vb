Public Class Rss
    Inherits System.Web.UI.Page

    Dim doc As System.Xml.XmlDocument
    Dim channel As System.Xml.XmlElement

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Discard anything already buffered, so the body holds only the RSS document.
        Response.Clear()
        Response.ContentType = "text/xml"

        Dim logList As Generic.List(Of orm.LogRecord)

        ' On va écrire le contenu xml de la rss dans la Response
        Dim xml As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(Response.OutputStream, System.Text.Encoding.UTF8)
        ' The writer goes straight to the output stream in UTF-8, and the declaration written here
        ' announces that same encoding.
        xml.WriteStartDocument()
        xml.WriteStartElement("rss")
        xml.WriteAttributeString("version", "2.0")
        xml.WriteStartElement("channel")
        xml.WriteElementString("title", "Amadeus5")
        xml.WriteElementString("description", "Amadeus5: Les derniers évènements")

        ' On va  rechercher dans la base les dernières lignes de logs enregistées en base
        logList = orm.LogRecord.SelectLastRecords(CInt(Session("log_count")))
        For Each lr As orm.LogRecord In logList
            xml.WriteStartElement("item")
            xml.WriteElementString("title", lr.Text)
            xml.WriteElementString("pubDate", lr.mDate)
            xml.WriteEndElement() 'ITEM
        Next
        xml.WriteEndElement() '/CHANNEL
        xml.WriteEndElement() '/RSS
        xml.WriteEndDocument()
        xml.Flush()
        xml.Close()
        ' Ending the response stops page processing, so no page markup follows the closing rss
        ' tag. It throws ThreadAbortException, so code placed after it never runs.
        Response.End()
    End Sub

End Class
