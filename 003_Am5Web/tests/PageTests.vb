Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The served application's pages, each used as a browser uses them.
''' </summary>
<Collection("Served")>
Public Class PageTests

    ''' <summary>
    ''' Each table row that opens with an inline colour style gives a pair: the colour name and its
    ''' first cell's text. The text is HTML-decoded so quotes compare as plain text. Rows without
    ''' that style are skipped.
    ''' </summary>
    Private Shared Function Rows(ByVal html As String) As List(Of KeyValuePair(Of String, String))
        Return Regex.Matches(html, "<tr style=""color:(\w+);"">\s*<td>([^<]*)</td>").Cast(Of Match)() _
            .Select(Function(m) New KeyValuePair(Of String, String)(m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value))).ToList()
    End Function

    <Fact>
    Public Sub Login_refuses_a_wrong_password_admits_the_right_one_and_logs_out()
        Using b As New Browser()
            ' A wrong password still answers 200, showing the login page again with the error
            ' instead of redirecting.
            Dim wrong = b.Login("admin", "nimda")
            Assert.Equal(HttpStatusCode.OK, wrong.StatusCode)
            Assert.Contains("Incorrect user name or password", Browser.Body(wrong))

            Dim right = b.Login("admin", "admin")
            ' Success is a 302 to Home, and the browser keeps the session cookie, so the next Get
            ' is signed in.
            Assert.Equal(HttpStatusCode.Found, right.StatusCode)
            Assert.Equal("/Home.aspx", Browser.Location(right))
            Dim home = Browser.Body(b.Get("/Home.aspx"))
            Assert.Contains("User: admin", home)
            Assert.Contains("Cardholders", home)

            b.Logout()
            ' After logout the same browser is no longer admitted, and Home redirects it to Login.
            Dim after = b.Get("/Home.aspx")
            Assert.Equal(HttpStatusCode.Found, after.StatusCode)
            Assert.Equal("/Login.aspx", Browser.Location(after))
        End Using
    End Sub

    <Fact>
    Public Sub The_root_sends_a_visitor_to_login_and_a_signed_in_user_home()
        Using b As New Browser()
            ' The root redirects to Home even for a visitor, and it is Home that then sends the
            ' visitor on to Login.
            Assert.Equal("/Home.aspx", Browser.Location(b.Get("/")))
            Assert.Equal("/Login.aspx", Browser.Location(b.Get("/Home.aspx")))
            b.Login("admin", "admin")
            Assert.Equal("/Home.aspx", Browser.Location(b.Get("/")))
            Assert.Equal("/Home.aspx", Browser.Location(b.Get("/Default.aspx")))
            Assert.Contains("User: admin", Browser.Body(b.Get("/Home.aspx")))
        End Using
    End Sub

    <Fact>
    Public Sub Login_past_the_web_clients_limit_shows_the_error_page()
        ' The seats are disposed in Finally, so a failed assertion still frees the browsers. The
        ' limit of three is the PC row's value, restored at the end.
        Dim seats As New List(Of Browser)
        Try
            For i As Integer = 1 To 3
                seats.Add(New Browser())
                Assert.Equal("/Home.aspx", Browser.Location(seats.Last().Login("guard", "guard")))
            Next
            Using late As New Browser()
                ' With three sessions signed in, the login page already shows the limit message
                ' before anything is posted.
                Assert.Contains("Maximum users limit reached", Browser.Body(late.Get("/Login.aspx")))
                ' Posting the credentials directly under the field names Email and Passwd
                ' redirects to the error page, which gives the reason.
                Dim refused = late.Post("/Login.aspx", New Dictionary(Of String, String) From {{"Email", "guard"}, {"Passwd", "guard"}})
                Assert.Equal("/Error.aspx", Browser.Location(refused))
                Assert.Contains("Cannot log in ; Maximum users limit reached", Browser.Body(late.Get("/Error.aspx")))
            End Using
            ' A seat freed by logging out can be taken again.
            seats(0).Logout()
            ' admin, a different user from the three guard sessions, gets in once one guard seat
            ' is freed.
            Using another As New Browser()
                Assert.Equal("/Home.aspx", Browser.Location(another.Login("admin", "admin")))
            End Using
        Finally
            For Each s In seats
                s.Dispose()
            Next
        End Try
        ' -1 is no limit.
        CardholdersTests.Sql("UPDATE PC SET Webclients = -1 WHERE ID = 1;")
        ' The Finally puts the limit back to three, so later tests in the shared served collection
        ' still see it.
        Try
            Using b As New Browser()
                Assert.DoesNotContain("Maximum users limit reached", Browser.Body(b.Get("/Login.aspx")))
            End Using
        Finally
            CardholdersTests.Sql("UPDATE PC SET Webclients = 3 WHERE ID = 1;")
        End Try
    End Sub

    <Fact>
    Public Sub Home_shows_the_latest_records_coloured_by_type_and_their_chosen_count()
        Using b As New Browser()
            b.Login("admin", "admin")
            Dim html = Browser.Body(b.Get("/Home.aspx"))
            Dim lines = Rows(html)
            ' By default twenty rows are listed, ending with the latest record, the card read that
            ' the log-id test finds as ID 22.
            Assert.Equal(20, lines.Count)
            Assert.Equal("Blue", lines.Last().Key)
            Assert.EndsWith("Card read  '00778899'  at reader  'Enrolment reader'  ", lines.Last().Value)
            Assert.Contains(lines, Function(l) l.Key = "Green" AndAlso l.Value.Contains("Access granted  'DOE Jane'  at reader  'Main entrance'"))
            Assert.Contains(lines, Function(l) l.Key = "Black" AndAlso l.Value.Contains("Access denied  'BROWN Paul'  at reader  'Car park'  unknown card card expired"))
            Assert.Contains(lines, Function(l) l.Key = "Red" AndAlso l.Value.Contains("Mains failure"))

            ' Choosing 5 posts back and keeps the last five of the twenty (indices 15 to 19), so
            ' the list is trimmed from its start.
            Dim five = Browser.Body(b.PostBack("/Home.aspx", html, "ctl00$Content$RadComboBox1", New Dictionary(Of String, String) From {{"ctl00$Content$RadComboBox1", "5"}}))
            Assert.Equal(lines.Skip(15).ToList(), Rows(five))

            ' A count that is not a whole number shows the validation message and keeps the
            ' previous count of 5.
            Dim bad = Browser.Body(b.PostBack("/Home.aspx", five, "ctl00$Content$RadComboBox1", New Dictionary(Of String, String) From {{"ctl00$Content$RadComboBox1", "many"}}))
            Assert.Contains("Please enter a whole number above 0", bad)
            Assert.Equal(5, Rows(bad).Count)
            ' The count is the user's: kept at logout, back at the next login.
            b.Logout()
            b.Login("admin", "admin")
            Assert.Equal(5, Rows(Browser.Body(b.Get("/Home.aspx"))).Count)
        End Using
    End Sub

    <Fact>
    Public Sub Rss_asks_for_credentials_then_lists_the_records_the_user_may_see()
        Using anonymous As New Browser()
            ' Without credentials the answer is 401 with a single Basic challenge.
            Dim r = anonymous.Get("/Rss.aspx")
            Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
            Assert.Equal("Basic", r.Headers.WwwAuthenticate.Single().Scheme)
        End Using
        ' The same account with a wrong password is refused with 401 as well.
        Using wrong As New Browser("guard", "admin")
            Assert.Equal(HttpStatusCode.Unauthorized, wrong.Get("/Rss.aspx").StatusCode)
        End Using
        Using reader As New Browser("guard", "guard")
            Dim r = reader.Get("/Rss.aspx")
            Assert.Equal(HttpStatusCode.OK, r.StatusCode)
            ' The body may start with a U+FEFF mark, which is trimmed before the XML is parsed.
            ' Each item's title carries one record's line.
            Dim titles = Xml.Linq.XDocument.Parse(Browser.Body(r).TrimStart(ChrW(&HFEFF))).Descendants("item").Select(Function(i) i.Element("title").Value).ToList()
            Assert.Equal(20, titles.Count)
            Assert.EndsWith("Card read  '00778899'  at reader  'Enrolment reader'  ", titles.Last())
            ' The warehouse's records are not guard's.
            Assert.DoesNotContain(titles, Function(t) t.Contains("Mains"))
        End Using
    End Sub

    <Fact>
    Public Sub GetFromCard_answers_the_last_log_id_and_the_card_readings_after_an_id()
        Using b As New Browser()
            b.Login("admin", "admin")
            ' The last log id is answered as plain text: 22 for the seed data.
            Assert.Equal("22", Browser.Body(b.Get("/getFromCard.aspx?q=lastLogID")))
            ' Only two card readings lie after id 19. They are listed newest first, as the array
            ' opens with ID 22.
            Dim json = Browser.Body(b.Get("/getFromCard.aspx?q=getLastCardReadings&lastLogId=19"))
            Dim codes = Regex.Matches(json, """Desc3"":""([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
            Assert.Equal({"00778899", "00D4E5F6"}, codes)
            Assert.StartsWith("[{""ID"":""22"",", json)
            ' Trn_Type is written as a bare number, while ID is a quoted string.
            Assert.Contains("""Trn_Type"":61,", json)
        End Using
    End Sub

    <Fact>
    Public Sub A_session_starting_without_its_database_is_sent_to_the_error_page()
        ' Moving the database file aside makes a new session fail to connect. The Finally moves it
        ' back so the other served tests still find it.
        Dim db = Path.Combine(ServedApp.PartDir, "src", "App_Data", "am5.db")
        File.Move(db, db & ".away")
        Try
            Using b As New Browser()
                Dim r = b.Get("/Login.aspx")
                ' The very first page of a new session redirects to the error page, which names
                ' the UDL file it tried.
                Assert.Equal("/Error.aspx", Browser.Location(r))
                Assert.Contains("Could not connect to database specified in ~/config/data.udl", Browser.Body(b.Get("/Error.aspx")))
            End Using
        Finally
            File.Move(db & ".away", db)
        End Try
    End Sub
End Class
