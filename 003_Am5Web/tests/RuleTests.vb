Imports System.Diagnostics
Imports System.Web
Imports System.Web.SessionState
Imports Am5Web
Imports Am5Web.orm

''' <summary>
''' A database made from the part's schema and seed script, for the rules that read translations.
''' </summary>
Public Class SeedDb
    Implements IDisposable
    ''' <summary>
    ''' Each fixture instance gets its own database in the temp folder, named by a new GUID, so test
    ''' classes do not share a file.
    ''' </summary>
    Public ReadOnly File As String = Path.Combine(Path.GetTempPath(), "am5-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        ' The database is built by feeding the whole seed script to sqlite3, which creates the
        ' file at that path. The errors returned by Run are dropped here.
        Run(IO.File.ReadAllText(Path.Combine(ServedApp.PartDir, "src", "App_Data", "am5.sql")))
    End Sub

    ''' <summary>Runs SQL on the database with sqlite3; answers its errors.</summary>
    Public Function Run(ByVal sql As String) As String
        ' The path is quoted so spaces in the temp folder survive. Standard output is not
        ' redirected, and only standard error is read.
        Dim p = Process.Start(New ProcessStartInfo("sqlite3", """" & File & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True})
        p.StandardInput.Write(sql)
        ' Closing input ends the script so sqlite3 can exit. Errors are read to the end before
        ' WaitForExit, so a full error pipe cannot stall the child.
        p.StandardInput.Close()
        Dim errors = p.StandardError.ReadToEnd()
        p.WaitForExit()
        ' An empty answer means sqlite3 printed no errors, which the tests assert after their
        ' writes.
        Return errors
    End Function

    Public Function NewTranslation() As Translation
        ' The language code is left empty. The tests expect captions in the language held in the
        ' database's Parameters.
        Dim t As New Translation("", "Access control")
        ' The connection string is set after construction, pointing at this fixture's file.
        t.connectionString = "Provider=SQLite;Data Source=" & File
        Return t
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes a class fixture after all tests of that class, and the file is deleted
        ' then.
        IO.File.Delete(File)
    End Sub
End Class

Public Class TranslationTests
    Implements IClassFixture(Of SeedDb)
    Private ReadOnly db As SeedDb

    ''' <summary>
    ''' xUnit creates one SeedDb per test class and passes it to each test's instance, so rows one
    ''' test inserts remain for the others in the class.
    ''' </summary>
    Public Sub New(ByVal db As SeedDb)
        Me.db = db
    End Sub

    <Fact>
    Public Sub A_key_with_a_row_gives_its_caption_in_the_parameters_language()
        Dim t = db.NewTranslation()
        ' When a row exists, its caption is answered and the default text passed in is ignored.
        Assert.Equal("User:", t.tr("lblLabels_0", "Login", "frmLogin"))
        ' Access keys (&) are taken out; keys and screens match without case.
        Assert.Equal("Sign in", t.tr("BTNLOGIN", "Login", "FRMLOGIN"))
        ' tf formats the found caption with its arguments, here 30 into the {0} place.
        Assert.Equal("Refresh interval : 30 seconds", t.tf("refreshInterval", "Refresh interval : {0} seconds", 30))
        ' Lookup tables are read by ID; the same ID in two tables keeps two captions.
        Assert.Equal("Access granted with job code", t.tr("2", "2", "", "Log_Events", "ID"))
        Assert.Equal("Activate for a delay", t.tr("2", "2", "", "ActionChoice", "ID"))
    End Sub

    <Fact>
    Public Sub A_key_without_a_row_gives_the_default_text_and_is_noted()
        Dim t = db.NewTranslation()
        ' Without a row the default text is answered. An empty default gives back the key itself,
        ' as the next line shows.
        Assert.Equal("Show last", t.tr("ShowLastLabel", "Show last", "Web"))
        Assert.Equal("nothingHere", t.tr("nothingHere", "", "Web"))
        ' The missing key is recorded in _untranslated_cache with its default text, key, screen
        ' and the field name Field.
        Assert.Contains("""Show last""; Key: 'ShowLastLabel';Screen: 'Web'; fieldName: 'Field'", t._untranslated_cache)
        ' Without a database every text is its default.
        Assert.Equal("User:", New Translation("EN", "x").tr("lblLabels_0", "User:", "frmLogin"))
    End Sub

    <Fact>
    Public Sub A_row_that_cannot_be_read_leaves_the_database_open_to_writes()
        ' Adds a row with a NULL caption and a user row that the lookup below fails to read, both
        ' into the class's shared database.
        db.Run("INSERT INTO Multilang VALUES ('noCaption', 'Web', 'EN', NULL); INSERT INTO [user] VALUES (9, 'odd', '', 99999999999);")
        ' Reading the NULL caption throws InvalidCastException out of tr.
        Assert.Throws(Of InvalidCastException)(Function() db.NewTranslation().tr("noCaption", "x", "Web"))
        ' The update gets through only if the failed read left no connection holding a lock on the
        ' file. Empty error output means it went through.
        Assert.Equal("", db.Run("UPDATE Parameters SET Lang = Lang;"))
        ' ORM.ConnectionString is shared state, so it is pointed at this database before the user
        ' lookup.
        orm.ORM.ConnectionString = "Provider=SQLite;Data Source=" & db.File
        ' The lookup of the odd user throws, and the next update checks again that writes still go
        ' through.
        Assert.ThrowsAny(Of Exception)(Function() User.Select("odd"))
        Assert.Equal("", db.Run("UPDATE Parameters SET Lang = Lang;"))
    End Sub
End Class

Public Class LogRecordTests
    Implements IClassFixture(Of SeedDb)
    Private ReadOnly db As SeedDb

    Public Sub New(ByVal db As SeedDb)
        Me.db = db
        ' Builds a request context by hand with an in-process session, so code that reads
        ' HttpContext.Current.Session can run outside a server.
        Dim ctx As New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer("test", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' LogRecord lines take the translation and the date format from the session. With
        ' yyyy-MM-dd HH:mm the seconds are dropped, giving 05:06 in every expected line.
        ctx.Session("Translation") = db.NewTranslation()
        ctx.Session("date_format") = "yyyy-MM-dd HH:mm"
        ' The constructor runs before each test, so removing the translation in the last test
        ' affects only that test's context.
        HttpContext.Current = ctx
    End Sub

    Private Shared Function Line(ByVal type As Integer, Optional ByVal desc1 As Integer = 0, Optional ByVal desc2 As String = "",
                                 Optional ByVal desc3 As String = "Desc", Optional ByVal input As Long = 0, Optional ByVal empPhoto As String = "") As String
        ' Every line uses the same date, From and Desc3 defaults, so the expected texts differ
        ' only in what the type and descriptions add.
        Dim r As New LogRecord With {.Trn_Type = type, .mDate = New Date(2026, 3, 4, 5, 6, 7), .From_Name = "From",
                                     .Desc1 = desc1, .Desc2 = desc2, .Desc3 = desc3, .mInput = input, .EmpPhoto = empPhoto}
        Return r.PollingAnalyse()
    End Function

    <Fact>
    Public Sub Access_lines_tell_granted_and_the_reasons_of_a_denial()
        ' A granted access line lists the date, the cardholder text and the reader, with trailing
        ' spaces where no reason follows.
        Assert.Equal("2026-03-04 05:06  Access granted  'Desc'  at reader  'From'   ", Line(1))
        ' Type 2 appends Desc1 as the job code, 7 here.
        Assert.Equal("2026-03-04 05:06  Access granted with job code  'Desc'  at reader  'From'   job code 7", Line(2, 7))
        ' Below 250 each bit adds its reason; for an escorted card (an input) the escort reasons.
        Assert.EndsWith("'From'  unknown card card expired", Line(3, , "5"))
        Assert.EndsWith("'From'  escort missing DeniedEscort4", Line(4, , "5", , 2))
        ' From 256 the card is not approved yet, and 255 is taken off.
        Assert.EndsWith("'From'  wrong time zone (not approved yet)", Line(3, , "257"))
        ' From 250 the whole value is one reason.
        Assert.EndsWith("'From' card blocked", Line(3, , "251"))
        ' A reason that is no number spoils the whole line.
        Assert.Equal("", Line(3, , "x"))
    End Sub

    <Fact>
    Public Sub Alarm_and_controller_lines_tell_their_source()
        ' Desc1 1 adds "delayed". The photo field, used here as Bus2, does not appear in the line.
        Assert.Equal("2026-03-04 05:06  ** Start of alarm Desc on input  'From'    -  delayed", Line(10, 1, , , , "Bus2"))
        Assert.Equal("2026-03-04 05:06  Controller reset   'Desc'  on controller  'From'  ", Line(25))
        ' Satellite alarm bits, weight 16 excepted; weight 16 alone is the loss of communication.
        Assert.Equal("2026-03-04 05:06  Satellite alarm  'Desc'  tamper power failure (satellite) on controller  'From'  ", Line(33, 1, "19"))
        ' Here 16 is alone, so "communication lost" is shown right after the description. In the
        ' line above, 19 carries 16 plus lower bits, and only the lower bits' reasons appear.
        Assert.Equal("2026-03-04 05:06  Satellite alarm  'Desc' communication lost  on controller  'From'  ", Line(33, 0, "16"))
        ' With Desc1 0, bit 8 comes out as SatelliteAlarm8.
        Assert.Equal("2026-03-04 05:06  Satellite alarm  'Desc'  SatelliteAlarm8  on controller  'From'  ", Line(33, 0, "8"))
    End Sub

    <Fact>
    Public Sub User_and_guard_lines_lay_out_the_date_their_own_way()
        ' Types 90 and 94 differ in stars, spacing and word order, so the expected strings are
        ' kept exact.
        Assert.Equal("*** 2026-03-04 05:06   Guard tour started  'Desc'  at checkpoint  'From'   ", Line(90))
        Assert.Equal("2026-03-04 05:06 Guard tour ended 'From' by guard 'Desc'", Line(94))
        ' Type 73 reads Desc1 2 as the ActionChoice caption and Desc3 as the seconds, and the
        ' photo field supplies the user name.
        Assert.Equal("2026-03-04 05:06 Manual action  'From' Activate for a delay 5 seconds - User: admin", Line(73, 2, , "5", , "admin"))
        ' Type 81 shows the user from the photo field and From in brackets.
        Assert.Equal("2026-03-04 05:06 User logged in - User: admin (From)", Line(81, , , , , "admin"))
        Assert.Equal("2026-03-04 05:06  Card read  'Desc'  at reader  'From'  ", Line(61))
    End Sub

    <Fact>
    Public Sub Colours_follow_the_type_with_the_first_rule_winning()
        ' Each case builds a record with only its type set.
        Dim colour = Function(t As Integer) New LogRecord With {.Trn_Type = t}.Color
        Assert.Equal(Drawing.Color.Green, colour(31))
        Assert.Equal(Drawing.Color.Black, colour(4))
        Assert.Equal(Drawing.Color.Red, colour(32))
        Assert.Equal(Drawing.Color.Red, colour(15))
        Assert.Equal(Drawing.Color.Blue, colour(61))
        ' Type 5 matches no colour rule and gives Color.Empty.
        Assert.Equal(Drawing.Color.Empty, colour(5))
    End Sub

    <Fact>
    Public Sub Without_a_translation_in_the_session_a_line_is_empty()
        ' The session made by the constructor loses its Translation, and PollingAnalyse then
        ' answers an empty line rather than throwing.
        HttpContext.Current.Session.Remove("Translation")
        Assert.Equal("", Line(1))
    End Sub
End Class

Public Class SettingsTests
    <Fact>
    Public Sub An_ini_file_reads_sections_and_keys_without_case_and_saves_them_back()
        Dim ini As New INIFile()
        ' The contents hold a comment, a key whose value contains an equals sign, a line with no
        ' equals sign and a key with an empty value.
        ini.Contents = "; comment" & vbCrLf & "[Application]" & vbCrLf & "log_count=20" & vbCrLf & "a = b=c" & vbCrLf & "flag" & vbCrLf & "[data]" & vbCrLf & "x="
        ' Section and key names match whatever their case.
        Assert.Equal("20", ini.GetValue("application", "LOG_COUNT"))
        ' A line is split at its first equals sign only, and neither side is trimmed, so the key
        ' "a " and the value " b=c" keep their spaces.
        Assert.Equal(" b=c", ini.GetValue("application", "a "))
        ' A line without an equals sign gives no value: Nothing, or the default when one is
        ' passed.
        Assert.Null(ini.GetValue("application", "flag"))
        Assert.Equal("default", ini.GetValue("application", "flag", "default"))
        ' An empty value after the equals sign is an empty string, not Nothing.
        Assert.Equal("", ini.GetValue("data", "x"))
        Assert.Null(ini.GetValue("nosection", "x"))

        Dim file = Path.GetTempFileName()
        Try
            ' Setting a key in a section that does not exist yet adds that section, as the reload
            ' shows.
            ini.SetValue("admin", "log_count", "50")
            ini.SaveFile(file)
            Dim again As New INIFile(file)
            Assert.Equal("50", again.GetValue("admin", "log_count"))
            Assert.Equal("20", again.GetValue("application", "log_count"))
            ' Saving writes Environment.NewLine line ends, with a blank line after the comment
            ' before the first section.
            Assert.StartsWith("; comment" & Environment.NewLine & Environment.NewLine & "[Application]", again.Contents)
        Finally
            IO.File.Delete(file)
        End Try
        ' Once the file is deleted, LoadFile throws FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Sub() ini.LoadFile(file))
        ' A Nothing section name finds only an unnamed section.
        Assert.Null(New INIFile() With {.Contents = "[a]" & vbCrLf & "k=1"}.GetValue(Nothing, "k"))
    End Sub

    <Fact>
    Public Sub Card_readings_are_json_whatever_the_culture_and_the_text()
        Dim dt As New DataTable()
        dt.Columns.Add("Amount", GetType(Double))
        dt.Columns.Add("Desc3", GetType(String))
        dt.Rows.Add(1.5, "a" & vbTab & "b" & vbCrLf & "c" & vbLf & "d")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' fr-FR formats 1.5 as "1,5", so the culture is switched to show the JSON still uses a
        ' dot. The Finally restores the thread's culture for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("fr-FR")
        Try
            ' Tab, carriage return and line feed are escaped as \t, \r and \n inside the JSON
            ' string.
            Assert.Equal("[{""Amount"":1.5,""Desc3"":""a\tb\r\nc\nd""}]", getFromCard.FromDataTable(dt))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub The_cardholder_filter_searches_every_column_with_quotes_doubled()
        ' An empty search gives an empty clause.
        Assert.Equal("", Cardholder.getFilterClause({"Num"}, ""))
        ' Each column gets a LIKE with the text between percent signs, joined by OR in the given
        ' order, and the quote in O'B is doubled.
        Assert.Equal(" AND (EmpName LIKE ('%O''B%') OR Num LIKE ('%O''B%'))", Cardholder.getFilterClause({"EmpName", "Num"}, "O'B"))
    End Sub
End Class
