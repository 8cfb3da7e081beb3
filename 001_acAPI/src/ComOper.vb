' Builds XML command strings for a set of remote operations, and matches the answers to the
' commands that expect one. Each public builder starts a fresh XmlDocument with a <query> root and
' appends one child element per argument. It then wraps the document's OuterXml as
' <perform><cmd>name</cmd><param>…</param></perform> and returns that text. Commands that expect
' an answer first reserve a numeric sync ID in SyncCol and hand it back through a ByRef argument.
' When the answer document arrives, syncGetResult stores it under that ID, and SyncGiveResult
' polls SyncCol until the answer is there or time runs out. Failures are not thrown; they are
' reported through ExceptionHappen, and the builder returns an empty string.
Option Explicit On
Imports System.Windows.Forms
Imports System.Threading
Imports System
Imports System.Xml

Friend Class ComOper
    ''' <summary>
    ''' Raised from the catch blocks with a "ComOper:&lt;method&gt;" tag instead of letting the
    ''' exception escape, so callers must handle this event to see failures at all.
    ''' </summary>
    Public Event ExceptionHappen(ByVal FunctionName As String, ByVal ex As Exception)
    ''' <summary>
    ''' Last sync ID handed out. It is incremented before use, so the first ID issued by an instance
    ''' is 1 and 0 is never issued.
    ''' </summary>
    Dim SyncID As Long
    ''' <summary>
    ''' Holds one entry per outstanding request, keyed by the sync ID as text. The value is the
    ''' placeholder "@@" until syncGetResult replaces it with the answer. SyncGiveResult removes the
    ''' entry.
    ''' </summary>
    Dim SyncCol As New Collection

    ''' <summary>
    ''' The parameter is inserted verbatim, not escaped, so it is expected to already be XML; every
    ''' caller here passes the OuterXml of a document built with InitXml and AddChild.
    ''' </summary>
    Private Function getXML(ByVal MyCmd As String, ByVal myParam As String) As String
        Try
            getXML = "<perform><cmd>" & MyCmd & "</cmd><param>" & myParam & "</param></perform>" 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:getXML", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' LoadXml replaces whatever the document held with a single empty root element. Every builder
    ''' in this class calls it without Cmd, so the root is always &lt;query&gt;; InitXml(doc, "x")
    ''' would give &lt;x&gt;&lt;/x&gt;.
    ''' </summary>
    Private Sub InitXml(ByVal Xmldoc As XmlDocument, Optional ByVal Cmd As String = "")
        Try
            If Cmd = "" Then
                Xmldoc.LoadXml("<query></query>")
            Else
                Xmldoc.LoadXml("<" & Cmd & "></" & Cmd & ">")
            End If
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:InitXml", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Requires InitXml to have run first: with no root element, DocumentElement is Nothing, the
    ''' append fails, and the failure is only reported through the event. CreateNode with an empty
    ''' namespace makes a plain element. Setting InnerText escapes the value, so "a&lt;b" is written
    ''' as "a&amp;lt;b". A Name that is not a valid XML element name makes CreateNode throw, and
    ''' only that child is skipped.
    ''' </summary>
    Private Sub AddChild(ByVal Xmldoc As XmlDocument, ByVal Name As String, ByVal Value As String)
        Try
            Dim myelem As Xml.XmlElement = Xmldoc.DocumentElement
            Dim myNode As Xml.XmlNode
            myNode = Xmldoc.CreateNode("element", Name, "")
            myNode.InnerText = Value
            myelem.AppendChild(myNode)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:AddChild", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends an empty &lt;AnswerID&gt; element that carries its identifier in the myID attribute,
    ''' for example &lt;AnswerID myID="API_" + machine name /&gt;.
    ''' </summary>
    Public Sub AddAnswerID(ByVal Xmldoc As XmlDocument, ByVal myID As String)
        Try
            Dim myelem As Xml.XmlElement = Xmldoc.DocumentElement
            Dim AnswerElm As Xml.XmlElement
            AnswerElm = Xmldoc.CreateElement("AnswerID")
            AnswerElm.SetAttribute("myID", myID)
            myelem.AppendChild(AnswerElm)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:AddAnswerID", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a flag into the 1/0 integer that the builders write as text.
    ''' </summary>
    Private Function IIfTrue(ByVal B As Boolean) As Integer
        Try
            IIfTrue = IIf(B, 1, 0)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:IIfTrue", ex)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Blocking wait for the answer to a request reserved by getSyncID, using the ID that the
    ''' builder returned. The message pump keeps running while it waits. It gives up once more than
    ''' 15 whole seconds have passed, or 45 with BigTimeout. Either way it removes the entry, so
    ''' each ID can be collected once. An ID that is not in SyncCol, whether never issued or already
    ''' collected, makes Item fail, and the result is an empty string.
    ''' </summary>
    Public Function SyncGiveResult(ByVal mySyncID As Long, Optional ByVal BigTimeout As Boolean = False) As String
        Try
            Dim T As Date = Now
            Dim strResult As String
            Do
                ' Pumps pending window messages so a UI thread calling this is not frozen while it
                ' polls.
                Application.DoEvents()

                ' A short sleep keeps the loop from spinning at full CPU; each check is about 10
                ' ms apart.
                Thread.Sleep(10)

                ' syncGetResult replaces the entry on the polling thread: the lock keeps the
                ' moment between its Remove and Add out of sight.
                SyncLock SyncCol
                    ' Collection.Item returns Object, so this line also converts the stored value
                    ' to String.
                    strResult = SyncCol.Item(CStr(mySyncID))
                End SyncLock
            Loop Until (strResult <> "@@" Or Math.Abs(DateDiff("s", T, Now)) > IIf(BigTimeout, 45, 15))
            'No Property, just one
            SyncCol.Remove(CStr(mySyncID))
            ' A timeout comes back as an empty string, the same value as an empty answer.
            If strResult = "@@" Then strResult = ""
            Return strResult

        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:SyncGiveResult", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reserves a request ID. The placeholder goes into SyncCol before the XML is returned, so an
    ''' answer can always find its key. The SyncID and AnswerID children are appended at the current
    ''' end of the root. Builders that add CtrID first therefore place it before SyncID, while
    ''' ImportCardHolder puts SyncID ahead of the cardholder fields. If anything here throws, the
    ''' function returns its default of 0.
    ''' </summary>
    Private Function getSyncID(ByVal Xmldoc As XmlDocument) As Long
        Try
            ' Counter bump and Add are not under the SyncCol lock; only the replace in
            ' syncGetResult and the read in SyncGiveResult are.
            SyncID += 1
            SyncCol.Add("@@", CStr(SyncID))
            getSyncID = SyncID
            AddChild(Xmldoc, "SyncID", CStr(SyncID))
            AddAnswerID(Xmldoc, "API_" & My.Computer.Name)
            'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:getSyncID", ex)
        End Try
    End Function
    ''' <summary>
    ''' Handles an answer document: reads SyncID and Answer from the root's direct children, then
    ''' swaps the placeholder for the answer text. A missing SyncID leaves mySyncID at 0, a key
    ''' never issued, so the Remove fails and the answer is only reported. A missing Answer stores
    ''' an empty string, which SyncGiveResult treats as answered.
    ''' </summary>
    Public Sub syncGetResult(ByVal XML As XmlDocument)
        Try
            Dim AnswerStr As String = ""
            Dim nn As XmlNode
            Dim mySyncID As Long
            Dim n As XmlNode = XML.DocumentElement
            For Each nn In n.ChildNodes
                Select Case nn.Name
                    Case "SyncID"
                        ' The element text is converted to Long implicitly; non-numeric text
                        ' throws and ends in the catch without storing anything.
                        mySyncID = nn.InnerText
                    Case "Answer"
                        'O.K.
                        AnswerStr = IIf(nn.HasChildNodes, nn.OuterXml, nn.InnerText)
                End Select
            Next
            'No Property, just one
            SyncLock SyncCol
                ' A Collection value cannot be replaced in place, hence Remove then Add under the
                ' same key. If the key is gone, for example after a timeout, Remove throws before
                ' Add, so nothing is stored.
                SyncCol.Remove(CStr(mySyncID))
                SyncCol.Add(AnswerStr, CStr(mySyncID))
            End SyncLock

        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:syncGetResult", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Each builder with a ByRef mySyncID follows this pattern: it returns the command text and
    ''' sets mySyncID to the ID to wait on with SyncGiveResult. For the first request of an instance
    ''' the param is &lt;query&gt;&lt;SyncID&gt;1&lt;/SyncID&gt;&lt;AnswerID myID="API_…"
    ''' /&gt;&lt;/query&gt;. The entry stays in SyncCol until SyncGiveResult collects it.
    ''' </summary>
    Public Function isPollingNow(ByRef mySyncID As Long) As String
        isPollingNow = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            mySyncID = getSyncID(myDoc)
            isPollingNow = getXML("isPollingNow", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:isPollingNow", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same request shape as isPollingNow, with no arguments besides the sync children.
    ''' </summary>
    Public Function getBaudRate(ByRef mySyncID As Long) As String
        getBaudRate = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            mySyncID = getSyncID(myDoc)
            getBaudRate = getXML("getBaudRate", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:getBaudRate", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' CtrID is appended before getSyncID runs, so it is the first child of &lt;query&gt;, followed
    ''' by SyncID and AnswerID.
    ''' </summary>
    Public Function GetTimeDate(ByVal CtrID As Long, ByRef mySyncID As Long) As String
        GetTimeDate = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            mySyncID = getSyncID(myDoc)
            GetTimeDate = getXML("GetTimeDate", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:GetTimeDate", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same shape as GetTimeDate: CtrID, then the sync children; only the command name differs.
    ''' </summary>
    Public Function GetDigitalInputStatus(ByVal CtrID As Long, ByRef mySyncID As Long) As String
        GetDigitalInputStatus = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            mySyncID = getSyncID(myDoc)
            GetDigitalInputStatus = getXML("GetDigitalInputStatus", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:GetDigitalInputStatus", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same CtrID-then-sync layout as GetTimeDate.
    ''' </summary>
    Public Function GetHardwareVersion(ByVal CtrID As Long, ByRef mySyncID As Long) As String
        GetHardwareVersion = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            mySyncID = getSyncID(myDoc)
            GetHardwareVersion = getXML("GetHardwareVersion", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:GetHardwareVersion", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The command text uses the same spelling as the method name, GetFirmareVersion, so both must
    ''' change together if renamed.
    ''' </summary>
    Public Function GetFirmareVersion(ByVal CtrID As Long, ByRef mySyncID As Long) As String
        GetFirmareVersion = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            mySyncID = getSyncID(myDoc)
            GetFirmareVersion = getXML("GetFirmareVersion", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:GetFirmareVersion", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same CtrID-then-sync layout as GetTimeDate.
    ''' </summary>
    Public Function GetMemoryOccupation(ByVal CtrID As Long, ByRef mySyncID As Long) As String
        GetMemoryOccupation = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            mySyncID = getSyncID(myDoc)
            GetMemoryOccupation = getXML("GetMemoryOccupation", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:GetMemoryOccupation", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes the cardholder as one child per field in a fixed order, after the sync children.
    ''' Boolean fields become "1" or "0", and numeric or enum fields are written with CStr. The
    ''' function has no "" preset, but every failing path goes through the catch and returns an
    ''' empty string.
    ''' </summary>
    Public Function ImportCardHolder(ByVal Holder As CardholderFields, ByRef mySyncID As Long) As String
        Try
            Dim myDoc As New XmlDocument
            Dim ind As Integer
            InitXml(myDoc)
            mySyncID = getSyncID(myDoc)
            AddChild(myDoc, "Number", Holder.Number)
            AddChild(myDoc, "Last_Name", Holder.Last_Name)
            AddChild(myDoc, "First_Name", Holder.First_Name)
            AddChild(myDoc, "Type", CStr(Holder.Type))
            AddChild(myDoc, "Badge", Holder.Badge)
            AddChild(myDoc, "Technology", CStr(Holder.Technology))
            AddChild(myDoc, "Photo", Holder.Photo)
            AddChild(myDoc, "Department", Holder.Department)
            AddChild(myDoc, "Office_Phone", Holder.Office_Phone)
            AddChild(myDoc, "Access_Group", Holder.Access_Group)
            AddChild(myDoc, "PIN_code", Holder.PIN_code)
            AddChild(myDoc, "From_Date", Holder.From_Date)
            AddChild(myDoc, "To_Date", Holder.To_Date)
            AddChild(myDoc, "Validated", IIf(Holder.Validated, "1", "0"))
            AddChild(myDoc, "Street", Holder.Street)
            AddChild(myDoc, "City", Holder.City)
            AddChild(myDoc, "ZIP", Holder.ZIP)
            AddChild(myDoc, "Personal_Phone", Holder.Personal_Phone)
            AddChild(myDoc, "Description", Holder.Description)
            AddChild(myDoc, "Car_Number", Holder.Car_Number)
            AddChild(myDoc, "ID", Holder.ID)
            AddChild(myDoc, "Supervisor", IIf(Holder.Supervisor, "1", "0"))
            AddChild(myDoc, "Label_1", Holder.Label_1)
            AddChild(myDoc, "Label_2", Holder.Label_2)
            AddChild(myDoc, "Label_3", Holder.Label_3)
            AddChild(myDoc, "Label_4", Holder.Label_4)
            AddChild(myDoc, "Company", Holder.Company)
            AddChild(myDoc, "Lift_Program", Holder.Lift_Program)
            AddChild(myDoc, "Parking_Users_Group", Holder.Parking_Users_Group)
            AddChild(myDoc, "MultiSite_Type", CStr(Holder.MultiSite_Type))
            AddChild(myDoc, "Site", Holder.Site)
            AddChild(myDoc, "Personal_WP", Holder.Personal_WP)
            AddChild(myDoc, "Personal_CL", Holder.Personal_CL)
            AddChild(myDoc, "Keep_card_on_motorized_reader", IIf(Holder.Keep_card_on_motorized_reader, "1", "0"))
            AddChild(myDoc, "No_APB", IIf(Holder.No_APB, "1", "0"))
            AddChild(myDoc, "No_access_during_holidays", IIf(Holder.No_access_during_holidays, "1", "0"))
            AddChild(myDoc, "Reset_APB", IIf(Holder.Reset_APB, "1", "0"))
            AddChild(myDoc, "Need_Escort", IIf(Holder.Need_Escort, "1", "0"))
            AddChild(myDoc, "Badge_Printing_Layout", Holder.Badge_Printing_Layout)
            AddChild(myDoc, "Visited_person", Holder.Visited_person)
            AddChild(myDoc, "Visited_person_location", Holder.Visited_person_location)
            AddChild(myDoc, "Visit_purpose", Holder.Visit_purpose)
            'All DFfields.... 
            For ind = 1 To Holder.Col_DF_Names.Count
                AddChild(myDoc, Holder.Col_DF_Names.Item(ind).ToString, Holder.Col_DF_Values.Item(ind).ToString)
            Next
            ' The command name sent is ImportOneCardHolderXML, not the method name.
            ImportCardHolder = getXML("ImportOneCardHolderXML", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ImportCardHolder", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' User and password travel as one CmdLine element in the form "/us=&lt;User&gt;
    ''' /pw=&lt;Password&gt;"; for example, "a" and "b" give "/us=a /pw=b". No sync ID is reserved,
    ''' so there is no answer to wait for.
    ''' </summary>
    Public Function ChangeUserLogin(ByVal User As String, ByVal Password As String) As String
        ChangeUserLogin = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CmdLine", "/us=" & User & " /pw=" & Password)
            ChangeUserLogin = getXML("ChangeUserLogin", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ChangeUserLogin", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Like the builders below without a ByRef ID, this reserves no sync ID, so no answer is
    ''' tracked in SyncCol.
    ''' </summary>
    Public Function OutputAction(ByVal OutputID As Long, ByVal Action As Long) As String
        OutputAction = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "OutputID", CStr(OutputID))
            AddChild(myDoc, "Action", CStr(Action))
            OutputAction = getXML("OutputAction", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:OutputAction", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Optional settings are only written when they differ from their defaults. A zero Delay and
    ''' False modes produce no element, and a mode element, when present, always holds "1". For
    ''' example, ActivateRelay(5, 3) sends OutputID 5 and Delay 3 only.
    ''' </summary>
    Public Function ActivateRelay(ByVal OutputID As Long, Optional ByVal Delay As Integer = 0, Optional ByVal NormalMode As Boolean = False, _
                                  Optional ByVal AlwaysMode As Boolean = False) As String
        ActivateRelay = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "OutputID", CStr(OutputID))
            If Delay <> 0 Then AddChild(myDoc, "Delay", CStr(Delay))
            If NormalMode Then AddChild(myDoc, "NormalMode", CStr(IIfTrue(NormalMode)))
            If AlwaysMode Then AddChild(myDoc, "AlwaysMode", CStr(IIfTrue(AlwaysMode)))

            ActivateRelay = getXML("ActivateRelay", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ActivateRelay", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same optional-element rules as ActivateRelay, but addressed by controller through CtrID
    ''' instead of a single output.
    ''' </summary>
    Public Function ActivateAllDoorRelay(ByVal CtrID As Long, Optional ByVal Delay As Integer = 0, Optional ByVal NormalMode As Boolean = False, _
                                  Optional ByVal AlwaysMode As Boolean = False) As String
        ActivateAllDoorRelay = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            If Delay <> 0 Then AddChild(myDoc, "Delay", CStr(Delay))
            If NormalMode Then AddChild(myDoc, "NormalMode", CStr(IIfTrue(NormalMode)))
            If AlwaysMode Then AddChild(myDoc, "AlwaysMode", CStr(IIfTrue(AlwaysMode)))

            ActivateAllDoorRelay = getXML("ActivateAllDoorRelay", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ActivateAllDoorRelay", ex)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Unlike ActivateRelay, Delay is always written, including 0.
    ''' </summary>
    Public Function ActivateInput(ByVal InputID As Long, ByVal Delay As Integer) As String
        ActivateInput = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "InputID", CStr(InputID))
            AddChild(myDoc, "Delay", CStr(Delay))
            ActivateInput = getXML("ActivateInput", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ActivateInput", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' CodeAction is sent as its integer text, with no check on its range.
    ''' </summary>
    Public Function ActivateDeactiveInput(ByVal InputID As Long, ByVal CodeAction As Integer) As String
        ActivateDeactiveInput = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "InputID", CStr(InputID))
            AddChild(myDoc, "CodeAction", CStr(CodeAction))
            ActivateDeactiveInput = getXML("ActivateDeactiveInput", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ActivateDeactiveInput", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' All three values are always sent, in the order group ID, mode, delay.
    ''' </summary>
    Public Function ActiveDeactiveInputGroup(ByVal InputGroupID As Long, ByVal InputGroupMode As Integer, ByVal Delay As Integer) As String
        ActiveDeactiveInputGroup = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "InputGroupID", CStr(InputGroupID))
            AddChild(myDoc, "InputGroupMode", CStr(InputGroupMode))

            AddChild(myDoc, "Delay", CStr(Delay))
            ActiveDeactiveInputGroup = getXML("ActiveDeactiveInputGroup", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ActiveDeactiveInputGroup", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends the ID in a pID element; ExecuteAction builds the identical payload under a different
    ''' command name.
    ''' </summary>
    Public Function ExecuteProcess(ByVal pID As Long) As String
        ExecuteProcess = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "pID", CStr(pID))
            ExecuteProcess = getXML("ExecuteProcess", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ExecuteProcess", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Payload identical to ExecuteProcess; only the command name tells them apart.
    ''' </summary>
    Public Function ExecuteAction(ByVal pID As Long) As String
        ExecuteAction = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "pID", CStr(pID))
            ExecuteAction = getXML("ExecuteAction", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ExecuteAction", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Arguments go into Param1, Param3 and Param4, with no Param2, plus onRecordID and
    ''' onTabNumber. All five are written even when left at their defaults of 0.
    ''' </summary>
    Public Function OpenScreen(ByVal Screen As String, Optional ByVal MinMax As Integer = 0, _
                               Optional ByVal ViewPhotoListReader As Long = 0, _
                               Optional ByVal onRecordID As Long = 0, Optional ByVal onTabNumber As Integer = 0) As String
        OpenScreen = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "Param1", Screen)
            AddChild(myDoc, "Param3", CStr(MinMax))
            AddChild(myDoc, "Param4", CStr(ViewPhotoListReader))
            AddChild(myDoc, "onRecordID", CStr(onRecordID))
            AddChild(myDoc, "onTabNumber", CStr(onTabNumber))
            OpenScreen = getXML("OpenScreen", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:OpenScreen", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The ID is sent as decimal text in Param1.
    ''' </summary>
    Public Function PreviewVideo(ByVal ID As Long) As String
        PreviewVideo = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "Param1", CStr(ID))
            PreviewVideo = getXML("PreviewVideo", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:PreviewVideo", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The report file name goes as text in Param1, escaped by AddChild like any other value.
    ''' </summary>
    Public Function PreviewReport(ByVal ReportFile As String) As String
        PreviewReport = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "Param1", ReportFile)
            PreviewReport = getXML("PreviewReport", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:PreviewReport", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The document is created before the Try, and the function has no "" preset; a failure still
    ''' returns an empty string through the catch.
    ''' </summary>
    Public Function ExecuteApp(ByVal ApplicationPath As String) As String
        Dim myDoc As New XmlDocument
        Try
            InitXml(myDoc)
            AddChild(myDoc, "Param1", ApplicationPath)
            ExecuteApp = getXML("ExecuteApp", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ExecuteApp", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The sound file name is sent as text in Param1.
    ''' </summary>
    Public Function PlaySound(ByVal SoundFile As String) As String
        PlaySound = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "Param1", SoundFile)
            PlaySound = getXML("PlaySound", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:PlaySound", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The message text is sent in Param1, escaped by AddChild.
    ''' </summary>
    Public Function DisplayMessage(ByVal Message As String) As String
        DisplayMessage = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "Param1", Message)
            DisplayMessage = getXML("DisplayMessage", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:DisplayMessage", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The command name sent is AckAlarm. The user is identified both by UserID and by the us
    ''' string, written as the Us element.
    ''' </summary>
    Public Function AcknowledgeAlarm(ByVal InputID As Long, ByVal InputName As String, ByVal UserID As Long, ByVal us As String) As String
        AcknowledgeAlarm = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "InputID", CStr(InputID))
            AddChild(myDoc, "InputName", InputName)
            AddChild(myDoc, "UserID", CStr(UserID))
            AddChild(myDoc, "Us", us)
            AcknowledgeAlarm = getXML("AckAlarm", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:AcknowledgeAlarm", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same four children as AcknowledgeAlarm plus ConfirmText, in that order.
    ''' </summary>
    Public Function ConfirmAlarm(ByVal InputID As Long, ByVal InputName As String, ByVal UserID As Long, ByVal us As String, ByVal ConfirmText As String) As String
        ConfirmAlarm = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "InputID", CStr(InputID))
            AddChild(myDoc, "InputName", InputName)
            AddChild(myDoc, "UserID", CStr(UserID))
            AddChild(myDoc, "Us", us)
            AddChild(myDoc, "ConfirmText", ConfirmText)
            ConfirmAlarm = getXML("ConfirmAlarm", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ConfirmAlarm", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Only the user ID is sent; no input is named.
    ''' </summary>
    Public Function ConfirmAllAlarm(ByVal UserID As Long) As String
        ConfirmAllAlarm = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "UserID", CStr(UserID))
            ConfirmAllAlarm = getXML("ConfirmAllAlarm", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:ConfirmAllAlarm", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Declared as Object. A successful call returns the command string and a failed one returns
    ''' "". Both flags are always written, as 1 or 0.
    ''' </summary>
    Public Function CC_RecreateMemoryTables(ByVal CtrID As Long, Optional ByVal ReStartPolling As Boolean = False, Optional ByVal WantClearMemory As Boolean = False) As Object
        CC_RecreateMemoryTables = 0
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            AddChild(myDoc, "ReStartPolling", CStr(IIfTrue(ReStartPolling)))
            AddChild(myDoc, "WantClearMemory", CStr(IIfTrue(WantClearMemory)))
            CC_RecreateMemoryTables = getXML("CC_RecreateMemoryTables", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:CC_RecreateMemoryTables", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Param is a Byte, so 0 to 255 can be sent. It is AllDB_NoBuffer (6) when omitted.
    ''' </summary>
    Public Function CC_InitializeController(ByVal CtrID As Long, Optional ByVal WithoutCard As Boolean = False, Optional ByVal Param As Byte = API.EraseOptions.AllDB_NoBuffer) As String
        ' WithoutCard is always written as 1 or 0, and Param is written as the byte's decimal
        ' text; for example, 6 becomes "6".
        CC_InitializeController = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            AddChild(myDoc, "WithoutCard", CStr(IIfTrue(WithoutCard)))
            AddChild(myDoc, "Param", CStr(Param))
            CC_InitializeController = getXML("CC_InitializeController", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:CC_InitializeController", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Flags are written as 1 or 0, and numeric options as decimal text. The child order is st,
    ''' Soc, mStyle, JustinLog, inViewPhotoAlso.
    ''' </summary>
    Public Function MenuPrint(ByVal st As String, _
                                Optional ByVal mStyle As Integer = 1, _
                                Optional ByVal JustinLog As Boolean = False, _
                                Optional ByVal inViewPhotoAlso As Boolean = False, _
                                Optional ByVal Soc As Long = 1) As String
        MenuPrint = ""
        Try
            Dim myDoc As New XmlDocument
            ' Soc property , by default Soc must be 1 : Server.
            '    to have a duplicate to client side you must have Soc=0.
            InitXml(myDoc)
            AddChild(myDoc, "st", st)
            AddChild(myDoc, "Soc", CStr(Soc))
            AddChild(myDoc, "mStyle", CStr(mStyle))
            AddChild(myDoc, "JustinLog", CStr(IIfTrue(JustinLog)))
            AddChild(myDoc, "inViewPhotoAlso", CStr(IIfTrue(inViewPhotoAlso)))
            MenuPrint = getXML("MenuPrint", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:MenuPrint", ex)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses short element names: srv for the server, pb for the progress value and st for the text.
    ''' An omitted ServerName still produces an empty srv element.
    ''' </summary>
    Public Function FloodUpdateText(ByVal progress As Long, ByVal Msg As String, Optional ByVal ServerName As String = "") As String
        FloodUpdateText = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "srv", ServerName)
            AddChild(myDoc, "pb", CStr(progress))
            AddChild(myDoc, "st", Msg)
            FloodUpdateText = getXML("FloodUpdateText", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:FloodUpdateText", ex)
            Return ""
        End Try
    End Function
    ' Poling 
    Public Function StartPolling(ByRef mySyncID As Long, Optional ByVal CtrID As Long = 0, Optional ByVal NetID As Long = 0) As String
        ' CtrID and NetID are always written, as 0 when omitted, before the sync children. The
        ' returned ID is then waited on with SyncGiveResult like the other ByRef builders.
        StartPolling = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            AddChild(myDoc, "NetID", CStr(NetID))
            mySyncID = getSyncID(myDoc)
            StartPolling = getXML("StartPolling", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:StartPolling", ex)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as StartPolling without NetID; CtrID is written as 0 when omitted.
    ''' </summary>
    Public Function StopPolling(ByRef mySyncID As Long, Optional ByVal CtrID As Long = 0) As String
        StopPolling = ""
        Try
            Dim myDoc As New XmlDocument
            InitXml(myDoc)
            AddChild(myDoc, "CtrID", CStr(CtrID))
            mySyncID = getSyncID(myDoc)
            StopPolling = getXML("StopPolling", myDoc.OuterXml) 'No Property, just one
        Catch ex As Exception
            RaiseEvent ExceptionHappen("ComOper:StopPolling", ex)
            Return ""
        End Try
    End Function

End Class
