' Connects to a Spread daemon through the native libtspd library, joins a shared group and a group
' named after this computer, turns incoming messages into MessageArrive events, and multicasts
' text through SpreadSend. StartConnect connects and starts a 100 ms thread-pool timer whose
' TimerProc polls the mailbox, receives each waiting message through p_receive, and rebuilds
' messages split into "@@"-prefixed parts in RecvBuf before raising them. A negative poll result
' raises SpreadPollingError, and a closed connection or illegal session reconnects through
' JoinMailboxes. DesInit leaves the group, disconnects and stops the timer, and sets a flag that
' keeps a running tick from reconnecting. Each method catches its exceptions, and most report them
' through ExceptionHappen rather than throwing.
Imports System.Threading

Friend Class Spread

    ''' <summary>
    ''' The ByRef Byte parameters here and in SP_receive are passed the first element of a byte
    ''' array, so the native code writes into that whole array; mbox comes back filled with the
    ''' mailbox handle.
    ''' </summary>
    Public Declare Function SP_connect Lib "libtspd.dll" Alias "SP_connect" (ByVal spread_name As String, ByVal private_name As String, ByVal Priority As Int32, ByVal group_membership As Int32, ByRef mbox As Int32, ByRef private_group As Byte) As Int32
    Public Declare Function SP_poll Lib "libtspd.dll" Alias "SP_poll" (ByVal mbox As Int32) As Int32
    Public Declare Function SP_receive Lib "libtspd.dll" Alias "SP_receive" (ByVal mbox As Int32, ByRef service_type As Int32, ByRef sender As Byte, ByVal max_groups As Int32, ByRef num_groups As Int32, ByRef Groups As Byte, ByRef mess_type As Int16, ByRef endian_mismatch As Int32, ByVal max_mess_len As Int32, ByRef mess As Byte) As Int32
    Public Declare Function SP_multicast Lib "libtspd.dll" Alias "SP_multicast" (ByVal mbox As Int32, ByVal service_type As Int32, ByVal Group As String, ByVal mess_type As Int16, ByVal mess_len As Int32, ByVal mess As String) As Int32
    Public Declare Function SP_join Lib "libtspd.dll" Alias "SP_join" (ByVal mbox As Int32, ByVal Group As String) As Int32
    Public Declare Function SP_disconnect Lib "libtspd.dll" Alias "SP_disconnect" (ByVal mbox As Int32) As Int32
    Public Declare Function SP_leave Lib "libtspd.dll" Alias "SP_leave" (ByVal mbox As Int32, ByVal Group As String) As Int32
    Public Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)

    Private Const MY_ID As String = "API_NET"
    Private Const LOCAL_HOST As String = "localhost"

    Private Const MY_JOIN_GROUP As String = "gui"

    Private Const DEFAULT_SPREAD_PORT As Int32 = 4803
    Private Const MAX_PRIVATE_NAME As Int32 = 10
    ''' <summary>
    ''' Also the size of the receive buffer in p_receive.
    ''' </summary>
    Private Const MAX_MESSAGE_LENGTH As Int32 = 140000
    ' Hard to tell though, if this can be changed, in that case need adjust buffer length as well.
    Private Const MAX_GROUP_NAME As Int32 = 32
    Private Const SP_MAJOR_VERSION As Byte = 3
    Private Const SP_MINOR_VERSION As Byte = 16
    Private Const SP_PATCH_VERSION As Byte = 0

    ' Types of messages.
    Private Const ACCEPT_SESSION As Int32 = 1
    Private Const MAX_AUTH_NAME As Int32 = 30
    Private Const MAX_AUTH_METHODS As Int32 = 3

    ' Type of message to receive.  These can be OR'd with each other as well.
    Private Const MyServiceType As Long = &H100000
    ' Service type of the messages sent.
    Private Const SAFE_MESS As Int32 = &H20

    ''' <summary>
    ''' Negative codes that the Spread calls return on failure.
    ''' </summary>
    Private Const ILLEGAL_SPREAD As Int32 = -1
    Private Const COULD_NOT_CONNECT As Int32 = -2
    Private Const REJECT_QUOTA As Int32 = -3
    Private Const REJECT_NO_NAME As Int32 = -4
    Private Const REJECT_ILLEGAL_NAME As Int32 = -5
    Private Const REJECT_NOT_UNIQUE As Int32 = -6
    Private Const REJECT_VERSION As Int32 = -7
    Private Const CONNECTION_CLOSED As Int32 = -8
    Private Const REJECT_AUTH As Int32 = -9

    Private Const ILLEGAL_SESSION As Int32 = -11
    Private Const ILLEGAL_SERVICE As Int32 = -12
    Private Const ILLEGAL_MESSAGE As Int32 = -13
    Private Const ILLEGAL_GROUP As Int32 = -14
    Private Const BUFFER_TOO_SHORT As Int32 = -15
    Private Const GROUPS_TOO_SHORT As Int32 = -16
    Private Const MESSAGE_TOO_LONG As Int32 = -17

    ''' <summary>
    ''' Public copies of the two codes that make TimerProc reconnect, and of the success code of
    ''' SP_connect.
    ''' </summary>
    Public Const SPREAD_ERROR_CONNECTION_CLOSED As Int32 = -8
    Public Const SPREAD_ERROR_ILLEGAL_SESSION As Int32 = -11
    Public Const SPREAD_ACCEPT_SESSION As Int32 = 1

    Private isLocalhost As Boolean
    ' One per thread: overlapping ticks run on different threads and keep their own result.
    <ThreadStatic()> Private Shared r As Int32

    ''' <summary>
    ''' Partial message text, keyed by the packet id taken from the "@@" header; it is also the lock
    ''' object that serialises receiving across timer ticks.
    ''' </summary>
    Private RecvBuf As New Collection
    ''' <summary>
    ''' Strings searched by inSubnetCol.
    ''' </summary>
    Private ColSubnet As New Collection

    ''' <summary>
    ''' After Initialize the array has MAX_GROUP_NAME + 1 elements, because ReDim takes the upper
    ''' bound.
    ''' </summary>
    Structure sbuf
        <VBFixedArray(MAX_GROUP_NAME)> Dim txt() As String
        Sub Initialize()
            ReDim txt(MAX_GROUP_NAME)
        End Sub
    End Structure

    ''' <summary>
    ''' Set by DesInit so that JoinMailboxes does nothing once shutdown has begun.
    ''' </summary>
    Private duringDesinit As Boolean
    Private myComputerName As String
    Public Event MessageArrive(ByVal Message As String)
    Public Event SpreadPollingError(ByVal r As Int32)
    Public Event ExceptionHappen(ByVal FunctionName As String, ByVal ex As Exception)

    Private App_id As String
    Private autoEvent As AutoResetEvent
    Private stateTimer As System.Threading.Timer
    Private m_SpreadConfiguration As String
    ''' <summary>
    ''' Mailbox handle written by SP_connect and passed to every later Spread call.
    ''' </summary>
    Public mbox As Int32
    ''' <summary>
    ''' True from StartConnect until DesInit; SendToGroup sends nothing while it is False.
    ''' </summary>
    Public SpreadInit As Boolean

#Region "Properties"
    ''' <summary>
    ''' Daemon address in "port@host" form, passed to SP_connect on every (re)connect; it defaults
    ''' to "4803@localhost".
    ''' </summary>
    Public Property SpreadConfiguration() As String
        Get
            Try
                Return m_SpreadConfiguration
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:SpreadConfiguration", ex)
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                m_SpreadConfiguration = Value
            Catch ex As Exception
                RaiseEvent ExceptionHappen("API:SpreadConfiguration", ex)
            End Try
        End Set
    End Property
#End Region

    Public Sub New()
        Try
            m_SpreadConfiguration = DEFAULT_SPREAD_PORT & "@" & LOCAL_HOST
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:New", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Connects before the timer exists, so the first tick, 100 ms later, already has a mailbox to
    ''' poll; the tick then repeats every 100 ms.
    ''' </summary>
    Public Sub StartConnect()
        Try
            duringDesinit = False
            JoinMailboxes()
            SpreadInit = True
            autoEvent = New AutoResetEvent(False)
            Dim delStateTimerCallBack As New System.Threading.TimerCallback(AddressOf TimerProc)
            stateTimer = New System.Threading.Timer(delStateTimerCallBack, autoEvent, 100, 100)

            OutputDebugString(Now() & "stateTimer Created" & vbCrLf)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("API:StartConnect", ex)
        End Try
    End Sub

    ''' <summary>
    ''' SP_poll returns the number of bytes waiting, 0 when nothing is queued, or a negative error
    ''' code.
    ''' </summary>
    Private Sub TimerProc()
        Try
            r = SP_poll(mbox)

            If r > 0 Then
                Dim strMsg As String
                Do
                    ' Overlapping ticks take messages one at a time, so the parts of a fragmented
                    ' message are joined in the order they arrive. The mailbox is polled again under
                    ' the lock: another tick may have taken the message, and receiving would wait.
                    SyncLock RecvBuf
                        strMsg = If(SP_poll(mbox) > 0, p_receive(), "")
                    End SyncLock
                    ' An empty result, meaning nothing was left or a part that does not finish its
                    ' message, ends this tick; any later messages wait for the next tick.
                    If strMsg = "" Then
                        Return
                    End If
                    RaiseEvent MessageArrive(strMsg)
                    r = SP_poll(mbox)
                Loop While r > 0
            Else
                ' Only a negative result is an error; 0 just means the mailbox is empty.
                If r <> 0 Then
                    OutputDebugString(Now() & " SP_poll return " & CStr(r) & vbCrLf)
                    RaiseEvent SpreadPollingError(r)
                    If r = SPREAD_ERROR_CONNECTION_CLOSED Or _
                        r = SPREAD_ERROR_ILLEGAL_SESSION Then
                        JoinMailboxes()
                    End If

                End If
            End If

        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:TimerProc", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Receives one message; a plain message returns its first r characters, while a "@@" part goes
    ''' through AddToCollection and returns text only when it completes its message.
    ''' </summary>
    Private Function p_receive() As String
        Try
            Dim EndianMismatch As Long
            Dim num_groups As Long
            Dim Message_Type As Integer
            ' MAX_MESSAGE_LENGTH + 1 bytes, since VB array bounds are upper indexes; SP_receive is
            ' told it may write MAX_MESSAGE_LENGTH.
            Dim byteMess(MAX_MESSAGE_LENGTH) As Byte
            ' Room for the names of both groups asked for (max_groups 2).
            Dim byteGroups(2 * MAX_GROUP_NAME) As Byte
            Dim byteSender(MAX_GROUP_NAME) As Byte
            Dim receivedMessage As String = ""
            Dim strMsg As String
            ' r receives the received byte count, which the Substring below and AddToCollection
            ' both rely on, so nothing may change r between here and there.
            r = SP_receive(mbox, MyServiceType, byteSender(0), 2, num_groups, byteGroups(0), Message_Type, EndianMismatch, MAX_MESSAGE_LENGTH, byteMess(0))
            strMsg = ""
            ' The text ends at the first zero byte.
            Call Byte2Str(byteMess, strMsg) 'receive buffer to string
            If strMsg.Substring(0, 2) = "@@" Then
                receivedMessage = AddToCollection(strMsg)
            Else
                receivedMessage = strMsg.Substring(0, r)
            End If
            Return receivedMessage
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:p_receive", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The private name is MY_ID followed by the current minute and second without padding, e.g.
    ''' "API_NET57" at 5 minutes 7 seconds, so a reconnect normally asks for a different name than
    ''' the last one.
    ''' </summary>
    Public Sub JoinMailboxes()
        Try
            Dim PrivateName(34) As Byte

            Const spread_group As String = MY_JOIN_GROUP
            Dim sbufInfo As New sbuf

            If duringDesinit Then Return

            OutputDebugString(Now() & " JoinMailboxes " & m_SpreadConfiguration & vbCrLf)

            sbufInfo.Initialize()
            r = SP_connect(m_SpreadConfiguration, MY_ID & Minute(Now) & Second(Now), 0, 0, mbox, PrivateName(0))

            If Not ValidateSpreadReturnValue(r, "SP_connect") Then Return
            ' Messages for both groups arrive in the same mailbox; r keeps only the result of the
            ' second join, and that is what gets validated.
            r = SP_join(mbox, MY_JOIN_GROUP)
            r = SP_join(mbox, "API_" & My.Computer.Name)

            If Not ValidateSpreadReturnValue(r, "SP_join") Then Return
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:JoinMailboxes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' SpreadInit guards against a second call; exceptions from the native leave and disconnect are
    ''' swallowed so the timer is still disposed.
    ''' </summary>
    Public Sub DesInit()
        Try
            If Not SpreadInit Then Return
            SpreadInit = False
            ' A tick still running does not reconnect the mailbox closed here.
            duringDesinit = True
            Try
                r = SP_leave(mbox, MY_JOIN_GROUP)
                r = SP_disconnect(mbox)
            Catch ex As Exception
            End Try
            stateTimer.Dispose() 'kill the timer
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:DesInit", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when an exception is caught, because nothing is assigned.
    ''' </summary>
    Public Function SpreadSend(ByVal Group As String, ByVal Buffer As String) As Boolean
        Try
            ' True when SendToGroup returns text; not connected, an empty group or a failed
            ' multicast give Nothing and so False.
            Return Not (SendToGroup(Group, Buffer) Is Nothing)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:SpreadSend", ex)
        End Try
    End Function

    Private Function SendToGroup(ByVal group As String, ByVal Buffer As String) As String
        '' sends a Message to the given group
        Dim Msg As String = Nothing
        Dim len As Long
        Dim sendResult As Long

        Try
            If SpreadInit = False Then Return Msg
            If group = "" Then Return Msg

            Msg = Buffer
            ' Byte length for the ANSI-marshalled string, which is what SP_multicast expects as
            ' mess_len.
            len = getLen(Msg)

            ' SAFE_MESS is the service type; the message type is always 0.
            sendResult = SP_multicast(mbox, SAFE_MESS, group, 0, len, Msg)

            If Not ValidateSpreadReturnValue(sendResult, "SP_multicast") Then Return Nothing

            Return Msg

        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:SendToGroup", ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Success rules: SP_multicast must report more than 0 bytes sent, SP_connect must return
    ''' ACCEPT_SESSION (1), and SP_join must return 0. Any other function name falls through and
    ''' returns the default False.
    ''' </summary>
    Private Function ValidateSpreadReturnValue(ByVal r As Int32, ByVal SpreadFunction As String) As Boolean
        Try
            Dim msg As String

            Select Case SpreadFunction
                Case "SP_multicast"
                    msg = "SP_multicast Error:"
                    Select Case r
                        Case 0 '' no error
                            Return False
                        Case Is > 0 '' sent out number of bytes
                            Return True
                        Case Is < 0
                            Return False
                    End Select
                Case "SP_connect"
                    msg = "SP_connect Error:"
                    Select Case r
                        Case ACCEPT_SESSION    ' success
                            Return True
                        Case Else
                            Return False
                    End Select
                Case "SP_join"
                    msg = "SP_join Error:"
                    Select Case r
                        Case 0    ' success
                            Return True
                        Case Else
                            Return False
                    End Select
            End Select
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:ValidateSpreadReturnValue", ex)
        End Try
    End Function

    ''' <summary>
    ''' Compares each entry from index 1, since Collection is 1-based, and returns False when none
    ''' matches.
    ''' </summary>
    Private Function inSubnetCol(ByVal Subnet As String) As Boolean
        Try
            Dim i As Int32
            For i = 1 To ColSubnet.Count
                If ColSubnet.Item(i) = Subnet Then
                    Return True
                End If
            Next
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:inSubnetCol", ex)
        End Try
    End Function

    Private Sub Byte2Str(ByVal arrByte() As Byte, ByRef convertedString As String)
        Try
            Dim i As Int32

            convertedString = ""
            For i = 0 To arrByte.Length
                If arrByte(i) = 0 Then
                    Exit Sub
                Else
                    convertedString = convertedString & Chr(arrByte(i))
                End If
            Next
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:Byte2Str", ex)
        End Try
    End Sub

    Private Function AddToCollection(ByVal mess As String) As String
        Try
            Dim firstChars As Integer
            Dim secondChars As Integer
            Dim NumOfRequests As Int32
            Dim PacketId As Int32
            Dim strPacketId As String = ""
            Dim ColMessage As String = ""
            Dim returnMessage As String = ""

            firstChars = InStr(3, mess, "@@")
            secondChars = InStr(firstChars + 2, mess, "$$")

            ' Without "$$" both counts stay 0, so they compare equal and the empty ColMessage is
            ' returned.
            If secondChars > 0 Then

                Dim NumOfRequestStart As Integer = InStr(firstChars + 2, mess, "/")
                NumOfRequests = CInt(Mid(mess, NumOfRequestStart + 1, secondChars - NumOfRequestStart - 1))
                PacketId = CInt(Mid(mess, firstChars + 2, NumOfRequestStart - firstChars - 2))

                strPacketId = Mid(mess, 3, firstChars - 3)
                Try
                    ' Collection.Item throws when the key is missing, which is how a first part
                    ' starts with empty text.
                    ColMessage = RecvBuf.Item(strPacketId)
                Catch ex As Exception
                    ColMessage = ""
                End Try

                ' The payload runs from just after "$$" up to the r-th character, r being the byte
                ' count of this receive.
                ColMessage = ColMessage & Mid(mess, secondChars + 2, r - (secondChars + 1))
            End If

            ' The part numbered equal to the total ends the message, so parts are expected to
            ' arrive in order.
            If NumOfRequests = PacketId Then
                returnMessage = ColMessage
                ' A message of one part has no entry to free.
                If PacketId > 1 Then RecvBuf.Remove(strPacketId)
            Else
                ' Collection values cannot be replaced in place, so from the second part on the
                ' old entry is removed before the longer text is added back.
                If PacketId > 1 Then
                    RecvBuf.Remove(strPacketId)
                End If
                RecvBuf.Add(ColMessage, strPacketId)
                returnMessage = ""
            End If
            Return returnMessage
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:AddToCollection", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Counts characters whose Asc code falls outside 0–255 as two bytes, e.g. a double-byte
    ''' character in the ANSI code page, and every other character as one.
    ''' </summary>
    Private Function getLen(ByVal strMsg As String) As Long
        Try
            Dim i As Long
            Dim j As Long
            Dim count As Long

            For i = 1 To Len(strMsg)
                j = Asc(Mid(strMsg, i, 1))
                If j < 0 Or j > 255 Then
                    count = count + 2
                Else
                    count = count + 1
                End If
            Next i

            Return (count)
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:getLen", ex)
        End Try
    End Function

    ''' <summary>
    ''' Pads with leading "0" characters up to Length (2 when 0 is given): Zero(7) gives "07" and
    ''' Zero(5, 3) gives "005"; longer values are returned unchanged.
    ''' </summary>
    Public Function Zero(ByVal s As Object, Optional ByVal Length As Integer = 0) As String
        '' retrun a left zero padded number
        Try
            If Length = 0 Then Length = 2
            While Len(s) < Length : s = "0" & s.ToString() : End While
            Return s.ToString()
        Catch ex As Exception
            RaiseEvent ExceptionHappen("Spread:Zero", ex)
            Return ""
        End Try
    End Function

End Class
