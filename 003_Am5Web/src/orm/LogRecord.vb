' Represents one row of the LOG table and turns it into display data for a web page.
' SelectLastRecords loads the newest rows visible to the current user and returns them oldest
' first. For each record, Color picks a colour from Trn_Type, and Text calls PollingAnalyse to
' build a localized line from the Desc fields, From_Name and EmpPhoto. Every piece of wording
' comes from GetString, which reads the session's Translation object. Any exception while building
' the text gives an empty string.
Imports System.Web
Namespace orm
Public Class LogRecord
    Inherits BaseItem

    Public ID As Long
    ''' <summary>
    ''' Wraps the public mDate field, so assigning either Date or mDate changes the same value.
    ''' </summary>
    Public Property [Date]() As Date
        Get
            Return mDate
        End Get
        Set(ByVal value As Date)
            mDate = value
        End Set
    End Property
    Public mDate As Date
    ''' <summary>
    ''' Selects both the colour in Color and the text layout in PollingAnalyse.
    ''' </summary>
    Public Trn_Type As Integer
    Public From_Name As String

    Public Desc1 As Integer
    Public Desc2 As String
    Public Desc3 As String

    ''' <summary>
    ''' Soc and Soc2 are the columns that SelectLastRecords filters on. A non-zero mInput makes
    ''' denied events use the escort texts.
    ''' </summary>
    Public Reader, mInput, Controller, Cardholder, User, Soc As Long
    Public CH_Trans As Boolean
    Public Acknowledged As Boolean
    Public Confirmed As Boolean
    Public tmpStyle As Integer
    Public NoLogHistory As Boolean
    ''' <summary>
    ''' Besides holding a value, it is checked for "Bus2", which adds a "** " prefix, and it is
    ''' printed as the user value for types 70 to 82.
    ''' </summary>
    Public EmpPhoto As String

    Public Soc2 As Long

    'Camera
    Public CameraID As Long

    'DoorContact
    Public isDoorContact As Boolean
    Public isRTX As Boolean
    Public DoorName As String


    ''' <summary>
    ''' Keeps rows whose Soc or Soc2 is among the current user's userSOC entries with Mode above 0.
    ''' With no current user the ID is 0. Rows are fetched newest first and then reversed, so for
    ''' count 3 with IDs 10, 9 and 8 the caller gets 8, 9, 10.
    ''' </summary>
    Shared Function SelectLastRecords(ByVal count As Integer) As List(Of LogRecord)
        Dim u As Am5Web.orm.User = Am5Web.orm.User.current()
        Dim ID_User As Integer = If(u Is Nothing, 0, u.ID)
        Dim sql As String = _
          "Select Top " & count.ToString & " * " & _
          "FROM LOG " & _
          "WHERE ( ( LOG.Soc in (SELECT SOC_ID From userSOC WHERE USER_ID=" & ID_User & " AND Mode>0) ) or ( LOG.Soc2 in (SELECT SOC_ID From userSOC WHERE USER_ID=" & ID_User & " AND Mode>0) ) ) " & _
          "ORDER BY ID DESC"

        Dim res = SelectMany(Of LogRecord)(sql)
        ' Reverse works in place on the list that SelectMany returned.
        res.Reverse()
        Return res

    End Function

    ''' <summary>
    ''' Order matters: 31 and 32 fall inside the 20 to 100 blue range but are caught by the earlier
    ''' checks, giving green and red. Values outside every range reach End Get and yield the default
    ''' Color value.
    ''' </summary>
    Public ReadOnly Property Color() As System.Drawing.Color
        Get
            If Trn_Type = 1 Or Trn_Type = 2 Or Trn_Type = 31 Then Return Drawing.Color.Green
            If Trn_Type = 3 Or Trn_Type = 4 Then Return Drawing.Color.Black
            If (Trn_Type >= 10 And Trn_Type <= 19) Or Trn_Type = 32 Then Return Drawing.Color.Red
            If Trn_Type >= 20 And Trn_Type <= 100 Then Return Drawing.Color.Blue
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return PollingAnalyse()
        End Get
    End Property

    ''' <summary>
    ''' Starts the line with the formatted date. Most cases append to it, but types 90 to 94, 70 to
    ''' 74, 81 and 82 rebuild it with their own date prefix. An unmatched Trn_Type leaves only the
    ''' date and two spaces.
    ''' </summary>
    Public Function PollingAnalyse() As String
        Try
            Dim ligne As String = ""
            Dim Byte0 As String = ""
            Dim dti As System.Globalization.DateTimeFormatInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo
            Dim format_str As String = dti.ShortDatePattern + " " + dti.ShortTimePattern
            Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
            ' When an HTTP session exists, its "date_format" item replaces the culture's short
            ' date and time pattern.
            If context IsNot Nothing Then
                With context
                    If Not .Session Is Nothing Then
                        format_str = .Session.Item("date_format")
                    End If
                End With
            End If

            ligne = ligne + Format(mDate, format_str) + "  "
            Select Case Trn_Type
                Case 1 To 2
                    ' The job code is added only when Desc1 is non-zero.
                    ligne = ligne + GetString(Trn_Type, "Log_Events", , ) & "  '" & Desc3 & "'  " & _
                            GetString("FromRdr", , , ) & "  '" & From_Name & "'   " & _
                            IIf(Desc1 <> 0, GetString("JobCode", , , ) & " " & Desc1, "")

                    ' Desc1 values 26 and 27 also add ActionChoice entry 18 or 13 and the
                    ' input-group label.
                    If Desc1 = 26 Or Desc1 = 27 Then
                        ligne = ligne & " ("
                        If (Desc1 = 26) Then
                            ligne = ligne & GetString("18", "ActionChoice", , )
                        Else
                            ligne = ligne & GetString("13", "ActionChoice", , )
                        End If
                        ligne = ligne & " " & GetString("ID_InputGroup", , "Menu", ) & ": " & Byte0 & ")"
                    End If

                Case 3 To 4
                    ' CInt(Desc2) throws if Desc2 is not numeric. The outer Catch then makes the
                    ' whole text empty.
                    Dim DeniedText As String = GetDeniedText(CInt(Desc2), mInput <> 0)
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & "  '" & Desc3 & "'  " & _
                                      GetString("FromRdr", , , ) & "  '" & From_Name & "' " & _
                                      DeniedText

                ' The delay text key is built from Desc1, so Desc1 = 3 looks up "InputDelayed3".
                ' The same pattern gives "DoorDelayed3" when the input is a door contact.
                Case 10, 14 To 17
                    If EmpPhoto = "Bus2" Then ligne = ligne & "** "
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & " " & Desc3 & " " & _
                                      GetString("FromInput", , , ) & "  '" & From_Name & "'    -  " & _
                                               GetString("InputDelayed" & Desc1, , , )
                    If isDoorContact Then ligne = ligne & ".  " & _
                        GetString("DoorDelayed" & Desc1, , , ) _
                        & "  '" & DoorName & "'  "
                    If isRTX Then ligne = ligne & ".  " & _
                        GetString("DoorRTX", , , ) _
                        & "  '" & DoorName & "'  "

                Case 11 To 13
                    If EmpPhoto = "Bus2" Then ligne = ligne & "** "
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & " " & Desc3 & " " & _
                                      GetString("FromInput", , , ) & "  '" & From_Name & "'  "

                Case 22 To 29, 31, 32
                    If EmpPhoto = "Bus2" Then ligne = ligne & "** "
                    ' An empty Desc3 produces no quotes at all, instead of a pair of empty quotes.
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & "  " & _
                            IIf(Format(Desc3, "") = "", "", " '" + Desc3 + "' ") & _
                            " " & GetString("FromCtr", , , ) & "  '" & From_Name & "'  "

                Case 33
                    If EmpPhoto = "Bus2" Then ligne = ligne & "** "
                    ' Byte2 is reversed so that character n+1 matches the key suffix 2^n. For
                    ' example, "10100000" adds SatelliteAlarm1 and SatelliteAlarm4. Position n = 4
                    ' is never listed.
                    Dim Byte2 As String = Com.Zero(Com.Binaire(Com.Dec2Hex(Desc2)), 8)
                    Byte2 = StrReverse(Byte2)
                    Dim AlarmText As String = ""
                    Dim n As Object
                    For n = 0 To 7
                        If (Mid(Byte2, n + 1, 1) = "1") And (n <> 4) Then
                            AlarmText = AlarmText & " " & GetString("SatelliteAlarm" & 2 ^ n, , , )
                        End If
                    Next
                    ' When the value is exactly 16 (reversed string "00001000"), the bit texts are
                    ' replaced by the SatelliteAlarm0 text.
                    If Mid$(Byte2, 1, 8) = "00001000" Then AlarmText = GetString("SatelliteAlarm0", , , )
                    ' A non-zero Desc1 adds the "SatAlarmType" text with that number.
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & "  '" & Desc3 & "' " & AlarmText & " " & _
                            IIf(Desc1 = 0, "", GetString("SatAlarmType" & Desc1, , , )) & " " & _
                            GetString("FromCtr", , , ) & "  '" & From_Name & "'  "

                Case 61 To 63
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & "  '" & Desc3 & "'  " & _
                                    GetString("FromRdr", , , ) & "  '" & From_Name & "'  "

                Case 90 To 93
                    ' Uses "FromChk" instead of the reader or controller label, and the "*** "
                    ' prefix marks these types.
                    ligne = "*** " & Format(mDate, format_str) & "   " & _
                            GetString(Trn_Type, "Log_Events", , ) & "  '" & Desc3 & "'  " & _
                            GetString("FromChk", , , ) & "  '" & From_Name & "'   "

                Case 94
                    ' The two fields swap roles here: From_Name is quoted after the event text,
                    ' and Desc3 follows the "FromGuard" label.
                    ligne = Format(mDate, format_str) & " " & _
                            GetString(Trn_Type, "Log_Events", , ) & " '" & From_Name & "' " & _
                            GetString("FromGuard", , , ) & " '" & Desc3 & "'"

                Case 70 To 72
                    ligne = Format(mDate, format_str) & " " & _
                            GetString(Trn_Type, "Log_Events", , ) & " " & _
                            GetString("InScreen", , , ) & " '" & From_Name & "': '" & Desc3 & "' - " & _
                            GetString("ID_User", , "Menu", ) & ": " & EmpPhoto

                Case 73
                    ligne = Format(mDate, format_str) + " " + GetString(Trn_Type, "Log_Events", , ) + " "
                    ' Desc1 selects the ActionChoice entry. Only Desc1 = 2 adds Desc3 and the
                    ' frmAction label.
                    ligne = ligne & " '" & From_Name & "' " & GetString(Desc1, "ActionChoice", , )
                    If Desc1 = 2 Then
                        ligne = ligne & " " & Desc3 & " " & GetString("Label8", , "frmAction", )
                    End If
                    ligne = ligne & " - " & GetString("ID_User", , "Menu", ) & ": " & EmpPhoto

                Case 74
                    ligne = Format(mDate, format_str) & " " & _
                            GetString(Trn_Type, "Log_Events", , ) & " '" & From_Name & "' - " & _
                            GetString("ID_User", , "Menu", ) & ": " & EmpPhoto

                Case 81, 82
                    ' From_Name goes in parentheses after the user value, not after a source
                    ' label.
                    ligne = Format(mDate, format_str) & " " & _
                            GetString(Trn_Type, "Log_Events", , ) & " - " & _
                            GetString("ID_User", , "Menu", ) & ": " & EmpPhoto & " (" & From_Name & ")"

                Case 34, 35
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & " " & _
                            GetString("FromRdr", , , ) & "  '" & From_Name & "'"

                Case 51
                    ligne = ligne & GetString(Trn_Type, "Log_Events", , ) & ":   '" & Desc3 & "'"

            End Select
            Return ligne
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Values of 256 or more set the "notApprovedYet" suffix and are reduced by 255, so 260 is
    ''' handled as 5. A result below 250 is read as eight flags, and each set position i adds
    ''' "Denied" plus 2^i, or "DeniedEscort" plus 2^i for escorts. Any other value is used whole as
    ''' a single key, so 251 gives "Denied251".
    ''' </summary>
    Private Function GetDeniedText(ByVal DeniedValue As Integer, ByVal isEscort As Boolean) As String
        Try
            Dim notApproved As Boolean
            If DeniedValue >= 256 Then
                notApproved = True
                DeniedValue = DeniedValue - 255
            End If
            If DeniedValue < 250 Then
                Dim i As Integer
                GetDeniedText = ""
                ' A reversed string such as "11000000" leads to the keys Denied1 and Denied2.
                Dim Byte0 As String = Com.Zero(Com.Binaire(Com.Dec2Hex(DeniedValue)), 8)
                Byte0 = StrReverse(Byte0)
                For i = 0 To 7
                    If Not isEscort Then
                        If Mid$(Byte0, i + 1, 1) = "1" Then
                            GetDeniedText = GetDeniedText & " " & GetString("Denied" & 2 ^ i, , , )
                        End If
                    Else
                        If Mid$(Byte0, i + 1, 1) = "1" Then
                            GetDeniedText = GetDeniedText & " " & GetString("DeniedEscort" & 2 ^ i, , , )
                        End If
                    End If
                Next
            Else
                GetDeniedText = GetString("Denied" & DeniedValue, , , )
            End If
            If notApproved Then
                GetDeniedText = GetDeniedText & " " & GetString("notApprovedYet", , , )
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Callers pass Integer field values, which VB converts to the String key. With no table, the
    ''' key is looked up by screen. With a table, the key is used as both the field and the default
    ''' value, matched on the "ID" column.
    ''' </summary>
    Private Function GetString(ByVal FieldValue As String, Optional ByVal table As String = "", Optional ByVal screen As String = "", Optional ByVal b As Boolean = True) As String
        Dim tr As Translation = HttpContext.Current.Session("Translation")
        ' Throwing here makes the Catch blocks in PollingAnalyse and GetDeniedText return empty
        ' text when the session has no Translation.
        If tr Is Nothing Then Throw New Exception("Translation object not available")
        If table = "" Then Return tr.tr(FieldValue, screen)
        Return tr.tr(FieldValue, FieldValue, screen, table, "ID")
    End Function

End Class

End Namespace
