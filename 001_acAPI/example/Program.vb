Imports acAPI

''' <summary>
''' The library's short example: talks to the access-control server named on the command line,
''' prints every event API raises, calls each public command once and prints what each
''' synchronous call returns, then waits for events until Enter is pressed.
''' Usage: acAPIExample.exe [port@host] [DestinationPCName]
''' </summary>
Module Program
    ''' <summary>
    ''' Runs once against a live server. Main points the API at the Spread daemon and server group
    ''' given on the command line, sends a cardholder and then each command in turn, and blocks on
    ''' the console while the handlers below print the events that arrive. Declaring the field
    ''' WithEvents is what lets the Handles clauses attach. They take effect when Main assigns the
    ''' new API, so every handler is wired before the first command goes out. Each handler turns its
    ''' arguments into one console line, and records go through Describe.
    ''' </summary>
    Private WithEvents Api As API

    Sub Main(ByVal args() As String)
        Api = New API
        ' Both settings are assigned before any call, because every command is addressed through
        ' them. Without arguments, the daemon is taken as port 4803 on this machine, in the
        ' port@host form.
        Api.SpreadConfiguration = If(args.Length > 0, args(0), "4803@localhost")
        Api.DestinationPCName = If(args.Length > 1, args(1), "ACSERVER")
        Console.WriteLine("Spread " & Api.SpreadConfiguration & ", server " & Api.DestinationPCName)

        Dim holder As New CardholderFields
        holder.Number = "1001"
        holder.Last_Name = "Lee"
        holder.First_Name = "Ann"
        holder.Badge = "12345678"
        ' A field outside the fixed set. The test suite shows it reaching the server with its
        ' space turned into an underscore (Shoe_Size=38).
        holder.AddDynamicField("Shoe Size", "38")
        ' Synchronous: the call waits for the server's answer, and the ImportResults value is
        ' printed by its name.
        Console.WriteLine("ImportCardHolder = " & Api.ImportCardHolder(holder).ToString())

        Api.ChangeUserLogin("operator", "secret")
        Api.ActivateAllDoorRelays(1, API.DoorRelayStates.Delay, 5)
        Api.SetRelayState(3, API.RelayStates.ConstantON)
        Api.SetInputState(4, API.InputStates.Delay, 10)
        Api.SetInputGroupState(2, API.InputGroupStates.Arm_Constantly)
        Api.ExecuteProcess(7)
        Api.ExecuteAction(8)
        Api.OpenScreen("Cardholders", 1)
        Api.PreviewVideo(2)
        Api.PreviewReport("Journal.rpt")
        Api.ExecuteApplication("report.exe")
        Api.PlaySound("bell.wav")
        Api.DisplayMessage("Hello from the example")
        Api.InsertTextinLog("Example started")
        Api.InsertTextinStatusBar("Example working", 50)
        Api.InitializeController(1, False, API.EraseOptions.EventBufferOnly)
        Api.RecreateMemoryTables(1)

        Console.WriteLine("GetTimeDate = " & Api.GetTimeDate(1).ToString("yyyy-MM-dd HH:mm:ss"))
        Console.WriteLine("GetDigitalInputStatus = " & Api.GetDigitalInputStatus(1))
        Console.WriteLine("GetHardwareVersion = " & Api.GetHardwareVersion(1))
        Console.WriteLine("GetFirmareVersion = " & Api.GetFirmareVersion(1))
        Console.WriteLine("GetMemoryOccupation = " & Api.GetMemoryOccupation(1))
        Api.StartPolling(1)
        ' isPollingNow asks the server, so these two lines show the state it reports after each
        ' command.
        Console.WriteLine("isPollingNow after StartPolling = " & Api.isPollingNow())
        Api.StopPolling(1)
        Console.WriteLine("isPollingNow after StopPolling = " & Api.isPollingNow())

        Console.WriteLine("Waiting for events; press Enter to end.")
        Console.ReadLine()
        ' Ends the process at once, together with any other threads still running, instead of
        ' returning from Main.
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' An event record as its public fields, name=value.
    ''' </summary>
    Private Function Describe(ByVal record As Object) As String
        ' Reflection sees public fields only, so properties of a record do not appear. A field
        ' holding Nothing prints as an empty value, because Convert.ToString turns Nothing into an
        ' empty string.
        Dim parts As New List(Of String)
        For Each f In record.GetType().GetFields()
            parts.Add(f.Name & "=" & Convert.ToString(f.GetValue(record)))
        Next
        Return String.Join(" ", parts)
    End Function

    Private Sub Api_AccessEvent(ByVal r As AccessEventRecord) Handles Api.AccessEvent
        Console.WriteLine("AccessEvent: " & Describe(r))
    End Sub

    Private Sub Api_AlarmEvent(ByVal r As AlarmEventRecord) Handles Api.AlarmEvent
        Console.WriteLine("AlarmEvent: " & Describe(r))
    End Sub

    Private Sub Api_TechnicalEvent(ByVal r As TechnicalEventRecord) Handles Api.TechnicalEvent
        Console.WriteLine("TechnicalEvent: " & Describe(r))
    End Sub

    Private Sub Api_UserEvent(ByVal r As UserEventRecord) Handles Api.UserEvent
        Console.WriteLine("UserEvent: " & Describe(r))
    End Sub

    ''' <summary>
    ''' Raised for a command or event type the API has no handling for, with the command name and
    ''' its parameters as XML; in the tests, NewThing comes with
    ''' &lt;query&gt;&lt;A&gt;1&lt;/A&gt;&lt;/query&gt;.
    ''' </summary>
    Private Sub Api_APInotDocumented(ByVal Cmd As String, ByVal ParamtersXML As String) Handles Api.APInotDocumented
        Console.WriteLine("APInotDocumented: " & Cmd & " " & ParamtersXML)
    End Sub

    Private Sub Api_ControllerCommunicationError(ByVal Text As String) Handles Api.ControllerCommunicationError
        Console.WriteLine("ControllerCommunicationError: " & Text)
    End Sub

    Private Sub Api_ControllerCommunicationOK(ByVal Text As String) Handles Api.ControllerCommunicationOK
        Console.WriteLine("ControllerCommunicationOK: " & Text)
    End Sub

    Private Sub Api_TextForLog(ByVal Text As String) Handles Api.TextForLog
        Console.WriteLine("TextForLog: " & Text)
    End Sub

    Private Sub Api_TextForStatusBar(ByVal Text As String, ByVal Percent As Byte) Handles Api.TextForStatusBar
        Console.WriteLine("TextForStatusBar: " & Text & " " & Percent & "%")
    End Sub

    Private Sub Api_SpreadPollingError(ByVal r As Integer) Handles Api.SpreadPollingError
        Console.WriteLine("SpreadPollingError: " & r)
    End Sub

    ''' <summary>
    ''' FunctionName names the API routine that caught the exception, such as API:Perform or
    ''' API:AnalyseEvent, which the tests look for.
    ''' </summary>
    Private Sub Api_ExceptionHappen(ByVal FunctionName As String, ByVal ex As Exception) Handles Api.ExceptionHappen
        Console.WriteLine("ExceptionHappen: " & FunctionName & ": " & ex.Message)
    End Sub
End Module
