Imports System.Xml

''' <summary>
''' Client facade: public calls catch every exception and report it through ExceptionHappen instead
''' of throwing. Functions therefore return a default value on failure (ImportCardHolder: UpdateFailed).
''' </summary>
Public Class API
    ''' <summary>
    ''' Carries a "Class:Member" label and the exception; errors forwarded from the helpers keep the
    ''' helper's own label.
    ''' </summary>
    Public Event ExceptionHappen(ByVal FunctionName As String, ByVal ex As Exception)
    Public Event SpreadPollingError(ByVal r As Integer)
    ''' <summary>
    ''' Raised for a command that Perform does not know, or for a log transaction type that
    ''' AnalyseEvent does not map, with the raw parameter XML.
    ''' </summary>
    Public Event APInotDocumented(ByVal Cmd As String, ByVal ParamtersXML As String)
    Public Event TextForLog(ByVal Text As String)
    ''' <summary>
    ''' Percent comes from FloodUpdateText as a Long and is narrowed with CByte, so a value above
    ''' 255 throws inside Perform and is reported instead of raised.
    ''' </summary>
    Public Event TextForStatusBar(ByVal Text As String, ByVal Percent As Byte)

    ''' <summary>
    ''' These four events are raised only by AnalyseEvent, one per TreatEvent message whose
    ''' transaction type falls in a known group.
    ''' </summary>
    Public Event AccessEvent(ByVal anAccessEventRecord As AccessEventRecord)
    Public Event AlarmEvent(ByVal anAlarmEventRecord As AlarmEventRecord)
    Public Event TechnicalEvent(ByVal anTechnicalEventRecord As TechnicalEventRecord)
    Public Event UserEvent(ByVal anUserEventRecord As UserEventRecord)

    ''' <summary>
    ''' The text is whatever DeSerialisation.PollingError extracts from the message parameter.
    ''' </summary>
    Public Event ControllerCommunicationError(ByVal Text As String)
    Public Event ControllerCommunicationOK(ByVal Text As String)


    ''' <summary>
    ''' WithEvents lets the handlers below forward each helper's ExceptionHappen and
    ''' SpreadPollingError to callers of this class.
    ''' </summary>
    Private WithEvents ObjComOper As New ComOper
    Private WithEvents ObjFromXML As New DeSerialisation
    Private WithEvents ObjSpread As New Spread

    ''' <summary>
    ''' Every outgoing command is addressed to this PC name; it stays unset until the property is
    ''' assigned, so commands sent before that get no explicit target.
    ''' </summary>
    Private m_DestinationPCName As String
    ''' <summary>
    ''' The ANSI entry point of Kernel32, which writes the text to an attached debugger; it is used
    ''' only for tracing in message and event handling.
    ''' </summary>
    Public Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)
    ''' <summary>
    ''' Codes 0 and 1 are the success results, and failures start at 10 and count up to 17.
    ''' ImportCardHolder casts the server's numeric answer straight into this type, so an unlisted
    ''' number still comes back unchanged.
    ''' </summary>
    Public Enum ImportResults
        UpdateSuccessfully = 0
        InsertSuccessfully
        MandatoryFieldMissing = 10
        UpdateFailed
        InsertFailed
        AuthorisationExcedded
        CannotChangeGuard
        DuplicateName
        CardHolderDeleted
        BadgeCodeNotOK
    End Enum
    ''' <summary>
    ''' Only 0 to 2 are accepted; ActivateAllDoorRelays turns each one into flag arguments instead
    ''' of sending the number.
    ''' </summary>
    Public Enum DoorRelayStates As Long
        Normal = 0
        ConstantON = 1
        Delay
    End Enum
    ''' <summary>
    ''' SetRelayState sends 1, 6 and 7 unchanged as the output action code; 100 only picks the
    ''' delayed-activation request and is never sent as a code.
    ''' </summary>
    Public Enum RelayStates As Long
        Normal = 1
        ConstantON = 6
        ConstantOFF = 7
        Delay = 100
    End Enum
    ''' <summary>
    ''' SetInputState sends 0, 9 and 8 unchanged as the input action code, while 100 picks the
    ''' delayed-activation request instead.
    ''' </summary>
    Public Enum InputStates As Long
        Normal = 0
        ConstantActivate = 9
        ConstantDeactivate = 8
        Delay = 100
    End Enum
    ''' <summary>
    ''' The numeric value of each member is sent unchanged as the group action code, together with
    ''' the caller's Delay, whatever the member.
    ''' </summary>
    Public Enum InputGroupStates As Long
        Disarm_DuringSeconds = 9
        Disarm_DuringMinutes = 10
        Disarm_Constantly = 11
        Disarm_UntilTimeZone = 13
        Disarm_NONE_CancelPreviousDelay = 12
        Arm_DuringSeconds = 14
        Arm_DuringMinutes = 15
        Arm_Constantly = 16
        Arm_UntilTimeZone = 18
        Arm_NONE_CancelPreviousDelay = 17
    End Enum
    ''' <summary>
    ''' The values combine three bits, 1, 2 and 4; for example 3 = 1 + 2, 5 = 1 + 4, 6 = 2 + 4 and 7
    ''' = 1 + 2 + 4, which covers all three.
    ''' </summary>
    Public Enum EraseOptions As Byte
        EventBufferOnly = 1
        AllDBExceptCardholder = 2
        CardholderOnly = 4
        EventBuffer_And_AllDBExceptCardholder = 3
        EventBuffer_AndCardholder = 5
        AllDB_NoBuffer = 6
        ALLmemory = 7
    End Enum
    Public Property DestinationPCName() As String
        Get
            Try
                Return m_DestinationPCName
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:DestinationPCName", ex)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                m_DestinationPCName = value

            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:DestinationPCName", ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Reading goes straight to the Spread object, and writing restarts the connection with the new
    ''' value.
    ''' </summary>
    Public Property SpreadConfiguration() As String
        Get
            Try
                Return ObjSpread.SpreadConfiguration
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:DestinationPCName", ex)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ObjSpread.SpreadConfiguration = value
                ' Setting the configuration ends the running connection and its timer, then
                ' reconnects at once with the new value.
                ObjSpread.DesInit()
                ObjSpread.StartConnect()
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:DestinationPCName", ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Every outgoing request goes through here, so a send failure is reported under
    ''' "API:SpreadSend" and the public caller carries on.
    ''' </summary>
    Private Sub SpreadSend(ByVal PCName As String, ByVal Message As String)
        Try
            ObjSpread.SpreadSend(PCName, Message)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:SpreadSend", ex)
        End Try
    End Sub
    Private Sub ObjSpread_ExceptionHappen(ByVal FunctionName As String, ByVal ex As Exception) Handles ObjSpread.ExceptionHappen
        RaiseEvent ExceptionHappen(FunctionName, ex)
    End Sub

    ''' <summary>
    ''' Expects a root element whose children include "cmd" and "param". It takes the markup inside
    ''' each of them and hands the pair to Perform.
    ''' </summary>
    Public Sub ObjSpread_MessageArrive(ByVal Message As String) Handles ObjSpread.MessageArrive
        Try
            Dim doc As New XmlDocument
            ' With no resolver, external DTDs and entities are not fetched while the incoming text
            ' loads.
            doc.XmlResolver = Nothing
            doc.LoadXml(Message)
            Dim X As XmlNode, i As XmlNode
            X = doc.DocumentElement
            Dim Cmd As String = "", Param As String = ""
            ' If a child name repeats, the last one wins; a missing "param" leaves Param empty,
            ' and LoadXml in Perform then throws and reports it.
            For Each i In X.ChildNodes()
                Select Case i.Name
                    Case "cmd"
                        ' An element with no child makes FirstChild Nothing, and the resulting
                        ' exception drops the whole message through the Catch below.
                        Cmd = i.FirstChild.OuterXml

                    Case "param"
                        Param = i.FirstChild.OuterXml

                End Select

            Next
            Perform(Cmd, Param)
        Catch ex As Exception
            OutputDebugString(Now & "ObjSpread_MessageArrive Exception !!!" & vbNewLine)
            RaiseEvent ExceptionHappen("API:ObjSpread_MessageArrive", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Loads Param as its own XML document and routes it by Cmd. A sync answer goes back to
    ''' ComOper, and the other known commands are decoded by DeSerialisation and raised as events.
    ''' </summary>
    Private Sub Perform(ByVal Cmd As String, ByVal Param As String)
        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            ' For this one marker value nothing is parsed and Param is cleared, so the handler
            ' gets an empty document and APInotDocumented gets an empty parameter.
            If Param <> "Ah" Then
                doc.LoadXml(Param)
            Else
                Param = ""
            End If
            Select Case Cmd
                Case "TreatEvent"
                    ' Param is passed along so that AnalyseEvent can report the raw XML when the
                    ' transaction type is unknown.
                    AnalyseEvent(ObjFromXML.TreatEvent(doc), Param)
                Case "syncGetResult"
                    ' This stores the answer that the query functions below fetch afterwards with
                    ' SyncGiveResult, using their sync ID.
                    ObjComOper.syncGetResult(doc)
                Case "PollingError"
                    RaiseEvent ControllerCommunicationError(ObjFromXML.PollingError(doc))
                Case "ComOK"
                    RaiseEvent ControllerCommunicationOK(ObjFromXML.ComOK(doc))
                Case "MenuPrint"
                    RaiseEvent TextForLog(ObjFromXML.MenuPrint(doc))
                Case "FloodUpdateText"
                    ' Both variables are filled by FloodUpdateText through its arguments before
                    ' the status-bar event is raised.
                    Dim Percent As Long = 0
                    Dim MenuStr As String = ""
                    ObjFromXML.FloodUpdateText(doc, Percent, MenuStr)
                    RaiseEvent TextForStatusBar(MenuStr, CByte(Percent))
                Case Else
                    RaiseEvent APInotDocumented(Cmd, Param)
            End Select
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:Perform", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the cardholder, then reads the answer stored under the sync ID that the request
    ''' builder assigned. The trimmed text is converted to a number and returned as an ImportResults
    ''' code.
    ''' </summary>
    Public Function ImportCardHolder(ByVal Holder As CardholderFields) As ImportResults
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.ImportCardHolder(Holder, syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            ' The same trimming is used by every query below: it drops the first 8 and the last 9
            ' characters, so a 20-character answer keeps characters 9 to 11. An answer shorter
            ' than 17 characters gives Mid a negative length, which throws and falls into the
            ' Catch.
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            ' A non-numeric answer makes CInt throw, so the result becomes UpdateFailed through
            ' the Catch.
            Return CInt(result)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:ImportCardHolder", ex)
            ' No readable answer is a failure, not the default UpdateSuccessfully.
            Return ImportResults.UpdateFailed
        End Try
    End Function
    Public Sub ChangeUserLogin(ByVal User As String, ByVal Password As String)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.ChangeUserLogin(User, Password))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:ChangeUserLogin", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the three states onto delay and two flags: Normal sends (0, True, False), ConstantON
    ''' sends (0, False, True), and Delay sends (Delay, False, False). The Delay argument is used
    ''' only in that last case.
    ''' </summary>
    Public Sub ActivateAllDoorRelays(ByVal db_ControllerID As Long, ByVal DoorRelayState As DoorRelayStates, Optional ByVal Delay As Integer = 0)
        Try
            Select Case CType(DoorRelayState, Long)
                ' A value cast from outside 0 to 2 returns quietly, with nothing sent and no event
                ' raised.
                Case Is > DoorRelayStates.Delay, Is < DoorRelayStates.Normal
                    'wrong value
                    Exit Sub
                Case DoorRelayStates.ConstantON
                    'ConstantON
                    SpreadSend(m_DestinationPCName, ObjComOper.ActivateAllDoorRelay(db_ControllerID, 0, False, True))
                    Exit Sub
                Case DoorRelayStates.Delay
                    SpreadSend(m_DestinationPCName, ObjComOper.ActivateAllDoorRelay(db_ControllerID, Delay, False, False))
                    Exit Sub
                Case Else
                    'Normal
                    SpreadSend(m_DestinationPCName, ObjComOper.ActivateAllDoorRelay(db_ControllerID, 0, True, False))
            End Select

        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:ActivateAllDoorRelays", ex)
        End Try

    End Sub
    ''' <summary>
    ''' The Delay argument is ignored unless RelayState is Delay, which uses the separate
    ''' activate-relay request.
    ''' </summary>
    Public Sub SetRelayState(ByVal db_OutputID As Long, ByVal RelayState As RelayStates, Optional ByVal Delay As Integer = 0)
        Try
            If RelayState = RelayStates.Delay Then
                SpreadSend(m_DestinationPCName, ObjComOper.ActivateRelay(db_OutputID, Delay, False, False))
            Else
                ' The enum value itself is the action code, for example ConstantOFF sends 7.
                SpreadSend(m_DestinationPCName, ObjComOper.OutputAction(db_OutputID, CType(RelayState, Long)))
            End If
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:SetRelayState", ex)
        End Try
    End Sub
    ''' <summary>
    ''' As with relays, Delay matters only for the Delay state; any other state sends its number,
    ''' for example ConstantDeactivate sends 8.
    ''' </summary>
    Public Sub SetInputState(ByVal db_InputID As Long, ByVal InputState As InputStates, Optional ByVal Delay As Integer = 0)
        Try
            If InputState = InputStates.Delay Then
                SpreadSend(m_DestinationPCName, ObjComOper.ActivateInput(db_InputID, Delay))
            Else
                SpreadSend(m_DestinationPCName, ObjComOper.ActivateDeactiveInput(db_InputID, CType(InputState, Long)))
            End If
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:SetInputState", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike relays and inputs, every state goes through one request with both the code and Delay,
    ''' for example Arm_DuringMinutes sends 15 plus Delay.
    ''' </summary>
    Public Sub SetInputGroupState(ByVal InputGroupID As Long, ByVal InputGroupState As InputGroupStates, Optional ByVal Delay As Integer = 0)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.ActiveDeactiveInputGroup(InputGroupID, CType(InputGroupState, Long), Delay))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:SetInputGroupState", ex)
        End Try
    End Sub
    Public Sub ExecuteProcess(ByVal db_ProcessID As Long)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.ExecuteProcess(db_ProcessID))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:ExecuteProcess", ex)
        End Try

    End Sub

    Public Sub ExecuteAction(ByVal db_ActionID As Long)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.ExecuteAction(db_ActionID))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:ExecuteAction", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Every optional argument defaults to 0 and is passed unchanged to the request builder.
    ''' </summary>
    Public Sub OpenScreen(ByVal Screen As String, Optional ByVal MinMax As Integer = 0, Optional ByVal ViewPhotoListReader As Long = 0, Optional ByVal onRecordID As Long = 0, Optional ByVal onTabNumber As Integer = 0)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.OpenScreen(Screen, MinMax, ViewPhotoListReader, onRecordID, onTabNumber))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:OpenScreen", ex)
        End Try
    End Sub
    Public Sub PreviewVideo(ByVal db_CameraID As Long)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.PreviewVideo(db_CameraID))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:PreviewVideo", ex)
        End Try
    End Sub
    Public Sub PreviewReport(ByVal ReportFile As String)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.PreviewReport(ReportFile))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:PreviewReport", ex)
        End Try
    End Sub

    Public Sub ExecuteApplication(ByVal ApplicationPath As String)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.ExecuteApp(ApplicationPath))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:SpreadSend", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The extra arguments to MenuPrint are fixed here, so callers control only the text.
    ''' </summary>
    Public Sub InsertTextinLog(ByVal Text As String)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.MenuPrint(Text, 0, False, False, 1))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:InsertTextinLog", ex)
        End Try
    End Sub
    Public Sub InsertTextinStatusBar(ByVal Text As String, ByVal Percent As Byte)
        Try
            ' Text and percent are passed in the reverse order of this method's parameters, with
            ' an empty third argument.
            SpreadSend(m_DestinationPCName, ObjComOper.FloodUpdateText(Percent, Text, ""))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:InsertTextinStatusBar", ex)
        End Try
    End Sub
    Public Sub PlaySound(ByVal SoundFile As String)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.PlaySound(SoundFile))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:PlaySound", ex)
        End Try
    End Sub
    Public Sub DisplayMessage(ByVal Message As String)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.DisplayMessage(Message))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:DisplayMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With the defaults, cardholders are not skipped and erase option 6 (bits 2 + 4) is sent, so
    ''' the event buffer bit is not set.
    ''' </summary>
    Public Sub InitializeController(ByVal db_ControllerID As Long, Optional ByVal WithoutCardholder As Boolean = False, Optional ByVal EraseOption As EraseOptions = EraseOptions.AllDB_NoBuffer)
        Try
            SpreadSend(m_DestinationPCName, ObjComOper.CC_InitializeController(db_ControllerID, WithoutCardholder, CByte(EraseOption)))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:InitializeController", ex)
        End Try

    End Sub
    Public Sub RecreateMemoryTables(ByVal db_ControllerID As Long)
        Try
            ' CStr turns the builder's return value into the text that is sent.
            SpreadSend(m_DestinationPCName, CStr(ObjComOper.CC_RecreateMemoryTables(db_ControllerID, False, True)))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:RecreateMemoryTables", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the default Date value when the trimmed answer is empty or when anything throws,
    ''' since neither path reaches an explicit Return.
    ''' </summary>
    Public Function GetTimeDate(ByVal db_ControllerID As Long) As Date
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.GetTimeDate(db_ControllerID, syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            ' Trim is applied only for the conversion; an answer of only spaces passes this test,
            ' and then CDate throws and lands in the Catch.
            If result <> "" Then
                Return CDate(Trim(result))
            End If

        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:GetTimeDate", ex)
        End Try
    End Function
    Public Function GetDigitalInputStatus(ByVal db_ControllerID As Long) As String
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.GetDigitalInputStatus(db_ControllerID, syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            Return Trim(result)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:GetDigitalInputStatus", ex)
            Return ""
        End Try
    End Function
    Public Function GetHardwareVersion(ByVal db_ControllerID As Long) As String
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.GetHardwareVersion(db_ControllerID, syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            Return Trim(result)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:GetHardwareVersion", ex)
            Return ""
        End Try

    End Function
    Public Function GetFirmareVersion(ByVal db_ControllerID As Long) As String
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.GetFirmareVersion(db_ControllerID, syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            Return Trim(result)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:GetFirmareVersion", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 both for a real zero and for any failure, including a non-numeric answer that
    ''' makes CLng throw.
    ''' </summary>
    Public Function GetMemoryOccupation(ByVal db_ControllerID As Long) As Long
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.GetMemoryOccupation(db_ControllerID, syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            Return CLng(Trim(result))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:GetMemoryOccupation", ex)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Answers True only when the trimmed text is exactly "1"; any other text, and any exception,
    ''' gives False.
    ''' </summary>
    Public Function isPollingNow() As Boolean
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.isPollingNow(syncID))
            Dim result As String = ObjComOper.SyncGiveResult(syncID, False)
            result = Mid(result, 9, Len(result) - 17)
            result = Replace(result, Chr(10), "")
            Return result = "1"
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:isPollingNow", ex)
        End Try

    End Function
    ''' <summary>
    ''' Both IDs default to 0 and are passed unchanged; the answer is fetched but thrown away, so
    ''' the call only reports failures through ExceptionHappen.
    ''' </summary>
    Public Sub StartPolling(Optional ByVal db_ControllerID As Long = 0, Optional ByVal db_NetworkID As Long = 0)
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.StartPolling(syncID, db_ControllerID, db_NetworkID))
            ' The fetch follows the send, as in the query functions, although its value is not
            ' used.
            ObjComOper.SyncGiveResult(syncID, False)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:StartPolling", ex)
        End Try
    End Sub
    Public Sub StopPolling(Optional ByVal db_ControllerID As Long = 0)
        Try
            Dim syncID As Long
            SpreadSend(m_DestinationPCName, ObjComOper.StopPolling(syncID, db_ControllerID))
            ObjComOper.SyncGiveResult(syncID, False)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:StopPolling", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses the record type from Trn_Type and copies LogRecord fields into it, then raises the
    ''' matching event. The same LogRecord field means different things for each group, for example
    ''' EmpPhoto is a photo file name, a bus marker or a user name.
    ''' </summary>
    Private Sub AnalyseEvent(ByVal LogEVT As LogRecord, ByVal Param As String)
        Try

            Select Case LogEVT.Trn_Type
                    '1-ByteCodeAccepted
                    '2-ByteCodeDenied
                    '3-GuardTourStarted:MsgbyeTduAnticipee
                    '4-GuardTourExpired:MsgByeDepasse
                Case 1, 2, 3, 4, 61, 62, 63
                    Dim AnEventRecord As New AccessEventRecord
                    AnEventRecord.EventDate = LogEVT.mDate
                    AnEventRecord.EventType = CType(LogEVT.Trn_Type, AccessEventRecord.EventTypes)
                    AnEventRecord.ReaderName = LogEVT.From_Name

                    ' Only types 1 to 4 carry a transaction code in Desc1; types 61 to 63 leave it
                    ' unset.
                    If LogEVT.Trn_Type < 5 Then AnEventRecord.TransactionCode = LogEVT.Desc1
                    AnEventRecord.CardHolderName = LogEVT.Desc3
                    AnEventRecord.CardHolderPhotoFileName = LogEVT.EmpPhoto
                    AnEventRecord.isEscort = (LogEVT.mInput <> 0)

                    ' A non-numeric Desc2 makes CInt throw, and the Catch then drops the whole
                    ' event without raising AccessEvent.
                    If Len(LogEVT.Desc2) > 0 Then
                        OutputDebugString(Now & " AnalyseEvent Before Call AnalyseDeniedReason:" & vbNewLine)
                        Dim Denied As Integer = CInt(LogEVT.Desc2)
                        AnalyseDeniedReason(AnEventRecord, Denied, AnEventRecord.isEscort)
                        OutputDebugString(Now & " AnalyseEvent After Call AnalyseDeniedReason:" & Denied _
                                          & vbNewLine)
                    End If
                    AnEventRecord.db_ReaderID = LogEVT.Reader
                    AnEventRecord.db_ControllerID = LogEVT.Controller
                    AnEventRecord.db_CardHolderID = LogEVT.CardHolder
                    AnEventRecord.db_ReaderSocID = LogEVT.Soc
                    AnEventRecord.db_CardHolderSocID = LogEVT.Soc2
                    AnEventRecord.db_CameraID = LogEVT.CameraID
                    AnEventRecord.db_TableLOG_ID = LogEVT.ID

                    RaiseEvent AccessEvent(AnEventRecord)
                    '10-OutputActivationDel
                    '11-OutputActivation
                    '12-OutputDeactivationDel
                    '13-OutputDeactivation
                    '14-InputActivationDel
                    '15-InputActivation
                    '16-InputDeactivationDel
                    '17-InputDeactivation
                Case 10, 11, 12, 13, 14, 15, 16, 17
                    Dim AnEventRecord As New AlarmEventRecord
                    AnEventRecord.EventDate = LogEVT.mDate
                    AnEventRecord.EventType = CType(LogEVT.Trn_Type, AlarmEventRecord.EventTypes)
                    ' A Desc1 of 1 turns an immediate start-of-alarm into a delayed one; other
                    ' types keep the type cast from Trn_Type.
                    If LogEVT.Desc1 = 1 And LogEVT.Trn_Type = AlarmEventRecord.EventTypes.StartOfAlarm_Immediate Then AnEventRecord.EventType = AlarmEventRecord.EventTypes.StartOfAlarm_Delayed
                    AnEventRecord.InputName = LogEVT.From_Name
                    ' For alarm events EmpPhoto holds no photo; the literal "Bus2" is the only
                    ' value that sets the flag.
                    If LogEVT.EmpPhoto = "Bus2" Then AnEventRecord.isFromBus2 = True Else AnEventRecord.isFromBus2 = False
                    AnEventRecord.isDoorContact = LogEVT.isDoorContact
                    AnEventRecord.isRTX = LogEVT.isRTX
                    AnEventRecord.DoorName = LogEVT.DoorName

                    AnEventRecord.db_ControllerID = LogEVT.Controller
                    AnEventRecord.db_InputID = LogEVT.mInput
                    AnEventRecord.db_SocID = LogEVT.Soc
                    AnEventRecord.db_CameraID = LogEVT.CameraID
                    AnEventRecord.db_TableLOG_ID = LogEVT.ID

                    RaiseEvent AlarmEvent(AnEventRecord)
                    '22-EventPCFail
                    '23-EventComFail
                    '24-EventACFail
                    '25-EventLowBat
                    '26-EventSABOT
                    '27-EventSpare1
                    '28-EventDownLoadBegin
                    '29-EventDownLoadEnds
                    '31-OutputActivationDel2
                    '32-OutputActivation2
                    '33-OutputDeactivationDel2
                    '34-OutputDeactivation2
                    '35-OvertimingRunning

                Case 22, 23, 24, 25, 26, 27, 28, 29, 31, 32, 33, 34, 35
                    Dim AnEventRecord As New TechnicalEventRecord
                    AnEventRecord.EventDate = LogEVT.mDate
                    AnEventRecord.EventType = CType(LogEVT.Trn_Type, TechnicalEventRecord.EventTypes)
                    AnEventRecord.ControllerName = LogEVT.From_Name
                    AnEventRecord.db_ControllerID = LogEVT.Controller
                    AnEventRecord.db_SocID = LogEVT.Soc
                    AnEventRecord.db_TableLOG_ID = LogEVT.ID
                    ' For reader connect and disconnect events, From_Name names the reader, so it
                    ' moves to ReaderName and ControllerName is cleared.
                    If LogEVT.Trn_Type = TechnicalEventRecord.EventTypes.ReaderDisconnected Or LogEVT.Trn_Type = TechnicalEventRecord.EventTypes.ReaderConnected Then
                        AnEventRecord.db_ReaderID = LogEVT.Reader
                        AnEventRecord.ReaderName = LogEVT.From_Name
                        AnEventRecord.ControllerName = ""
                    End If

                    RaiseEvent TechnicalEvent(AnEventRecord)

                Case 70, 71, 72, 81, 82
                    Dim AnEventRecord As New UserEventRecord
                    AnEventRecord.EventDate = LogEVT.mDate
                    AnEventRecord.EventType = CType(LogEVT.Trn_Type, UserEventRecord.EventTypes)
                    ' Login and logout carry a workstation name in From_Name; the other user types
                    ' carry a screen name there and details in Desc3.
                    If LogEVT.Trn_Type = UserEventRecord.EventTypes.Login Or LogEVT.Trn_Type = UserEventRecord.EventTypes.Logout Then
                        AnEventRecord.WorkStationName = LogEVT.From_Name
                    Else
                        AnEventRecord.RecordScreen = LogEVT.From_Name
                        AnEventRecord.RecordDetails = LogEVT.Desc3
                    End If
                    ' For user events EmpPhoto carries the user name.
                    AnEventRecord.UserName = LogEVT.EmpPhoto
                    AnEventRecord.db_UserID = LogEVT.User
                    AnEventRecord.db_SocID = LogEVT.Soc
                    AnEventRecord.db_TableLOG_ID = LogEVT.ID

                    RaiseEvent UserEvent(AnEventRecord)

                ' Any type not listed above, including the gaps such as 5 to 9, ends up here.
                Case Else

                    RaiseEvent APInotDocumented("TreatEvent", Param)

            End Select

        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:AnalyseEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Values below 250 are a bit mask, read from the least significant bit as position 1.
    ''' Positions 3 and 8 mean different things for escort and normal badges. A value of 250 or more
    ''' sets only the access-group flag.
    ''' </summary>
    Private Sub AnalyseDeniedReason(ByRef AccessRecord As AccessEventRecord, ByVal DeniedValue As Integer, ByVal isEscort As Boolean)
        Try
            If DeniedValue < 250 Then
                ' Converts the value to hex, then to 4 bits per hex digit, pads to 8 and reverses,
                ' so position n is bit n-1. For example 37 gives "25", then "00100101", then
                ' "10100100", which sets positions 1, 3 and 6.
                Dim Bin As String = Zero(Binaire(Dec2Hex(CStr(DeniedValue))), 8)
                Bin = StrReverse(Bin)
                If Mid(Bin, 1, 1) = "1" Then AccessRecord.Denied_WrongFinger = True
                If Mid(Bin, 2, 1) = "1" Then AccessRecord.Denied_WrongKeypadCode = True
                If Mid(Bin, 4, 1) = "1" Then AccessRecord.Denied_Time = True
                If Mid(Bin, 5, 1) = "1" Then AccessRecord.Denied_APB = True
                If Mid(Bin, 6, 1) = "1" Then AccessRecord.Denied_ReaderNotAllowed = True
                If Mid(Bin, 7, 1) = "1" Then AccessRecord.Denied_SiteCode = True

                ' Positions 3 and 8 are shared, so only one of each pair of flags can be set,
                ' depending on the escort flag that AnalyseEvent derived from mInput.
                If isEscort Then

                    If Mid(Bin, 3, 1) = "1" Then AccessRecord.Denied_EscortTimeout = True
                    If Mid(Bin, 8, 1) = "1" Then AccessRecord.Denied_EscortNotAuthorized = True
                Else
                    If Mid(Bin, 3, 1) = "1" Then AccessRecord.Denied_FullorLock = True
                    If Mid(Bin, 8, 1) = "1" Then AccessRecord.Denied_InhibitedCardholder = True
                End If
            Else
                ' No bits are decoded in this branch, so every other denial flag stays as it was.
                AccessRecord.Denied_AccessGroup = True
            End If
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:AnalyseDeniedReason", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The connection starts as soon as the object is created, so no separate start call is needed
    ''' before sending.
    ''' </summary>
    Public Sub New()
        Try
            ObjSpread.StartConnect()
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:New", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The helper's own FunctionName is kept, so the caller can see which component failed.
    ''' </summary>
    Private Sub ObjComOper_ExceptionHappen(ByVal FunctionName As String, ByVal ex As System.Exception) Handles ObjComOper.ExceptionHappen
        RaiseEvent ExceptionHappen(FunctionName, ex)
    End Sub

    Private Sub ObjFromXML_ExceptionHappen(ByVal FunctionName As String, ByVal ex As System.Exception) Handles ObjFromXML.ExceptionHappen
        RaiseEvent ExceptionHappen(FunctionName, ex)
    End Sub

    Private Sub ObjSpread_SpreadPollingError(ByVal r As Integer) Handles ObjSpread.SpreadPollingError
        RaiseEvent SpreadPollingError(r)
    End Sub

    ''' <summary>
    ''' Maps one uppercase hex digit to four bits; a longer string is split into everything but its
    ''' last digit plus that digit, and each part is converted recursively. For example "1A3" gives
    ''' Binaire("1A") + "0011", which becomes "000110100011".
    ''' </summary>
    Private Function Binaire(ByVal s As String) As String
        Try
            Select Case s
                Case "0" : Return "0000"
                Case "1" : Return "0001"
                Case "2" : Return "0010"
                Case "3" : Return "0011"
                Case "4" : Return "0100"
                Case "5" : Return "0101"
                Case "6" : Return "0110"
                Case "7" : Return "0111"
                Case "8" : Return "1000"
                Case "9" : Return "1001"
                Case "A" : Return "1010"
                Case "B" : Return "1011"
                Case "C" : Return "1100"
                Case "D" : Return "1101"
                Case "E" : Return "1110"
                Case "F" : Return "1111"
            End Select
            ' A single character that is not a hex digit gets here with nothing to split, so Mid
            ' gets a negative length, throws, and the result is "".
            Return Binaire(Mid(s, 1, Len(s) - 1)) + Binaire(Mid(s, Len(s), 1))
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:Binaire", ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Strings shorter than 10 characters go straight through Hex. Longer ones are split into the
    ''' quotient and the remainder by 16, and the hex of each is joined, so the last hex digit comes
    ''' from the fraction times 16. AnalyseDeniedReason only passes values below 250, so it always
    ''' takes the short path.
    ''' </summary>
    Private Function Dec2Hex(ByVal h As String) As String
        Try
            If Len(h) < 10 Then Return Hex(CDbl(h))
            Dim Q As Double = Int((CDbl(h) / 16))
            Dim R As Double = (CDbl(h) / 16) - Q

            ' For example, if the number divided by 16 gives 77160493.125, then R is 0.125, and R
            ' * 16 = 2 adds the final digit "2".
            Return Hex(Q) + Hex(R * 16)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:Dec2Hex", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Left-pads with zeros up to Length, where 0 means 2; a string that is already long enough
    ''' comes back unchanged, for example ("101", 8) gives "00000101".
    ''' </summary>
    Private Function Zero(ByVal s As String, Optional ByVal Length As Integer = 0) As String
        Try
            If Length = 0 Then Length = 2
            Do While Len(s) < Length
                s = "0" + s
            Loop
            Return s
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:Zero", ex)
            Return ""
        End Try
    End Function


End Class
