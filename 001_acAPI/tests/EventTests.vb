Imports System.Collections.Concurrent
Imports Xunit
Imports acAPI

''' <summary>
''' Events: a message handed to API.ObjSpread_MessageArrive, as the Spread poller hands it,
''' raises the matching API event.
''' </summary>
Public Class EventTests

    ''' <summary>
    ''' Builds the XML envelope the API reads from Spread: perform, cmd, and a param holding the
    ''' query fields. Each test makes a fresh API, attaches a handler that stores what it raises,
    ''' and passes a message straight to ObjSpread_MessageArrive. The event is therefore raised
    ''' before that call returns, and no daemon or server is needed. A TreatEvent message carries a
    ''' Trn_Type that picks the record type, and the tests check how each field maps into the
    ''' record, including fields whose meaning depends on the type. A message that fails to analyse
    ''' raises ExceptionHappen with the failing routine's name instead of the event.
    ''' </summary>
    Private Shared Function Message(ByVal Cmd As String, ByVal Query As String) As String
        Return "<perform><cmd>" & Cmd & "</cmd><param><query>" & Query & "</query></param></perform>"
    End Function

    ''' <summary>
    ''' TreatEvent is the command that carries controller and user events. The fields inside decide
    ''' which record event is raised.
    ''' </summary>
    Private Shared Function TreatEvent(ByVal Fields As String) As String
        Return Message("TreatEvent", Fields)
    End Function

    ''' <summary>
    ''' Returns Nothing if the message raised no AccessEvent.
    ''' </summary>
    Private Shared Function AccessEventOf(ByVal Fields As String) As AccessEventRecord
        Dim api As New API
        Dim got As AccessEventRecord = Nothing
        AddHandler api.AccessEvent, Sub(r) got = r
        api.ObjSpread_MessageArrive(TreatEvent(Fields))
        Return got
    End Function

    <Fact>
    Public Sub AccessEvent_CarriesTheRecordAndDenialReasons()
        ' 37 = bits 1, 3 and 6: needs OutputDebugString (stubs/kernel32) around the denial analysis.
        Dim r = AccessEventOf("<ID>7</ID><mDate>2024-05-01 10:20:30</mDate><Trn_Type>3</Trn_Type>" &
            "<From_Name>Door A</From_Name><Desc1>12</Desc1><Desc2>37</Desc2><Desc3>Ann Smith</Desc3>" &
            "<Reader>4</Reader><Controller>2</Controller><Cardholder>55</Cardholder><EmpPhoto>ann.jpg</EmpPhoto>")
        Assert.NotNull(r)
        ' Trn_Type 3 gives AccessDenied. Desc2 holds the denial reasons as a bit mask, here 37 =
        ' 32 + 4 + 1.
        Assert.Equal(AccessEventRecord.EventTypes.AccessDenied, r.EventType)
        Assert.Equal(New Date(2024, 5, 1, 10, 20, 30), r.EventDate)
        Assert.Equal("Door A", r.ReaderName)
        Assert.Equal(12, r.TransactionCode)
        Assert.Equal("Ann Smith", r.CardHolderName)
        Assert.Equal("ann.jpg", r.CardHolderPhotoFileName)
        ' ID becomes db_TableLOG_ID, and Reader, Controller and Cardholder become the db_ IDs.
        ' Desc1 becomes the transaction code, and Desc3 the cardholder name.
        Assert.Equal(4L, r.db_ReaderID)
        Assert.Equal(2L, r.db_ControllerID)
        Assert.Equal(55L, r.db_CardHolderID)
        Assert.Equal(7L, r.db_TableLOG_ID)
        ' No mInput field is given, so the event is not an escort.
        Assert.False(r.isEscort)
        Assert.True(r.Denied_WrongFinger And r.Denied_FullorLock And r.Denied_ReaderNotAllowed)
        Assert.False(r.Denied_WrongKeypadCode Or r.Denied_Time Or r.Denied_APB Or r.Denied_SiteCode Or
                     r.Denied_InhibitedCardholder Or r.Denied_AccessGroup Or r.Denied_EscortTimeout)
    End Sub

    <Fact>
    Public Sub DenialBits3And8_DependOnEscort()
        ' 132 = bits 3 and 8.
        Dim plain = AccessEventOf("<Trn_Type>3</Trn_Type><Desc2>132</Desc2>")
        ' 132 = 128 + 4. Without mInput, these bits are read as FullorLock and
        ' InhibitedCardholder.
        Assert.True(plain.Denied_FullorLock And plain.Denied_InhibitedCardholder)
        Assert.False(plain.Denied_EscortTimeout Or plain.Denied_EscortNotAuthorized)

        ' mInput=1 marks an escort, and the same two bits then set the two escort reasons instead.
        Dim escort = AccessEventOf("<Trn_Type>3</Trn_Type><mInput>1</mInput><Desc2>132</Desc2>")
        Assert.True(escort.isEscort)
        Assert.True(escort.Denied_EscortTimeout And escort.Denied_EscortNotAuthorized)
        Assert.False(escort.Denied_FullorLock Or escort.Denied_InhibitedCardholder)
    End Sub

    <Fact>
    Public Sub DenialValues_SmallAreBitsAnd250UpIsAccessGroup()
        ' Under 16 the mask is padded to 8 bits: 2 is bit 2 only.
        Dim small = AccessEventOf("<Trn_Type>3</Trn_Type><Desc2>2</Desc2>")
        ' 2 is bit 2 alone, which is WrongKeypadCode.
        Assert.True(small.Denied_WrongKeypadCode)
        Assert.False(small.Denied_WrongFinger Or small.Denied_AccessGroup)

        Dim big = AccessEventOf("<Trn_Type>3</Trn_Type><Desc2>250</Desc2>")
        ' Read as a mask, 250 = 128 + 64 + 32 + 16 + 8 + 2 would set bit 2, yet WrongKeypadCode
        ' stays false. From 250 upward, the value is read as an access-group denial instead.
        Assert.True(big.Denied_AccessGroup)
        Assert.False(big.Denied_WrongFinger Or big.Denied_WrongKeypadCode Or big.Denied_FullorLock)
    End Sub

    <Fact>
    Public Sub AccessEvent_UnknownBadgeHasNoTransactionCode_BadDesc2DropsTheEvent()
        ' Trn_Type 61 is an unknown badge: the Desc1 of 12 is not taken as a transaction code,
        ' which stays 0.
        Dim unknown = AccessEventOf("<Trn_Type>61</Trn_Type><Desc1>12</Desc1>")
        Assert.Equal(AccessEventRecord.EventTypes.UnknownBadge, unknown.EventType)
        Assert.Equal(0, unknown.TransactionCode)

        Dim api As New API
        Dim got As AccessEventRecord = Nothing
        Dim errors As New ConcurrentQueue(Of String)
        AddHandler api.AccessEvent, Sub(r) got = r
        AddHandler api.ExceptionHappen, Sub(f, ex) errors.Enqueue(f)
        ' A Desc2 that is not a number fails the analysis: no AccessEvent is raised, and
        ' ExceptionHappen names API:AnalyseEvent.
        api.ObjSpread_MessageArrive(TreatEvent("<Trn_Type>1</Trn_Type><Desc2>x</Desc2>"))
        Assert.Null(got)
        Assert.Contains("API:AnalyseEvent", errors)
    End Sub

    Private Shared Function AlarmEventOf(ByVal Fields As String) As AlarmEventRecord
        Dim api As New API
        Dim got As AlarmEventRecord = Nothing
        AddHandler api.AlarmEvent, Sub(r) got = r
        api.ObjSpread_MessageArrive(TreatEvent(Fields))
        Return got
    End Function

    <Fact>
    Public Sub AlarmEvent_Type10WithDesc1Is1_IsDelayedFromBus2()
        Dim r = AlarmEventOf("<ID>9</ID><Trn_Type>10</Trn_Type><Desc1>1</Desc1><From_Name>Hall PIR</From_Name>" &
            "<EmpPhoto>Bus2</EmpPhoto><isDoorContact>1</isDoorContact><DoorName>Main</DoorName><mInput>17</mInput>")
        ' Trn_Type 10 with Desc1 = 1 becomes the delayed start of alarm, and EmpPhoto = Bus2 marks
        ' bus 2. From_Name is the input name and mInput its database ID, whereas in access events
        ' mInput marks an escort.
        Assert.Equal(AlarmEventRecord.EventTypes.StartOfAlarm_Delayed, r.EventType)
        Assert.True(r.isFromBus2)
        Assert.True(r.isDoorContact)
        Assert.False(r.isRTX)
        Assert.Equal("Hall PIR", r.InputName)
        Assert.Equal("Main", r.DoorName)
        Assert.Equal(17L, r.db_InputID)
        Assert.Equal(9L, r.db_TableLOG_ID)
    End Sub

    <Fact>
    Public Sub AlarmEvent_OtherwiseKeepsItsType()
        ' Desc1 = 0 keeps type 10 as the immediate start, and Bus1 does not count as bus 2.
        Dim immediate = AlarmEventOf("<Trn_Type>10</Trn_Type><Desc1>0</Desc1><EmpPhoto>Bus1</EmpPhoto>")
        Assert.Equal(AlarmEventRecord.EventTypes.StartOfAlarm_Immediate, immediate.EventType)
        Assert.False(immediate.isFromBus2)
        ' Desc1 = 1 changes only type 10: type 11 stays EndOfAlarm.
        Dim ended = AlarmEventOf("<Trn_Type>11</Trn_Type><Desc1>1</Desc1>")
        Assert.Equal(AlarmEventRecord.EventTypes.EndOfAlarm, ended.EventType)
    End Sub

    Private Shared Function TechnicalEventOf(ByVal Fields As String) As TechnicalEventRecord
        Dim api As New API
        Dim got As TechnicalEventRecord = Nothing
        AddHandler api.TechnicalEvent, Sub(r) got = r
        api.ObjSpread_MessageArrive(TreatEvent(Fields))
        Return got
    End Function

    <Fact>
    Public Sub TechnicalEvent_ReaderTypesNameTheReader()
        For Each t In {34, 35}
            ' For the reader types 34 and 35, From_Name is the reader's name and the controller
            ' name is left empty.
            Dim r = TechnicalEventOf("<Trn_Type>" & t & "</Trn_Type><From_Name>Reader 3</From_Name><Reader>3</Reader><Controller>2</Controller>")
            Assert.Equal(CType(t, TechnicalEventRecord.EventTypes), r.EventType)
            Assert.Equal("Reader 3", r.ReaderName)
            Assert.Equal(3L, r.db_ReaderID)
            Assert.Equal("", r.ControllerName)
            Assert.Equal(2L, r.db_ControllerID)
        Next
        ' For other types such as 24, From_Name names the controller and the Reader field is
        ' ignored: ReaderName stays Nothing and db_ReaderID stays 0.
        Dim other = TechnicalEventOf("<Trn_Type>24</Trn_Type><From_Name>Ctrl 2</From_Name><Reader>3</Reader>")
        Assert.Equal(TechnicalEventRecord.EventTypes.PowerDown, other.EventType)
        Assert.Equal("Ctrl 2", other.ControllerName)
        Assert.Null(other.ReaderName)
        Assert.Equal(0L, other.db_ReaderID)
    End Sub

    Private Shared Function UserEventOf(ByVal Fields As String) As UserEventRecord
        Dim api As New API
        Dim got As UserEventRecord = Nothing
        AddHandler api.UserEvent, Sub(r) got = r
        api.ObjSpread_MessageArrive(TreatEvent(Fields))
        Return got
    End Function

    <Fact>
    Public Sub UserEvent_LoginNamesTheWorkstation_RecordEventsTheScreen()
        ' A login (81) names the workstation in From_Name and leaves both record fields Nothing,
        ' so Desc3 goes unused.
        Dim login = UserEventOf("<Trn_Type>81</Trn_Type><From_Name>WS1</From_Name><Desc3>d</Desc3><EmpPhoto>admin</EmpPhoto><User>5</User>")
        Assert.Equal(UserEventRecord.EventTypes.Login, login.EventType)
        Assert.Equal("WS1", login.WorkStationName)
        Assert.Null(login.RecordScreen)
        Assert.Null(login.RecordDetails)
        Assert.Equal("admin", login.UserName)
        Assert.Equal(5L, login.db_UserID)

        ' A saved record (71) uses From_Name for the screen and Desc3 for the record's details,
        ' and leaves WorkStationName Nothing. EmpPhoto gives the user name in both cases.
        Dim saved = UserEventOf("<Trn_Type>71</Trn_Type><From_Name>Cardholders</From_Name><Desc3>Ann Smith</Desc3><EmpPhoto>admin</EmpPhoto>")
        Assert.Equal(UserEventRecord.EventTypes.SaveRecord, saved.EventType)
        Assert.Null(saved.WorkStationName)
        Assert.Equal("Cardholders", saved.RecordScreen)
        Assert.Equal("Ann Smith", saved.RecordDetails)
        Assert.Equal("admin", saved.UserName)
    End Sub

    <Fact>
    Public Sub ControllerCommunication_ErrorAndOK()
        Dim api As New API
        Dim failed As String = Nothing, ok As String = Nothing
        AddHandler api.ControllerCommunicationError, Sub(t) failed = t
        AddHandler api.ControllerCommunicationOK, Sub(t) ok = t
        ' These are commands of their own, not TreatEvent fields. Only Text is passed on; CtrSoc
        ' is not.
        api.ObjSpread_MessageArrive(Message("PollingError", "<Text>Controller 2 not answering</Text><CtrSoc>1</CtrSoc>"))
        api.ObjSpread_MessageArrive(Message("ComOK", "<Text>Controller 2 OK</Text><CtrSoc>1</CtrSoc>"))
        Assert.Equal("Controller 2 not answering", failed)
        Assert.Equal("Controller 2 OK", ok)
    End Sub

    <Fact>
    Public Sub TextForLog_FromMenuPrint()
        Dim api As New API
        Dim text As String = Nothing
        AddHandler api.TextForLog, Sub(t) text = t
        ' Only st is raised; the other MenuPrint fields do not reach the handler.
        api.ObjSpread_MessageArrive(Message("MenuPrint", "<st>Door forced</st><Soc>1</Soc><mStyle>1</mStyle><JustinLog>0</JustinLog><inViewPhotoAlso>0</inViewPhotoAlso>"))
        Assert.Equal("Door forced", text)
    End Sub

    <Fact>
    Public Sub TextForStatusBar_FromFloodUpdateText_OnlyForAByteOfPercent()
        Dim api As New API
        Dim text As String = Nothing, percent As Byte
        Dim errors As New ConcurrentQueue(Of String)
        AddHandler api.TextForStatusBar, Sub(t, p)
                                             text = t
                                             percent = p
                                         End Sub
        AddHandler api.ExceptionHappen, Sub(f, ex) errors.Enqueue(f)
        api.ObjSpread_MessageArrive(Message("FloodUpdateText", "<srv>SRV</srv><pb>40</pb><st>Loading cards</st>"))
        Assert.Equal("Loading cards", text)
        Assert.Equal(CByte(40), percent)

        text = Nothing
        ' 300 does not fit in a Byte, so the message fails in Perform and TextForStatusBar is not
        ' raised.
        api.ObjSpread_MessageArrive(Message("FloodUpdateText", "<srv>SRV</srv><pb>300</pb><st>Too far</st>"))
        Assert.Null(text)
        Assert.Contains("API:Perform", errors)
    End Sub

    <Fact>
    Public Sub APInotDocumented_ForUnknownCommandAndUnknownEventType()
        Dim api As New API
        Dim raised As New List(Of String)
        AddHandler api.APInotDocumented, Sub(c, p) raised.Add(c & "|" & p)
        ' The handler gets the command name and the query element as it came in, tags included.
        api.ObjSpread_MessageArrive(Message("NewThing", "<A>1</A>"))
        ' An unknown Trn_Type such as 50 is reported the same way, under TreatEvent.
        api.ObjSpread_MessageArrive(TreatEvent("<Trn_Type>50</Trn_Type>"))
        Assert.Equal({"NewThing|<query><A>1</A></query>", "TreatEvent|<query><Trn_Type>50</Trn_Type></query>"}, raised)
    End Sub

End Class
