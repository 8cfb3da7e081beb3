' Builds random strings from letters, digits and punctuation using a cryptographic random number
' generator. GenerateSecureString picks a length, fills it one character at a time through
' c_randomChar, then checks that the result holds at least two digits and two punctuation
' characters, starting over when it does not. NextRandom is the one source of randomness for both
' the length and every character.
Imports System

Public Class SecureString
    Private chars As String
    Private digits As String
    Private punctuations As String
    Private randomGenerator As System.Security.Cryptography.RandomNumberGenerator
    Private Enum CharType
        C
        D
        P
        Random
    End Enum

    Public Sub New()
        ' chars also contains every punctuation character, so a character drawn from it can count
        ' toward the punctuation check, while digits come only from digits.
        chars = "abcdefghijklmnopqrstuvwxyzäÄöÖüÜABCDEFGHIJKLMNOPQRSTUVWXYZ'éèêàù+*%&/()=?;.:,!§$-_^°#@"
        digits = "0123456789"
        punctuations = "'éèêàù+*%&/()=?;.:,!§$-_^°#@"
        randomGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
    End Sub

    ''' <summary>
    ''' Returns a value from minValue up to but excluding maxValue, taking four random bytes as an
    ''' unsigned integer modulo the range size; an empty or inverted range yields minValue. Example:
    ''' NextRandom(0, 10) with bytes reading as 1234 returns 4.
    ''' </summary>
    Private Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If maxValue <= minValue Then Return minValue
        Dim bytes(3) As Byte
        randomGenerator.GetBytes(bytes)
        Dim value As UInteger = BitConverter.ToUInt32(bytes, 0)
        Return minValue + CInt(value Mod CUInt(maxValue - minValue))
    End Function

    Public Function GenerateSecureString(ByVal length As Integer) As String
        Return GenerateSecureString(length, length)
    End Function

    Public Function GenerateSecureString(ByVal minLength As Integer, ByVal maxLength As Integer) As String
        Dim result As String
        Dim actualLength As Integer

        If minLength < 0 OrElse maxLength < 0 OrElse minLength > maxLength Then
            Throw New ArgumentOutOfRangeException("Longueur invalide: " + minLength.ToString + ", " + maxLength.ToString + ". La longueur maximum doit être supérieure à la longueur minimum.")
        End If

        ' maxValue is exclusive, so adding one lets the length reach maxLength: bounds 8 and 12
        ' give a length from 8 to 12.
        actualLength = NextRandom(minLength, maxLength + 1)
        result = ""

        For I As Integer = 0 To actualLength - 1
            result += c_randomChar(CharType.Random)
        Next

        If hasEnoughDigits(result) AndAlso hasEnoughPunctuations(result) Then
            Return result
        Else
            ' A failed check throws away the whole string and draws a new length and new
            ' characters.
            Return GenerateSecureString(minLength, maxLength)
        End If
    End Function

    Private Function hasEnoughDigits(ByVal candidate As String) As Boolean
        Dim count As Integer = 0

        For I As Integer = 0 To candidate.Length - 1
            If digits.IndexOf(candidate.Chars(I)) > -1 Then
                count += 1
            End If
        Next

        ' At least two matches are needed: ab1x counts 1 and fails, a1b2 counts 2 and passes.
        Return count > 1
    End Function

    Private Function hasEnoughPunctuations(ByVal candidate As String) As Boolean
        Dim count As Integer = 0

        For I As Integer = 0 To candidate.Length - 1
            If punctuations.IndexOf(candidate.Chars(I)) > -1 Then
                count += 1
            End If
        Next

        Return count > 1
    End Function

    Private Function c_randomChar(ByVal t As CharType) As Char
        If t = CharType.Random Then
            ' NextRandom(0, 3) gives 0, 1 or 2, the values of C, D and P, so Random itself is
            ' never picked again and the recursion goes one level deep.
            Return c_randomChar(CType(NextRandom(0, 3), CharType))
        ElseIf t = CharType.C Then
            Return chars.Chars(NextRandom(0, chars.Length))
        ElseIf t = CharType.D Then
            Return digits.Chars(NextRandom(0, digits.Length))
        ElseIf t = CharType.P Then
            Return punctuations.Chars(NextRandom(0, punctuations.Length))
        Else
            Throw New ArgumentException("Type de caractère invalide.")
        End If
    End Function
End Class
