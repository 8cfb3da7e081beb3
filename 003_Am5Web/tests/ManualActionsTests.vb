Imports System.Text.RegularExpressions

''' <summary>
''' The manual actions page: each tab's request is queued for the access-control server; the tabs follow
''' the screen rights 70 (relays) and 88 (actions and processes).
''' </summary>
<Collection("Served")>
Public Class ManualActionsTests
    ''' <summary>
    ''' Every request in this class goes to this one page path, and every control name is built from
    ''' the prefix below.
    ''' </summary>
    Private Const Page As String = "/ManualActions.aspx"
    Private Const C As String = "ctl00$Content$"

    ''' <summary>
    ''' Takes the markup from the tab strip's id up to the nearest closing list tag (Singleline lets
    ''' the lazy match cross lines), then answers each anchor's text in page order. An anchor whose
    ''' text holds nested markup is not matched.
    ''' </summary>
    Private Shared Function Tabs(ByVal html As String) As String()
        Dim strip = Regex.Match(html, "id=""ctl00_Content_RadTabStrip1"".*?</ul>", RegexOptions.Singleline).Value
        Return Regex.Matches(strip, "<a [^>]*>([^<]*)</a>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Answers every option on the whole page that has a numeric value, as "value text" with the
    ''' text trimmed. Options from all combo boxes come back in one array in page order, which is
    ''' why the guard test sees relays and relay states together.
    ''' </summary>
    Private Shared Function Options(ByVal html As String) As String()
        Return Regex.Matches(html, "<option value=""(\d+)""[^>]*>\s*([^<]*?)\s*</option>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value).ToArray()
    End Function

    ''' <summary>Shows the tab, then clicks its button with the given choices; answers the queued row.</summary>
    Private Shared Function Send(ByVal b As Browser, ByVal tab As Integer, ByVal button As String, ByVal choices As Dictionary(Of String, String)) As String
        ' Loads the page fresh, then posts back the tab strip with the tab index as the event
        ' argument, so the server renders that tab. The button is then clicked from that rendered
        ' markup, so its form state is the shown tab's.
        Dim shown = Browser.Body(b.PostBack(Page, Browser.Body(b.Get(Page)), C & "RadTabStrip1", New Dictionary(Of String, String) From {{"__EVENTARGUMENT", tab.ToString()}}))
        Dim sent = CardholdersTests.Click(b, Page, shown, C & button, choices)
        ' The status block must be made visible and carry the sent message before the queued row
        ' is read.
        Assert.Matches("statusFielset"" style=""display:block;"">\s*<span id=""ctl00_Content_StatusLabel"" class=""message"">Request sent<", sent)
        ' The queued row is split at its first bar only, and the part after it is answered, so any
        ' bars inside the request text stay in it.
        Return CardholdersTests.LastQueued().Split({"|"c}, 2)(1)
    End Function

    <Fact>
    Public Sub Each_tab_lists_its_choices_and_queues_its_request()
        Using b As New Browser()
            b.Login("admin", "admin")
            Dim html = Browser.Body(b.Get(Page))
            ' admin sees all four tabs, and the first tab's two actions are the only options on
            ' the page.
            Assert.Equal({"Execute an action", "Execute a process", "Relays", "Input groups"}, Tabs(html))
            Assert.Equal({"1 Sound the siren", "2 Print the attendance"}, Options(html))
            ' Tab indices run 0 to 3 in the order asserted above. Each tab has its own button and
            ' combo box, and the answer is the request name, a bar, then its XML query.
            Assert.Equal("ExecuteAction|<query><pID>2</pID></query>", Send(b, 0, "RadButton2", New Dictionary(Of String, String) From {{C & "RadComboBox2", "2"}}))
            Assert.Equal("ExecuteProcess|<query><pID>3</pID></query>", Send(b, 1, "RadButton1", New Dictionary(Of String, String) From {{C & "RadComboBox1", "3"}}))
            ' A delay activates the relay for the seconds given; the other states are output actions.
            Assert.Equal("ActivateRelay|<query><OutputID>2</OutputID><Delay>5</Delay></query>", Send(b, 2, "RadButton3",
                New Dictionary(Of String, String) From {{C & "RadComboBox3", "2"}, {C & "RelayStateComboBox", "100"}, {C & "DelayTextBox", "5"}}))
            ' State 7 is not the delay state, so the request becomes OutputAction with the state
            ' as Action and no Delay element.
            Assert.Equal("OutputAction|<query><OutputID>1</OutputID><Action>7</Action></query>", Send(b, 2, "RadButton3",
                New Dictionary(Of String, String) From {{C & "RadComboBox3", "1"}, {C & "RelayStateComboBox", "7"}}))
            ' No choice sets the group mode or the 30 delay, so these expected values are whatever
            ' the tab supplies unchanged.
            Assert.Equal("ActiveDeactiveInputGroup|<query><InputGroupID>2</InputGroupID><InputGroupMode>Disarm_DuringMinutes</InputGroupMode><Delay>30</Delay></query>",
                Send(b, 3, "RadButton4", New Dictionary(Of String, String) From {{C & "RadComboBox4", "2"}}))
        End Using
    End Sub

    <Fact>
    Public Sub Tabs_without_the_users_screen_rights_are_hidden()
        Using guard As New Browser()
            guard.Login("guard", "guard")
            Dim html = Browser.Body(guard.Get(Page))
            ' Without right 88 the action and process tabs are gone, while Relays, under right 70,
            ' stays.
            Assert.Equal({"Relays", "Input groups"}, Tabs(html))
            ' The first tab left is shown, with the relays of guard's company and the four relay states.
            Assert.Equal({"1 Barrier relay", "2 Main door strike", "1 Normal", "100 Activate for a delay", "6 Constant on", "7 Constant off"}, Options(html))
        End Using
        ' viewer is the opposite case: Relays is hidden while the action and process tabs stay.
        Using viewer As New Browser()
            viewer.Login("viewer", "viewer")
            Assert.Equal({"Execute an action", "Execute a process", "Input groups"}, Tabs(Browser.Body(viewer.Get(Page))))
        End Using
    End Sub
End Class
