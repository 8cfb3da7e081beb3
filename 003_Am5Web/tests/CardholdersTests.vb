Imports System.Diagnostics
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The cardholders page: the list (filter, pages) and the edit form, whose saves are queued for the
''' access-control server as ImportOneCardHolderXML.
''' </summary>
<Collection("Served")>
Public Class CardholdersTests
    ''' <summary>
    ''' Drives the cardholders page as a browser would, through the Browser helper and the served
    ''' application. The tests post forms and grid commands back, read names, messages and fields
    ''' out of the returned HTML with regular expressions, and check the queue table of the served
    ''' SQLite database for what a save or delete sends. The list test checks paging and filtering.
    ''' The form tests check the mandatory fields, how access groups are added and removed before
    ''' saving, what a delete queues, and what a read-only user can and cannot do. Grid is the name
    ''' prefix of the grid's controls in posted forms.
    ''' </summary>
    Private Const Grid As String = "ctl00$Content$RadGrid1$"
    Private Const Page As String = "/Cardholders.aspx"

    ''' <summary>Runs SQL on the served database; answers the lines ("|" between columns).</summary>
    Friend Shared Function Sql(ByVal query As String) As String()
        ' The query is piped into the sqlite3 command-line tool, which prints each row on its own
        ' line with | between columns. Empty lines are dropped.
        Dim p = Process.Start(New ProcessStartInfo("sqlite3", """" & Path.Combine(ServedApp.PartDir, "src", "App_Data", "am5.db") & """") _
            With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        p.StandardInput.Write(query)
        p.StandardInput.Close()
        Dim out = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return out.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Friend Shared Function LastQueued() As String
        ' The ID is part of the line, so a newly queued message differs even when its text repeats
        ' an older one. With nothing queued the result is Nothing, and before and after still
        ' compare equal.
        Return Sql("SELECT ID || '|' || Cmd || '|' || Msg FROM QueueMsgAPI ORDER BY ID DESC LIMIT 1;").FirstOrDefault()
    End Function

    ''' <summary>What a browser posts of the page's text boxes, checked boxes and lists.</summary>
    Friend Shared Function Fields(ByVal html As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input ([^>]*)>")
            ' Attributes are read only in name="value" form, with entities decoded.
            Dim a = Regex.Matches(m.Groups(1).Value, "(\w+)=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(x) x.Groups(1).Value, Function(x) WebUtility.HtmlDecode(x.Groups(2).Value))
            Dim type = If(a.ContainsKey("type"), a("type"), "text")
            ' Left out, as a browser leaves them out: inputs without a name, submit buttons (Click
            ' posts only the one pressed), and check boxes or radio buttons not marked checked.
            If Not a.ContainsKey("name") OrElse type = "submit" OrElse ((type = "checkbox" OrElse type = "radio") AndAlso Not a.ContainsKey("checked")) Then Continue For
            ' A checked box without a value posts on, and a text box without one posts an empty
            ' string.
            d(a("name")) = If(a.ContainsKey("value"), a("value"), If(type = "text", "", "on"))
        Next
        For Each m As Match In Regex.Matches(html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' Only an option whose value is followed directly by selected counts. A list with none
            ' selected is not posted at all.
            Dim sel = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)"" selected")
            If sel.Success Then d(m.Groups(1).Value) = WebUtility.HtmlDecode(sel.Groups(1).Value)
        Next
        Return d
    End Function

    ''' <summary>Clicks a submit button of the page, posting its fields with the given changes.</summary>
    Friend Shared Function Click(ByVal b As Browser, ByVal path As String, ByVal html As String, ByVal button As String, Optional ByVal changes As Dictionary(Of String, String) = Nothing) As String
        Dim f = Fields(html)
        ' Posting the button's name with any value is how the page learns which button was
        ' pressed. The changes are applied afterwards, so they override the page's values.
        f(button) = "x"
        If changes IsNot Nothing Then
            For Each c In changes
                f(c.Key) = c.Value
            Next
        End If
        Return Browser.Body(b.PostBack(path, html, "", f))
    End Function

    Private Shared Function Names(ByVal html As String) As String()
        ' A cardholder row is three adjacent cells: an upper-case last name, a word, and a number
        ' made of a letter and digits. The first cell is taken.
        Return Regex.Matches(html, "<td>([A-Z]+)</td><td>\w*</td><td>[A-Z]\d+</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function Message(ByVal html As String) As String
        ' Gives an empty string when the page shows no red message.
        Return Regex.Match(html, "<div style='padding: 5px; color:red'>([^<]*)</div>").Groups(1).Value
    End Function

    Private Shared Function Fire(ByVal b As Browser, ByVal html As String, ByVal command As String) As String
        ' A grid command such as Page;2 or doFilter;text is posted as the event argument, with the
        ' grid as the event target.
        Return Browser.Body(b.PostBack(Page, html, "ctl00$Content$RadGrid1", New Dictionary(Of String, String) From {{"__EVENTARGUMENT", command}}))
    End Function

    <Fact>
    Public Sub The_list_shows_pages_of_the_users_cardholders_and_filters_them()
        Using b As New Browser()
            b.Login("admin", "admin")
            Dim html = Browser.Body(b.Get(Page))
            Assert.Equal({"BLACK", "DOE", "GREEN", "KING", "LANE", "MOORE", "NASH", "PRICE", "REED", "SMITH"}, Names(html))
            ' Twelve cardholders at ten per page: the first ten names here in alphabetical order,
            ' and the other two on page 2.
            Assert.Contains("Displaying page 1 of 2, items 1 to 10 of 12.", html)
            Dim second = Fire(b, html, "Page;2")
            Assert.Equal({"STONE", "WHITE"}, Names(second))
            ' A filter goes back to the first page and matches names, numbers and badges.
            Dim found = Fire(b, second, "doFilter;doe")
            Assert.Equal({"DOE"}, Names(found))
            ' The filter text stays in its box, so it is posted again with later commands.
            Assert.Matches("value=""doe"" name=""" & Regex.Escape(Grid) & "CommandItem\$filterTxt""", found)
            ' 00112233 matches no name, so SMITH is found through a number or badge.
            Assert.Equal({"SMITH"}, Names(Fire(b, found, "doFilter;00112233")))
        End Using
    End Sub

    <Fact>
    Public Sub A_new_cardholder_is_queued_and_one_without_number_or_last_name_is_refused()
        Dim form = Grid & "InsertForm$EditFormControl$"
        Using b As New Browser()
            b.Login("admin", "admin")
            Dim list = Browser.Body(b.Get(Page))
            Dim before = LastQueued()
            ' Each mandatory field is blanked in turn, on a fresh insert form opened from the
            ' list.
            For Each missing In {"txtNum", "txtLastName"}
                Dim insert = Click(b, Page, list, Grid & "CommandItem$btnNew")
                ' The hidden isNewLbl field holds True on an insert form.
                Assert.Contains("value=""True""", Regex.Match(insert, "<input[^>]*isNewLbl[^>]*>").Value)
                Dim values As New Dictionary(Of String, String) From {{form & "txtLastName", "ROSS"}, {form & "txtNum", "N100"}}
                values(form & missing) = ""
                Dim refused = Click(b, Page, insert, form & "OKButton", values)
                Assert.Equal("Error: item could not be inserted", Message(refused))
                ' A refused insert queues nothing.
                Assert.Equal(before, LastQueued())
            Next

            Dim blank = Click(b, Page, list, Grid & "CommandItem$btnNew")
            ' A new cardholder is valid and of type 1 (Cardholder) until changed.
            Assert.Contains("checked=""checked""", Regex.Match(blank, "<input[^>]*ValidCheckBox[^>]*>").Value)
            Assert.Contains("<option value=""1"" selected=""selected"">", blank)
            ' RadButton1 adds the group chosen in agCombo to the form before saving.
            Dim withGroup = Click(b, Page, blank, form & "RadButton1", New Dictionary(Of String, String) From {{form & "agCombo", "Warehouse"}})
            Dim saved = Click(b, Page, withGroup, form & "OKButton", New Dictionary(Of String, String) From {
                {form & "txtLastName", "ROSS"}, {form & "txtFirstName", "Al & Co"}, {form & "txtNum", "N100"}, {form & "BadgeComboBox", "00A1B2C3"},
                {form & "TypeComboBox", "2"}, {form & "DepartmentCombo", "Security"}})
            Assert.Equal("Item sent to be inserted", Message(saved))
            Assert.DoesNotContain("InsertForm", saved)
            ' Comparing the end of the line skips the generated ID. The ampersand is escaped in
            ' the XML, each access group ends in a semicolon, and empty dates stay as empty
            ' elements. The checked valid box gives Validated 1, and Site is Head office even
            ' though the form posts no site.
            Assert.EndsWith("|ImportOneCardHolderXML|<query><Number>N100</Number><Last_Name>ROSS</Last_Name><First_Name>Al &amp; Co</First_Name>" &
                "<Type>2</Type><Badge>00A1B2C3</Badge><Department>Security</Department><Access_Group>Warehouse;</Access_Group>" &
                "<From_Date></From_Date><To_Date></To_Date><Validated>1</Validated><Site>Head office</Site></query>", LastQueued())
        End Using
    End Sub

    <Fact>
    Public Sub An_edited_cardholder_is_queued_with_its_access_groups_and_the_list_refreshes()
        Dim form = Grid & "EditForm$EditFormControl$"
        Using b As New Browser()
            b.Login("admin", "admin")
            ' Item1 is the second row of the first page, DOE, opened through its edit column.
            Dim edit = Browser.Body(b.PostBack(Page, Browser.Body(b.Get(Page)), Grid & "Item1$EditCommandColumn", New Dictionary(Of String, String)))
            Dim f = Fields(edit)
            Assert.Equal("DOE", f(form & "txtLastName"))
            Assert.Equal("00445566", f(form & "BadgeComboBox"))
            Assert.Equal("Logistics", f(form & "DepartmentCombo"))
            ' An existing cardholder's number is read-only.
            Assert.Contains("readonly", Regex.Match(edit, "<input[^>]*txtNum[^>]*>").Value)
            Assert.Matches(">Office hours</label>", edit)
            ' The latest card readings, newest first, to take the badge from.
            Assert.Matches("<td>Enrolment reader</td><td>00778899</td>", edit)

            Dim added = Click(b, Page, edit, form & "RadButton1", New Dictionary(Of String, String) From {{form & "agCombo", "All doors"}})
            ' lstAccessGroups=0 selects the first group in the list, Office hours, for deletion.
            Dim removed = Click(b, Page, added, form & "deleteFromAGButton", New Dictionary(Of String, String) From {{form & "lstAccessGroups", "0"}})
            Assert.DoesNotContain(">Office hours</label>", removed)
            Dim saved = Click(b, Page, removed, form & "OKButton", New Dictionary(Of String, String) From {{form & "txtFirstName", "Janet"}})
            Assert.Equal("Item sent to update", Message(saved))
            ' The page rebinds its list through a script timer 3 seconds after the save.
            Assert.Contains("setTimeout('rebind()', 3000)", saved)
            ' Only the part before From_Date is compared, from the query onward, so the ID and
            ' command at the start are not checked.
            Assert.EndsWith("|<query><Number>E002</Number><Last_Name>DOE</Last_Name><First_Name>Janet</First_Name><Type>1</Type>" &
                "<Badge>00445566</Badge><Department>Logistics</Department><Access_Group>All doors;</Access_Group>", LastQueued().Split({"<From_Date>"}, StringSplitOptions.None)(0))
        End Using
    End Sub

    <Fact>
    Public Sub A_deleted_cardholder_is_queued_as_type_3()
        Using b As New Browser()
            b.Login("admin", "admin")
            Dim html = Browser.Body(b.Get(Page))
            ' Item2 is GREEN, the third name on the first page.
            Dim deleted = Browser.Body(b.PostBack(Page, html, Grid & "Item2$DeleteColumn", New Dictionary(Of String, String)))
            Assert.Equal("Item sent to be deleted", Message(deleted))
            ' A delete goes out as the same ImportOneCardHolderXML command, with Type 3 in place
            ' of the cardholder's own type.
            Assert.Matches("\|ImportOneCardHolderXML\|<query><Number>V001</Number><Last_Name>GREEN</Last_Name><First_Name>Ann</First_Name><Type>3</Type>", LastQueued())
        End Using
    End Sub

    <Fact>
    Public Sub A_read_only_user_can_open_a_cardholder_but_not_add_delete_or_save()
        Using b As New Browser()
            b.Login("viewer", "viewer")
            Dim html = Browser.Body(b.Get(Page))
            Assert.Contains("btnEdit", html)
            Assert.DoesNotContain("btnNew", html)
            Assert.DoesNotContain("btnDelete", html)
            Assert.DoesNotContain("DeleteColumn", html)
            ' Only the head office's cardholders.
            Assert.DoesNotContain("WHITE", Fire(b, html, "Page;2"))
            ' The edit form still opens for this user, with a warning and no OK button.
            Dim edit = Browser.Body(b.PostBack(Page, html, Grid & "Item0$EditCommandColumn", New Dictionary(Of String, String)))
            Assert.Contains("Warning: Read-only mode", edit)
            Assert.DoesNotContain("OKButton", edit)
            ' The form submitted all the same saves nothing.
            Dim before = LastQueued()
            ' The save is refused by the page's server code even when the button is posted
            ' directly.
            Dim refused = Click(b, Page, edit, Grid & "EditForm$EditFormControl$OKButton", New Dictionary(Of String, String) From {{Grid & "EditForm$EditFormControl$txtFirstName", "Jo"}})
            Assert.Equal("Error: item could not be updated", Message(refused))
            Assert.Equal(before, LastQueued())
        End Using
    End Sub
End Class
