''' <summary>
''' Pads a string with leading zeros, expands hex digits into four-bit binary text, and converts
''' decimal text to hexadecimal. The three functions share no state and can be called in any order.
''' </summary>
Module Com
    Public Function Zero(s As String, Optional Length As Integer = 0) As String
        On Error GoTo ErrorHandler
        ' A Length of 0, the default, means a width of 2, so Zero("7") gives "07" and Zero("5", 4)
        ' gives "0005"; a string already at or over the width is returned unchanged.
        If Length = 0 Then Length = 2
        While Len(s) < Length : s = "0" & s : End While
        Zero = s
        Exit Function
ErrorHandler:
        Resume Next
    End Function
    ''' <summary>
    ''' Single hex digits (0-9, upper-case A-F) map straight to four bits; longer strings split off
    ''' their last character and recurse on the rest, so "1F" gives "0001" &amp; "1111" =
    ''' "00011111".
    ''' </summary>
    Public Function Binaire(s As String) As String
        On Error Resume Next
        Select Case s
            Case "0" : Binaire = "0000"
            Case "1" : Binaire = "0001"
            Case "2" : Binaire = "0010"
            Case "3" : Binaire = "0011"
            Case "4" : Binaire = "0100"
            Case "5" : Binaire = "0101"
            Case "6" : Binaire = "0110"
            Case "7" : Binaire = "0111"
            Case "8" : Binaire = "1000"
            Case "9" : Binaire = "1001"
            Case "A" : Binaire = "1010"
            Case "B" : Binaire = "1011"
            Case "C" : Binaire = "1100"
            Case "D" : Binaire = "1101"
            Case "E" : Binaire = "1110"
            Case "F" : Binaire = "1111"
            Case Else
                Binaire = Binaire(Mid(s, 1, Len(s) - 1)) & Binaire(Mid(s, Len(s), 1))
        End Select
    End Function
    Public Function Dec2Hex(H As String) As String
        'extrait de l'aide VB
        On Error Resume Next
        ' Shorter inputs go straight through Hex; longer ones split into the quotient by 16
        ' (mPart1) and the fractional part times 16, which is the last hex digit, then join the
        ' two.
        If Len(H) < 10 Then Dec2Hex = Hex(CDbl(H)) : Exit Function
        Dim mPart1, mPart2
        mPart1 = Int(CDbl(H) / 16)
        mPart2 = (CDbl(H) / 16) - mPart1
        Dec2Hex = Hex(mPart1) & Hex((mPart2 * 16))
    End Function

End Module
