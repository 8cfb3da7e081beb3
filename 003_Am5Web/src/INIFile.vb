''' <summary>
''' Reads, edits and writes INI-style text held as an ordered list of sections, each an ordered list
''' of keys and comment lines. Loading reads the whole file and hands it to the Contents setter,
''' which parses it into Sections. Saving writes the Contents getter's rebuilt text over the file,
''' so order is kept but original spacing and blank lines are not. Lookups go through FindSection
''' and Section.FindKey, both case-insensitive, and edits change only the in-memory lists until
''' SaveFile runs. Each shared overload loads the named file, makes one change and saves it straight
''' back.
''' </summary>
Public Class INIFile
    ''' <summary>
    ''' The four delimiter fields are read by both the parser and the writer, so changing one after
    ''' loading also changes how the next save is written.
    ''' </summary>
    Public SectionOpenChar As Char = "["c
    Public SectionCloseChar As Char = "]"c
    Public NameValueDelimChar As Char = "="c
    Public CommentChar As Char = ";"c
    ''' <summary>
    ''' Set by LoadFile and SaveFile whenever they get a FileInfo, and used by their parameterless
    ''' overloads.
    ''' </summary>
    Public File As System.IO.FileInfo
    ''' <summary>
    ''' Sections keep file order; a section whose Name is Nothing holds the lines that come before
    ''' any header and is written without a header line.
    ''' </summary>
    Public Sections As New List(Of Section)

    Public Sub New()
    End Sub
    Public Sub New(ByVal File As System.IO.FileInfo)
        LoadFile(File)
    End Sub
    Public Sub New(ByVal FileName As String)
        LoadFile(FileName)
    End Sub

    Public Sub LoadFile()
        If File Is Nothing Then Throw New FileNotSpecifiedException()
        LoadFile(File)
    End Sub
    Public Sub LoadFile(ByVal FileName As String)
        ' A null or empty name falls back to the parameterless overload, which reuses the
        ' remembered File or throws FileNotSpecifiedException when none is set.
        If String.IsNullOrEmpty(FileName) Then
            LoadFile()
        Else
            LoadFile(New System.IO.FileInfo(FileName))
        End If
    End Sub
    Public Sub LoadFile(ByVal File As System.IO.FileInfo)
        If File Is Nothing Then
            LoadFile()
            Exit Sub
        End If
        Me.File = File
        Dim contents As String
        Using sr As System.IO.StreamReader = File.OpenText
            contents = sr.ReadToEnd
            sr.Close()
        End Using
        ' Assigning Contents clears Sections and reparses the whole text, so any unsaved edits in
        ' memory are discarded.
        Me.Contents = contents
    End Sub

    Public Sub SaveFile()
        If File Is Nothing Then Throw New FileNotSpecifiedException()
        SaveFile(File)
    End Sub
    Public Sub SaveFile(ByVal FileName As String)
        If String.IsNullOrEmpty(FileName) Then
            SaveFile()
        Else
            SaveFile(New System.IO.FileInfo(FileName))
        End If
    End Sub
    Public Sub SaveFile(ByVal File As System.IO.FileInfo)
        If File Is Nothing Then
            SaveFile()
            Exit Sub
        End If
        Me.File = File
        ' CreateText creates the file or truncates an existing one, so the file ends up holding
        ' exactly the Contents getter's output.
        Using sw As System.IO.StreamWriter = File.CreateText
            sw.Write(Me.Contents)
            sw.Flush()
            sw.Close()
        End Using
    End Sub

    Public Function FindSection(ByVal SectionName As String) As Section
        For Each s As Section In Sections
            ' A nameless section matches only a Nothing search name; named sections compare
            ' through ToLower, so Main and MAIN are the same section and the first one in list
            ' order wins.
            If s.Name Is Nothing Then
                If SectionName Is Nothing Then Return s
            ElseIf SectionName IsNot Nothing AndAlso s.Name.ToLower = SectionName.ToLower Then
                Return s
            End If
        Next
        Return Nothing
    End Function
    Public Function FindKey(ByVal SectionName As String, ByVal KeyName As String) As Key
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then Return s.FindKey(KeyName)
        Return Nothing
    End Function
    Public Function GetValue(ByVal SectionName As String, ByVal KeyName As String) As String
        Dim k As Key = FindKey(SectionName, KeyName)
        ' A key read from a line without '=' has a Nothing value, so Nothing here does not tell a
        ' missing key from a bare one.
        If k IsNot Nothing Then Return k.Value
        Return Nothing
    End Function
    Public Function GetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal defaultValue As String) As String
        Dim value As String = GetValue(SectionName, KeyName)
        ' The default is used both for a missing section or key and for a bare key with a Nothing
        ' value.
        If value Is Nothing Then Return defaultValue
        Return value
    End Function
    Public Sub SetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal Value As String)
        ' An empty key name is rejected before anything changes; a missing section or key is
        ' created and appended at the end of its list.
        If String.IsNullOrEmpty(KeyName) Then Throw New KeyNotFoundException(Nothing)
        Dim s As Section = FindSection(SectionName)
        If s Is Nothing Then
            s = New Section(SectionName)
            Sections.Add(s)
        End If
        Dim k As Key = s.FindKey(KeyName)
        If k Is Nothing Then
            k = New Key
            k.Name = KeyName
            s.Keys.Add(k)
        End If
        k.Value = Value
    End Sub
    Public Shared Sub SetValue(ByVal SectionName As String, ByVal KeyName As String, ByVal Value As String, ByVal FileName As String)
        ' Loading opens the file for reading, so FileName must name a file that already exists.
        Dim f As New INIFile(FileName)
        f.SetValue(SectionName, KeyName, Value)
        f.SaveFile()
    End Sub
    Public Sub DeleteSection(ByVal SectionName As String)
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then Sections.Remove(s)
    End Sub
    Public Shared Sub DeleteSection(ByVal SectionName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.DeleteSection(SectionName)
        f.SaveFile()
    End Sub
    Public Sub DeleteKey(ByVal SectionName As String, ByVal KeyName As String)
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then
            Dim k As Key = s.FindKey(KeyName)
            If k IsNot Nothing Then s.Keys.Remove(k)
        End If
    End Sub
    Public Shared Sub DeleteKey(ByVal SectionName As String, ByVal KeyName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.DeleteKey(SectionName, KeyName)
        f.SaveFile()
    End Sub
    Public Sub RenameSection(ByVal SectionName As String, ByVal NewName As String)
        Dim s As Section = FindSection(SectionName)
        If s IsNot Nothing Then
            ' A Nothing new name turns the section into the headerless leading block: if the first
            ' section still has a header, s moves to index 0 and loses its name; otherwise its
            ' keys are appended to the existing nameless first section and s is dropped.
            If NewName Is Nothing Then
                If Sections(0).Name IsNot Nothing Then
                    'move the section to the first position and erase its name
                    Sections.Remove(s)
                    Sections.Insert(0, s)
                    s.Name = Nothing
                Else
                    'merge s into the first section
                    Sections(0).Keys.AddRange(s.Keys)
                    Sections.Remove(s)
                End If
            Else
                s.Name = NewName
            End If
        End If
    End Sub
    Public Shared Sub RenameSection(ByVal SectionName As String, ByVal NewName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.RenameSection(SectionName, NewName)
        f.SaveFile()
    End Sub
    Public Sub RenameKey(ByVal SectionName As String, ByVal KeyName As String, ByVal NewName As String)
        Dim k As Key = FindKey(SectionName, KeyName)
        If k IsNot Nothing Then
            ' Only the first case-insensitive match is renamed, and NewName is not checked against
            ' keys already in the section.
            k.Name = NewName
        End If
    End Sub
    Public Shared Sub RenameKey(ByVal SectionName As String, ByVal KeyName As String, ByVal NewName As String, ByVal FileName As String)
        Dim f As New INIFile(FileName)
        f.RenameKey(SectionName, KeyName, NewName)
        f.SaveFile()
    End Sub


    ''' <summary>
    ''' Writes each header as open char, name, close char, then each key as Name=Value or each
    ''' comment as ;Value, with a blank line after every section. Example: section Main with key a=1
    ''' and comment x gives the lines [Main], a=1, ;x and an empty line.
    ''' </summary>
    Public Property Contents() As String
        Get
            Dim s As Section, k As Key
            Dim sb As New System.Text.StringBuilder
            For Each s In Me.Sections
                If s.Name IsNot Nothing Then sb.AppendLine(SectionOpenChar & s.Name & SectionCloseChar)
                For Each k In s.Keys
                    If k.IsComment Then
                        sb.AppendLine(CommentChar & k.Value)
                    Else
                        sb.AppendLine(k.Name & NameValueDelimChar & k.Value)
                    End If
                Next
                sb.AppendLine()
            Next
            Return sb.ToString
        End Get
        Set(ByVal Value As String)
            ' Each line is trimmed and its first character picks the case; blank lines are
            ' skipped, so they are not kept on the next save.
            Sections.Clear()
            If String.IsNullOrEmpty(Value) Then Exit Property
            Using sr As New System.IO.StringReader(Value)
                Dim keyName, keyValue As String
                Dim curLine As String = sr.ReadLine.Trim
                Dim curTrimmedLine As String = curLine.Trim
                Dim curSection As Section = Nothing
                Do
                    curTrimmedLine = curLine.Trim
                    If curTrimmedLine.Length > 0 Then
                        Select Case curTrimmedLine.Substring(0, 1)
                            Case SectionOpenChar
                                If curTrimmedLine.Contains(SectionCloseChar) Then
                                    ' The name runs from after the open char to the first close
                                    ' char, so [Main] extra gives Main; with no close char the
                                    ' rest of the line is used, so [Main also gives Main.
                                    curSection = New Section(curTrimmedLine.Substring(1, curTrimmedLine.IndexOf(SectionCloseChar) - 1))
                                Else
                                    curSection = New Section(curTrimmedLine.Substring(1, curTrimmedLine.Length - 1))
                                End If
                                Sections.Add(curSection)
                            Case CommentChar
                                ' Lines before any header go into a nameless section created on
                                ' first need, which stays at the front because no header has been
                                ' added yet.
                                If curSection Is Nothing Then
                                    curSection = New Section()
                                    Sections.Add(curSection)
                                End If
                                curSection.Keys.Add(New Key(curTrimmedLine.Substring(1)))
                            Case Else
                                If curTrimmedLine.Contains(NameValueDelimChar) Then
                                    ' Splits at the first '=' only and does not trim around it: a
                                    ' = b=c gives name "a " and value " b=c", and later lookups
                                    ' must match that trailing space.
                                    keyName = curTrimmedLine.Substring(0, curTrimmedLine.IndexOf(NameValueDelimChar))
                                    keyValue = curTrimmedLine.Substring(keyName.Length + 1)
                                Else
                                    keyName = curTrimmedLine
                                    keyValue = Nothing
                                End If
                                If curSection Is Nothing Then
                                    curSection = New Section(Nothing)
                                    Sections.Add(curSection)
                                End If
                                curSection.Keys.Add(New Key(keyName, keyValue))
                        End Select
                    End If
                    ' The first line was read before the loop, so the body runs at least once on
                    ' non-empty text and stops when ReadLine returns Nothing at the end.
                    curLine = sr.ReadLine
                Loop Until curLine Is Nothing
                sr.Close()
            End Using
        End Set
    End Property
End Class

''' <summary>
''' Holds a header name (Nothing for the leading headerless block) and its keys and comments in file
''' order.
''' </summary>
Public Class Section
    Public Keys As New List(Of Key)
    Public Name As String
    Public Sub New()
    End Sub
    Public Sub New(ByVal SectionName As String)
        Name = SectionName
    End Sub
    Public Function FindKey(ByVal KeyName As String) As Key
        For Each k As Key In Keys
            ' Comment entries have a Nothing name and are skipped, so a comment never matches a
            ' key search.
            If k.Name IsNot Nothing Then
                If k.Name.ToLower = KeyName.ToLower Then
                    Return k
                End If
            End If
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' Either a Name=Value pair or, with IsComment set, a comment line whose text is in Value and whose
''' Name stays Nothing.
''' </summary>
Public Class Key
    Public Name As String, Value As String
    Public IsComment As Boolean
    Public Sub New(ByVal KeyName As String, ByVal Value As String)
        Name = KeyName
        Me.Value = Value
        IsComment = False
    End Sub
    Public Sub New(ByVal Comment As String)
        Value = Comment
        IsComment = True
    End Sub
    Public Sub New()
    End Sub
End Class

''' <summary>
''' Thrown by the parameterless LoadFile and SaveFile when File was never set.
''' </summary>
Public Class FileNotSpecifiedException
    Inherits Exception
    Public Sub New()
        MyBase.New("A file was not specified for reading or writing. The field 'File' is set to 'Nothing'.")
    End Sub
End Class
Friend Class SectionNotFoundException
    Inherits Exception
    Public Sub New(ByVal SectionName As String)
        MyBase.New("The section '" & SectionName & "' was not found.")
    End Sub
End Class
''' <summary>
''' SetValue throws this with Nothing for an empty key name, which gives empty quotes in the
''' message.
''' </summary>
Friend Class KeyNotFoundException
    Inherits Exception
    Public Sub New(ByVal KeyName As String)
        MyBase.New("The key '" & KeyName & "' was not found.")
    End Sub
End Class
