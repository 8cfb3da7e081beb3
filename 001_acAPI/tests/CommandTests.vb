Imports System.Threading
Imports Xunit
Imports acAPI

''' <summary>
''' The commands, through the Spread stand-in to the access-control server stand-in: what reached
''' the server (the line it prints per command) or what came back. Synchronous calls need an X
''' display (SyncGiveResult calls Application.DoEvents): run under xvfb-run.
''' </summary>
Public Class CommandTests
    Implements IClassFixture(Of AcServerFixture)

    ''' <summary>
    ''' Drives each API command through the fixture's Spread daemon and server, then checks the one
    ''' line the server prints for it or the value a synchronous call returns. All tests share one
    ''' fixture, and so one API object and one line queue. The constructor empties that queue, and a
    ''' test that changes DestinationPCName puts it back. Lines are compared in the order the
    ''' commands were sent, which is also how a dropped command shows: the next line belongs to a
    ''' later command. The last tests type events into the server and count what the API raises from
    ''' its polling timer.
    ''' </summary>
    Private ReadOnly fx As AcServerFixture
    Private ReadOnly api As API

    Public Sub New(ByVal fixture As AcServerFixture)
        fx = fixture
        api = fixture.Api
        ' xUnit builds a new instance for each test, so clearing here drops any lines an earlier
        ' test left unread.
        fx.Clear()
    End Sub

    Private Function Holder(ByVal Number As String, ByVal LastName As String) As CardholderFields
        Dim h As New CardholderFields
        h.Number = Number
        h.Last_Name = LastName
        h.First_Name = "Ann"
        Return h
    End Function

    <Fact>
    Public Sub ImportCardHolder_SendsTheFieldsAndReturnsTheResult()
        Dim h = Holder("2001", "Lee")
        h.AddDynamicField("Shoe Size", "38")
        ' The server prints name=value pairs separated by spaces, so the surrounding spaces make
        ' each match whole. The space in the dynamic field's name comes out as an underscore.
        Assert.Equal(API.ImportResults.InsertSuccessfully, api.ImportCardHolder(h))
        Dim line = fx.NextLine()
        Assert.StartsWith("ImportOneCardHolderXML ", line)
        Assert.Contains(" Number=2001 Last_Name=Lee First_Name=Ann ", line)
        Assert.Contains(" Shoe_Size=38 ", line)
    End Sub

    <Fact>
    Public Sub ImportCardHolder_MissingMandatoryField()
        Assert.Equal(API.ImportResults.MandatoryFieldMissing, api.ImportCardHolder(Holder("2002", "")))
        ' An empty value prints as ''. The command is still delivered, and the result expected for
        ' the missing last name is MandatoryFieldMissing.
        Assert.Contains(" Number=2002 Last_Name='' ", fx.NextLine())
    End Sub

    <Fact>
    Public Sub ImportCardHolder_WithoutAnAnswerFails()
        ' No process has joined this group, so no answer comes and the call gives UpdateFailed.
        ' The Finally restores the group because the API object is shared with the other tests.
        api.DestinationPCName = "NOSERVER"
        Try
            Assert.Equal(API.ImportResults.UpdateFailed, api.ImportCardHolder(Holder("2003", "Lee")))
        Finally
            api.DestinationPCName = AcServerFixture.ServerGroup
        End Try
    End Sub

    <Fact>
    Public Sub ChangeUserLogin()
        api.ChangeUserLogin("operator", "secret")
        Assert.Equal("ChangeUserLogin CmdLine='/us=operator /pw=secret'", fx.NextLine())
    End Sub

    <Fact>
    Public Sub ActivateAllDoorRelays_EachState()
        api.ActivateAllDoorRelays(1, API.DoorRelayStates.ConstantON)
        Assert.Equal("ActivateAllDoorRelay CtrID=1 AlwaysMode=1", fx.NextLine())
        api.ActivateAllDoorRelays(1, API.DoorRelayStates.Delay, 5)
        Assert.Equal("ActivateAllDoorRelay CtrID=1 Delay=5", fx.NextLine())
        api.ActivateAllDoorRelays(1, API.DoorRelayStates.Normal, 5)
        ' In Normal state the delay of 5 is not sent.
        Assert.Equal("ActivateAllDoorRelay CtrID=1 NormalMode=1", fx.NextLine())
    End Sub

    <Fact>
    Public Sub ActivateAllDoorRelays_DropsAStateOutOfRange()
        ' 3 lies outside DoorRelayStates, so nothing is sent. That shows as the next line
        ' belonging to ExecuteProcess.
        api.ActivateAllDoorRelays(1, CType(3, API.DoorRelayStates))
        api.ExecuteProcess(99)
        Assert.Equal("ExecuteProcess pID=99", fx.NextLine())
    End Sub

    <Fact>
    Public Sub SetRelayState()
        api.SetRelayState(3, API.RelayStates.Delay, 4)
        Assert.Equal("ActivateRelay OutputID=3 Delay=4", fx.NextLine())
        api.SetRelayState(3, API.RelayStates.ConstantOFF, 4)
        ' ConstantOFF goes out as another command, OutputAction, and the delay of 4 is not sent.
        Assert.Equal("OutputAction OutputID=3 Action=7", fx.NextLine())
    End Sub

    <Fact>
    Public Sub SetInputState()
        api.SetInputState(4, API.InputStates.Delay, 10)
        Assert.Equal("ActivateInput InputID=4 Delay=10", fx.NextLine())
        api.SetInputState(4, API.InputStates.ConstantDeactivate)
        ' ConstantDeactivate likewise goes out as a different command, ActivateDeactiveInput, with
        ' no delay.
        Assert.Equal("ActivateDeactiveInput InputID=4 CodeAction=8", fx.NextLine())
    End Sub

    <Fact>
    Public Sub SetInputGroupState()
        api.SetInputGroupState(2, API.InputGroupStates.Arm_Constantly, 30)
        Assert.Equal("ActiveDeactiveInputGroup InputGroupID=2 InputGroupMode=16 Delay=30", fx.NextLine())
    End Sub

    <Fact>
    Public Sub ExecuteProcessAndAction()
        api.ExecuteProcess(7)
        Assert.Equal("ExecuteProcess pID=7", fx.NextLine())
        api.ExecuteAction(8)
        Assert.Equal("ExecuteAction pID=8", fx.NextLine())
    End Sub

    <Fact>
    Public Sub ScreenVideoReportApplicationSoundMessage()
        api.OpenScreen("Cardholders", 1, 2, 3, 4)
        ' The five arguments land in Param1, Param3, Param4, onRecordID and onTabNumber; no Param2
        ' is sent.
        Assert.Equal("OpenScreen Param1=Cardholders Param3=1 Param4=2 onRecordID=3 onTabNumber=4", fx.NextLine())
        api.PreviewVideo(5)
        Assert.Equal("PreviewVideo Param1=5", fx.NextLine())
        api.PreviewReport("Journal.rpt")
        Assert.Equal("PreviewReport Param1=Journal.rpt", fx.NextLine())
        api.ExecuteApplication("report.exe")
        Assert.Equal("ExecuteApp Param1=report.exe", fx.NextLine())
        api.PlaySound("bell.wav")
        Assert.Equal("PlaySound Param1=bell.wav", fx.NextLine())
        api.DisplayMessage("Door <A> & B")
        ' A value with spaces is printed quoted. The angle brackets and ampersand arrive unchanged
        ' after the trip through the XML message.
        Assert.Equal("DisplayMessage Param1='Door <A> & B'", fx.NextLine())
    End Sub

    <Fact>
    Public Sub InsertTextinLogAndStatusBar()
        api.InsertTextinLog("Shift start")
        ' The same MenuPrint and FloodUpdateText commands, when they reach the API as events,
        ' raise TextForLog and TextForStatusBar.
        Assert.Equal("MenuPrint st='Shift start' Soc=1 mStyle=0 JustinLog=0 inViewPhotoAlso=0", fx.NextLine())
        api.InsertTextinStatusBar("Loading", 50)
        Assert.Equal("FloodUpdateText srv='' pb=50 st=Loading", fx.NextLine())
    End Sub

    <Fact>
    Public Sub InitializeControllerAndRecreateMemoryTables()
        api.InitializeController(1, True, API.EraseOptions.ALLmemory)
        ' True for the card flag is sent as WithoutCard=1, and ALLmemory as Param=7.
        Assert.Equal("CC_InitializeController CtrID=1 WithoutCard=1 Param=7", fx.NextLine())
        api.RecreateMemoryTables(2)
        Assert.Equal("CC_RecreateMemoryTables CtrID=2 ReStartPolling=0 WantClearMemory=1", fx.NextLine())
    End Sub

    <Fact>
    Public Sub ControllerQueries()
        ' The server answers with its own clock, so only a 10-second window around now is checked.
        Assert.InRange(api.GetTimeDate(2), Now.AddSeconds(-5), Now.AddSeconds(5))
        Assert.Equal("00000011", api.GetDigitalInputStatus(2))
        Assert.Equal("CTL-4 rev A", api.GetHardwareVersion(2))
        Assert.Equal("4.10.1", api.GetFirmareVersion(2))
        Assert.Equal(1250L, api.GetMemoryOccupation(2))
        ' Each synchronous query carries a SyncID, whose value is not checked.
        For Each cmd In {"GetTimeDate", "GetDigitalInputStatus", "GetHardwareVersion", "GetFirmareVersion", "GetMemoryOccupation"}
            Assert.StartsWith(cmd & " CtrID=2 SyncID=", fx.NextLine())
        Next
    End Sub

    <Fact>
    Public Sub Polling_StartAndStop()
        api.StartPolling(1, 2)
        Assert.True(api.isPollingNow())
        api.StopPolling(1)
        Assert.False(api.isPollingNow())
        Assert.StartsWith("StartPolling CtrID=1 NetID=2 SyncID=", fx.NextLine())
        ' isPollingNow is itself a command to the server, so it prints a line after each of the
        ' start and the stop.
        Assert.StartsWith("isPollingNow SyncID=", fx.NextLine())
        Assert.StartsWith("StopPolling CtrID=1 SyncID=", fx.NextLine())
        Assert.StartsWith("isPollingNow SyncID=", fx.NextLine())
    End Sub

    <Fact>
    Public Sub EventTypedIntoTheServer_ReachesApi()
        Dim got As New ManualResetEventSlim
        Dim text As String = Nothing
        Dim handler As API.ControllerCommunicationErrorEventHandler = Sub(t)
                                                                          text = t
                                                                          got.Set()
                                                                      End Sub
        AddHandler api.ControllerCommunicationError, handler
        fx.Type("PollingError Text=""Controller 2 not answering"" CtrSoc=1")
        ' The event is raised from the API's polling timer, not on this thread, so the test waits
        ' up to 10 seconds for the handler to signal.
        Assert.True(got.Wait(10000))
        RemoveHandler api.ControllerCommunicationError, handler
        ' The double quotes typed around the text are not part of what the handler receives.
        Assert.Equal("Controller 2 not answering", text)
    End Sub

    ''' <summary>
    ''' Types a MenuPrint event for each text into the server; answers the texts raised as TextForLog
    ''' once all have come, or after 30 seconds.
    ''' </summary>
    Private Function Logged(ByVal texts As List(Of String)) As List(Of String)
        Dim got As New Concurrent.ConcurrentQueue(Of String)
        ' Overlapping timer ticks may call the handler at the same time, hence the concurrent
        ' queue.
        Dim handler As API.TextForLogEventHandler = Sub(t) got.Enqueue(t)
        AddHandler api.TextForLog, handler
        For Each t In texts
            fx.Type("MenuPrint st=" & t)
        Next
        Dim until = Now.AddSeconds(30)
        While got.Count < texts.Count AndAlso Now < until
            Thread.Sleep(100)
        End While
        ' After the expected count is reached, a further 300 ms lets any surplus raise arrive
        ' before the handler is removed. A duplicate then makes the caller's comparison fail
        ' instead of going unseen.
        Thread.Sleep(300)
        RemoveHandler api.TextForLog, handler
        ' Returns what arrived, so a timeout shows as a shorter list.
        Return got.ToList()
    End Function

    <Fact>
    Public Sub EventBurst_IsRaisedWhole()
        ' The fixture set SpreadConfiguration: one timer polls the mailbox. Its ticks may
        ' overlap, so the order within the burst is not compared.
        Dim got = Logged(Enumerable.Range(1, 200).Select(Function(i) CStr(i)).ToList())
        ' Sorting puts the numbers in order, and Assert.Equal also checks there are exactly 200,
        ' so a lost or doubled event fails.
        Assert.Equal(Enumerable.Range(1, 200), got.Select(Function(t) CInt(t)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub LongEvents_AreRaisedWholeThoughTicksOverlap()
        ' Reading a long message keeps a tick busy past the next tick, which polls beside it.
        Dim texts = Enumerable.Range(1, 10).Select(Function(n) n & New String("x"c, 20000)).ToList()
        ' TrimEnd strips the 20000 padding characters and leaves the number to sort by, for
        ' example 10 from 10xxx…x. All ten texts must arrive whole and once each.
        Assert.Equal(texts, Logged(texts).OrderBy(Function(t) CInt(t.TrimEnd("x"c))))
    End Sub
End Class
