' Turns XML messages from the server into values the client uses. Each function walks the direct
' children of the root element, matches them by exact, case-sensitive name, converts their text
' and ignores unknown names. No state is kept between calls. A failure in conversion or in
' document structure is caught and reported through ExceptionHappen instead of being thrown, and
' the caller gets a default or partial result.
Imports System.Xml

#Region "File XML Validation"
#Region "XML Treatment"

Friend Class DeSerialisation


    ''' <summary>
    ''' FunctionName has the form "DeSerialisation:&lt;method&gt;". With no handler attached, a
    ''' failure goes unreported and only the fallback result shows it.
    ''' </summary>
    Public Event ExceptionHappen(ByVal FunctionName As String, ByVal ex As System.Exception)

    Public Declare Sub OutputDebugString Lib "Kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)


    ''' <summary>
    ''' If a child appears twice, the later value wins. A missing child leaves its field at the
    ''' default (0, Nothing, False). A failing conversion ends the loop, so the record holds only
    ''' the fields read before the bad node.
    ''' </summary>
    Function TreatEvent(ByVal XML As XmlDocument) As LogRecord
        ' A Document event was Sent by the server This function Shrink the log in a Log Record type

        Dim ToReturn As New LogRecord

        Try

            ' A document without a root element gives Nothing here. The loop then throws, and an
            ' empty record is returned.
            Dim root As XmlNode = XML.DocumentElement


            For Each node As Xml.XmlNode In root.ChildNodes

                Select Case node.Name

                    Case "ID"
                        ToReturn.ID = CLng(node.InnerText)

                    Case "mDate"
                        ' CDate parses with the current culture, so the same text can give a
                        ' different date, or fail, on another locale.
                        ToReturn.mDate = CDate(node.InnerText)

                    Case "Trn_Type"
                        ToReturn.Trn_Type = CInt(node.InnerText)

                    Case "From_Name"
                        ToReturn.From_Name = node.InnerText

                    Case "Desc1"
                        ' LogRecord.Desc1 is Integer, so text such as "3000000000" passes CLng but
                        ' overflows on assignment.
                        ToReturn.Desc1 = CLng(node.InnerText)

                    Case "Desc2"
                        ToReturn.Desc2 = node.InnerText

                    Case "Desc3"
                        ToReturn.Desc3 = node.InnerText

                    Case "Reader"
                        ToReturn.Reader = CLng(node.InnerText)

                    Case "mInput"
                        ToReturn.mInput = CLng(node.InnerText)

                    Case "Controller"
                        ToReturn.Controller = CLng(node.InnerText)

                    Case "Cardholder"
                        ToReturn.CardHolder = CLng(node.InnerText)

                    Case "User"
                        ToReturn.User = CLng(node.InnerText)

                    Case "Soc"
                        ToReturn.Soc = CLng(node.InnerText)

                    Case "Soc2"
                        ToReturn.Soc2 = CLng(node.InnerText)

                    Case "EmpPhoto"
                        ToReturn.EmpPhoto = node.InnerText

                    Case "isDoorContact"
                        ' Only the exact text "1" gives True; "true", "01" or " 1" all give False.
                        ToReturn.isDoorContact = (node.InnerText = "1")

                    Case "isRTX"
                        ToReturn.isRTX = (node.InnerText = "1")

                    Case "DoorName"
                        ToReturn.DoorName = node.InnerText

                    Case "CameraID"
                        ToReturn.CameraID = CLng(node.InnerText)

                End Select

            Next

        Catch ex As System.Exception
            RaiseEvent ExceptionHappen("DeSerialisation:TreatEvent", ex)
        End Try


        Return ToReturn

    End Function

    ''' <summary>
    ''' Returns the text of the last "Text" child, or "" if there is none. A non-numeric CtrSoc
    ''' makes CLng throw, and the result is "" even when Text was already read.
    ''' </summary>
    Function PollingError(ByVal XML As XmlDocument) As String

        Dim ToReturn As String

        Try
            Dim root As XmlNode
            Dim CtrlSOC As Long

            ToReturn = ""

            root = XML.DocumentElement
            For Each node As Xml.XmlNode In root.ChildNodes

                Select Case node.Name
                    Case "Text" : ToReturn = node.InnerText
                    Case "CtrSoc" : CtrlSOC = CLng(node.InnerText)

                End Select

            Next

            Return ToReturn


        Catch ex As System.Exception
            RaiseEvent ExceptionHappen("DeSerialisation:PollingError", ex)
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Parses the same way as PollingError: "" when Text is absent or any conversion fails.
    ''' </summary>
    Function ComOK(ByVal XML As XmlDocument) As String

        Dim ToReturn As String

        Try
            Dim root As XmlNode
            Dim CtrlSOC As Long

            ToReturn = ""


            root = XML.DocumentElement
            For Each node As Xml.XmlNode In root.ChildNodes

                Select Case node.Name
                    Case "Text" : ToReturn = node.InnerText
                    Case "CtrSoc" : CtrlSOC = CLng(node.InnerText)
                End Select

            Next

            Return ToReturn

        Catch ex As System.Exception
            RaiseEvent ExceptionHappen("DeSerialisation:ComOK", ex)
            Return ""

        End Try

    End Function

    Function MenuPrint(ByVal XML As XmlDocument) As String

        Dim ToReturn As String

        Try
            Dim root As XmlNode
            Dim Soc As Long
            Dim inViewPhotoAlso As Boolean
            Dim JustinLog As Boolean
            Dim mstyle As Integer

            ToReturn = ""

            root = XML.DocumentElement
            For Each node As Xml.XmlNode In root.ChildNodes

                Select Case node.Name
                    Case "st" : ToReturn = node.InnerText
                    Case "Soc" : Soc = CLng(node.InnerText)
                    Case "mStyle" : mstyle = CInt(node.InnerText)
                    ' CBool accepts "True" or "False" in any case, and numeric text, where any
                    ' nonzero value is True. Any other text throws, so the function returns "".
                    Case "JustinLog" : JustinLog = CBool(node.InnerText)
                    Case "inViewPhotoAlso" : inViewPhotoAlso = CBool(node.InnerText)
                End Select

            Next


            Return ToReturn


        Catch ex As System.Exception

            RaiseEvent ExceptionHappen("DeSerialisation:MenuPrint", ex)
            Return ""

        End Try

    End Function


    ''' <summary>
    ''' progress and Msg change only when "pb" or "st" children are present; otherwise the caller's
    ''' previous values remain. Assignments made before a failure also stay in place.
    ''' </summary>
    Sub FloodUpdateText(ByVal Xmldoc As XmlDocument, ByRef progress As Long, ByRef Msg As String)
        ' the server Send a Xml containing the progress state of the data from the controller
        Dim Server As String

        Try
            Dim root As XmlNode

            root = Xmldoc.DocumentElement
            For Each node As Xml.XmlNode In root.ChildNodes

                Select Case node.Name
                    Case "srv" : Server = node.InnerText
                    Case "pb" : progress = CLng(node.InnerText)
                    Case "st" : Msg = node.InnerText

                End Select
            Next

        Catch ex As System.Exception
            RaiseEvent ExceptionHappen("DeSerialisation:FloodUpdateText", ex)

        End Try

    End Sub

End Class

#End Region
#End Region
