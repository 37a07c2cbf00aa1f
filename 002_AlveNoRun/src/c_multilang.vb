' Loads multilingual text lines from language files and an optional embedded or assigned source
' string, and answers key lookups for the currently chosen language. Files are registered through
' addLangFile or setFileAndLang, then setLang picks a language that getLangs finds in them, and
' fillStrings caches that language's key/value pairs in a dictionary that ml, keyLookup and
' valueLookup read. Each usable line carries a dot-separated header of at least three parts in its
' first 29 characters, with the language in the second part and the key in the third, and the text
' from character 30 on. Lines in .txd files pass through tcrypt before parsing. fillForm and
' tagtag walk late-bound forms and controls and replace captions or texts whose Tag holds an
' "[ml:...]" marker.
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid, the AutoDual class interface and the ProgId give COM clients a fixed identity to bind
''' to, so changing any of them breaks existing callers.
''' </summary>
<Guid("C9BEAD27-5CAB-4C6E-9323-1E645756495C")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("ObdeZo.c_Multilang")> 'hier die selben Namen wie vorher verwenden
Public Class c_multilang

#Region "constants"
    ''' <summary>
    ''' Sentinel returned by the lookup helpers when a key is missing, so ml can tell "not found"
    ''' apart from a real empty translation.
    ''' </summary>
    Private Const EMPTY_STRING As String = "²³@empty€$~"
    Private Const DEFAULT_LANGUAGESTRING As String = "DE"
#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the same two-letter code as CurrentInputLanguage, taken from the keyboard input
    ''' language rather than the UI culture.
    ''' </summary>
    Public ReadOnly Property CurrentUILanguage() As String '(1.5 am 16.12.2016)
        Get
            Return CurrentInputLanguage
        End Get
    End Property

    Public ReadOnly Property CurrentInputLanguage() As String
        Get
            Dim s As InputLanguage
            s = InputLanguage.CurrentInputLanguage
            Return s.Culture.TwoLetterISOLanguageName   'twoletter "DE"
        End Get
    End Property

    Private p_langFileName As String
    Private p_langFileNames As New List(Of String)
    ''' <summary>
    ''' Returns the first registered file, or "" when none is registered.
    ''' </summary>
    Public ReadOnly Property langFile As String '(1.5 am 16.12.2016)
        Get
            If p_langFileNames.Count > 0 Then
                Return p_langFileNames(0)
            End If
            Return ""
        End Get
    End Property

    Private p_langSaved As String
    Private p_stringsFilled As Boolean
    Private p_stringsSaved As New Dictionary(Of String, String)

#Region "sourceString"
    Private p_sourceString As String
    Public Property sourceString() As String
        Get
            Return p_sourceString
        End Get
        Set(value As String)
            ' Assigning text directly clears the resource name, so ExecutingRessourceName only
            ' reports a name while the source string really came from that resource.
            p_sourceString = value
            p_executingRessourceName = ""
        End Set
    End Property

    Private p_executingRessourceName As String
    Public Property ExecutingRessourceName() As String
        Get
            Return p_executingRessourceName
        End Get
        Set(value As String)
            ' The name is matched against the manifest resources case-insensitively. Both fields
            ' are only updated when the resource exists and reads to non-empty text; otherwise the
            ' previous source stays untouched. p_sourceString is written directly so the resource
            ' name is not cleared again by the sourceString setter.
            Dim currentAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim found = currentAssembly.GetManifestResourceNames().FirstOrDefault(Function(n) String.Equals(n, value, StringComparison.OrdinalIgnoreCase))

            Dim returnString As String
            If found IsNot Nothing Then
                Try
                    returnString = StreamToString(currentAssembly.GetManifestResourceStream(found))

                Catch ex As Exception
                    returnString = ""
                End Try
                If returnString <> "" Then
                    p_executingRessourceName = value
                    p_sourceString = returnString
                End If
            End If

        End Set
    End Property

    Private Function StreamToString(myStream As System.IO.Stream) As String
        ' The stream is rewound before reading and decoded as ASCII, so characters outside that
        ' range do not survive.
        myStream.Position = 0
        Using tr = New System.IO.StreamReader(myStream, System.Text.Encoding.ASCII)
            Return tr.ReadToEnd()
        End Using
    End Function

#End Region

    Public ReadOnly Property langFiles() As String
        Get
            Return String.Join(", ", p_langFileNames.ToArray)
        End Get
    End Property

    Public ReadOnly Property langFilesCount() As Integer
        Get
            Return p_langFileNames.Count
        End Get
    End Property

    Private p_logUsedKeys As Boolean
    Private p_logFilename As String
    Private Const DEFAULT_LOGFILENAME As String = "mlUsedKeys.log"
    Public Property logUsedKeys As Boolean
        Get
            Return p_logUsedKeys
        End Get
        Set(value As Boolean)
            p_logUsedKeys = value
            ' Each assignment resets the log path to mlUsedKeys.log in the application directory,
            ' so a custom logFilename must be set after logUsedKeys.
            p_logFilename = My.Application.Info.DirectoryPath & "\" & DEFAULT_LOGFILENAME
        End Set
    End Property

    Public Property logFilename() As String
        Get
            Return p_logFilename
        End Get
        Set(value As String)
            p_logFilename = value
        End Set
    End Property

    Public Function addLangFile(fileName As String) As Boolean
        ' Returns False when the exact name is already registered (case-insensitive) or when
        ' neither the .txt name nor its .txd variant exists. An existing entry with the same base
        ' name is replaced instead of added, so "de.txt" and "de.txd" never both stay in the list.
        If p_langFileNames.Contains(fileName, StringComparer.CurrentCultureIgnoreCase) = False Then '(1.5 am 16.12.2016)
            Dim myResult As Boolean
            Dim myExists As Boolean = False
            myResult = IO.File.Exists(fileName)     'wenn .txt nicht gefunden, probier .txd
            If myResult = False Then
                fileName = Replace(fileName, ".txt", ".txd")
                myResult = IO.File.Exists(fileName)
            End If
            If myResult Then
                For i As Integer = 0 To p_langFileNames.Count - 1   'replace existing
                    If LCase(IO.Path.GetFileNameWithoutExtension(p_langFileNames(i))) = LCase(IO.Path.GetFileNameWithoutExtension(fileName)) Then
                        p_langFileNames(i) = fileName
                        myExists = True
                    End If
                Next
                If myExists = False Then
                    p_langFileNames.Add(fileName)
                End If
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Return codes: 2 when no language file ends up registered, otherwise the result of setLang
    ''' (-1 requested language found, 0 fell back to DE, 1 neither found).
    ''' </summary>
    Public Function setFileAndLang(filename As String, Optional langString As String = DEFAULT_LANGUAGESTRING) As Integer
        'filname can be a commaseparated list of files
        Const NO_LANGUAGEFILE_FOUND = 2
        Const NO_TEXT_FOUND = 1
        Const TEXT_FOUND = -1
        Const DEFAULT_LANGUAGE_ERROR = 0

        setFileAndLang = NO_LANGUAGEFILE_FOUND
        ' Each comma-separated part is passed to addLangFile as it stands, so spaces after commas
        ' become part of the file name.
        For Each item In Split(filename, ",")
            addLangFile(item)
        Next
        If logUsedKeys Then p_doLogSource("file(s):" & langFiles)

        If p_langFileNames.Count > 0 Then
            Select Case setLang(langString)
                Case TEXT_FOUND : setFileAndLang = TEXT_FOUND : GoTo Verlassen
                Case DEFAULT_LANGUAGE_ERROR : setFileAndLang = DEFAULT_LANGUAGE_ERROR : GoTo Verlassen
                Case NO_TEXT_FOUND : setFileAndLang = NO_TEXT_FOUND : GoTo Verlassen
            End Select
        End If

Verlassen:
    End Function

    Public Function getLang() As String
        Return p_langSaved
    End Function

#Region "Language"

    ''' <summary>
    ''' Builds the set of available languages from getLangs, trimmed and upper-cased, and compares
    ''' it with the upper-cased value. The value is stored exactly as passed, and the cache is
    ''' refilled for it. When the value is missing but DE is present, DE is used and 0 is returned.
    ''' When neither is present, the previous language stays and 1 is returned.
    ''' </summary>
    Public Function setLang(value As String) As Integer
        ' in values DE EN RU and so on

        Const NO_TEXT_FOUND = 1
        Const TEXT_FOUND = -1
        Const DEFAULT_LANGUAGE_ERROR = 0

        Dim setlangCheckList As New List(Of String)
        setLang = NO_TEXT_FOUND

        ' Needs at least one registered file or an assigned source string; otherwise nothing is
        ' checked and 1 is returned.
        If p_langFileNames.Count > 0 Or sourceString IsNot Nothing Then
            setlangCheckList = getLangs.Split(",").ToList
            For i = 0 To setlangCheckList.Count - 1
                setlangCheckList(i) = Trim(UCase(setlangCheckList(i)))
            Next
            If setlangCheckList.Contains(UCase(value)) Then
                p_langSaved = value
                setLang = TEXT_FOUND
                fillStrings()
                If logUsedKeys Then p_doLogSource("language:" & value)
                Exit Function
            End If

            If setlangCheckList.Contains(UCase(DEFAULT_LANGUAGESTRING)) Then
                p_langSaved = DEFAULT_LANGUAGESTRING
                setLang = DEFAULT_LANGUAGE_ERROR
                fillStrings()
                Exit Function
            End If
        End If
    End Function

#End Region

#Region "Keys and values"

    Public Function keyLookup(key As String) As String
        Return ml(key)
    End Function

    Public ReadOnly Property keys As List(Of String)
        Get
            Return p_stringsSaved.Keys.ToList
        End Get
    End Property

    Public ReadOnly Property itemCount() As Integer
        Get
            Return p_stringsSaved.Count
        End Get
    End Property


    ''' <summary>
    ''' Matches values with the VB Like operator, e.g. "Save*". It returns the key of the first
    ''' matching pair the dictionary enumerates, or Nothing when no value matches.
    ''' </summary>
    Public Function valueLookup(textLike As String) As String
        If p_stringsFilled = False Then fillStrings()
        Return p_stringsSaved.FirstOrDefault(Function(x As KeyValuePair(Of String, String)) x.Value Like textLike).Key
    End Function

    ''' <summary>
    ''' Lookups go through the cache that fillStrings builds for the current language. For a missing
    ''' key the result is defText with escapes converted, or "&lt;key&gt;" when defText is empty.
    ''' For example, ml("OK") with no entry gives "&lt;OK&gt;". Every call is logged when
    ''' logUsedKeys is on.
    ''' </summary>
    Public Function ml(key As String, Optional defText As String = "") As String
        If p_stringsFilled = False Then
            fillStrings()
        End If
        If p_stringsFilled = True Then
            ml = replaceControlChars(getValueFromMemory(key))

        Else
            ml = replaceControlChars(getValueFromFile(key))

        End If

        If ml = EMPTY_STRING Then 'String empty
            If defText <> "" Then ml = replaceControlChars(defText) Else ml = "<" & key & ">"
            If logUsedKeys Then p_doLogUsedKeys(key, ml, defText, True)
        Else
            If logUsedKeys Then p_doLogUsedKeys(key, ml, defText, False)
        End If
    End Function

#Region "Logging"
    ''' <summary>
    ''' Appends one line per call and opens and closes the file each time, so logging costs a file
    ''' open per lookup.
    ''' </summary>
    Private Sub p_doLog(text As String)
        If logUsedKeys Then
            Using myFile As New IO.StreamWriter(logFilename, True)
                ' Write a new line of text to the file.
                myFile.WriteLine(text)
            End Using
        End If
    End Sub

    Private Sub p_doLogSource(sourceString As String)
        'sourceString is a language file or the name of a ressource
        p_doLog(";;;;" & Now() & "; " & sourceString)
    End Sub

    Private Sub p_doLogUsedKeys(key As String, res_ml As String, defText As String, usedDefault As Boolean)
        ' The last column holds "default" when the fallback text was used, otherwise the current
        ' language.
        p_doLog(key & "; " & res_ml & "; " & defText & "; " & IIf(usedDefault, "default", getLang()))
    End Sub
#End Region

    ''' <summary>
    ''' Returns the dictionary's live key collection, unlike keys, which returns a copy as a list.
    ''' Keys are stored trimmed and upper-cased.
    ''' </summary>
    Public Function enumerateKeys()
        Return p_stringsSaved.Keys
    End Function

    ''' <summary>
    ''' Parses the form's Tag for "[ml:KEY|suffix]" or "[ml:KEY]". For the Tag "[ml:TITLE|:]", i=1,
    ''' iA=10 and iB=12, so the key is Mid(tag,5,5)="TITLE" and the suffix is Mid(tag,11,1)=":". The
    ''' new caption is ml(key, old caption) followed by the suffix, so the old caption acts as the
    ''' fallback text. Afterwards every child control goes through tagtag.
    ''' </summary>
    Public Function fillForm(ByRef v_myForm As Object) As Boolean

        Dim enumerator As Object

        Dim i As Integer = InStr(1, CStr(v_myForm.Tag), "[ml:")
        Dim iA, iB As Integer
        Dim Schluessel, defText, newText As String
        Dim kannweiter As Boolean
        If i > 0 Then

            iA = InStr(i + 1, v_myForm.Tag, "|")
            iB = InStr(i + 1, v_myForm.Tag, "]")
            kannweiter = False
            ' A "|" only counts when it comes before the closing "]". Without any "|", the key
            ' runs up to "]". Any other layout leaves kannweiter False and the caption untouched.
            If iA > 0 And iA < iB Then
                Schluessel = Mid(v_myForm.Tag, i + Len("[ml:"), iA - i - Len("[ml:"))
                defText = Mid(v_myForm.Tag, iA + Len("|"), iB - iA - Len("|"))
                kannweiter = True
            ElseIf iB > 0 And iA = 0 Then
                Schluessel = Mid(v_myForm.Tag, i + Len("[ml:"), iB - i - Len("[ml:"))
                defText = ""
                kannweiter = True
            End If

            If kannweiter Then

                Try
                    newText = v_myForm.Caption
                    If Err.Number = 0 Then
                        v_myForm.Caption = ml(Schluessel, newText) & defText
                    End If
                Catch ex As Exception
                End Try
            End If
        End If

        ' Errors while enumerating Controls are swallowed, so objects without a Controls
        ' collection are simply skipped.
        Try
            For Each enumerator In v_myForm.Controls
                tagtag(enumerator)
            Next
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Uses the same Tag parsing as fillForm. It sets Text when the control has one and falls back
    ''' to Caption when accessing Text throws. It then recurses into the control's own controls
    ''' collection, swallowing any failure there.
    ''' </summary>
    Private Sub tagtag(ByRef ctrl As Object)

        Dim i As Integer = InStr(1, ctrl.Tag, "[ml:")
        Dim my_control_children
        Dim iA, iB As Integer
        Dim Schluessel, defText, newText As String
        Dim kannweiter As Boolean
        Dim enumerator As Object
        If i > 0 Then

            iA = InStr(i + 1, ctrl.Tag, "|")
            iB = InStr(i + 1, ctrl.Tag, "]")
            kannweiter = False
            If iA > 0 And iA < iB Then
                Schluessel = Mid(ctrl.Tag, i + Len("[ml:"), iA - i - Len("[ml:"))
                defText = Mid(ctrl.Tag, iA + Len("|"), iB - iA - Len("|"))
                kannweiter = True
            ElseIf iB > 0 And iA = 0 Then
                Schluessel = Mid(ctrl.Tag, i + Len("[ml:"), iB - i - Len("[ml:"))
                defText = ""
                kannweiter = True
            End If

            If kannweiter Then

                Try
                    newText = ctrl.Text
                    ctrl.Text = ml(Schluessel, newText) & defText
                Catch exText As Exception
                    newText = ctrl.Caption
                    ctrl.Caption = ml(Schluessel, newText) & defText
                End Try
            End If
        End If

        Try
            my_control_children = ctrl.controls
            If Not my_control_children Is Nothing Then
                For Each enumerator In my_control_children
                    tagtag(enumerator)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "File"

    ''' <summary>
    ''' Collects the distinct upper-cased language codes from the second header part, in the order
    ''' they are first seen. The 250-line limit counts header lines across all files together, and
    ''' the counter is reset before the source string is scanned, which has its own 250-line limit.
    ''' The result is comma-joined, or "" when nothing is found.
    ''' </summary>
    Public Function getLangs() As String
        Dim s_line As String
        Dim i_langLines As Integer = 0

        Dim temp_langs As New List(Of String)

        If p_langFileNames.Count > 0 Then
            For Each myFileName In p_langFileNames
                If IO.File.Exists(myFileName) Then
                    Dim FileExtension As String = IO.Path.GetExtension(myFileName).ToLower
                    Using reader As New System.IO.StreamReader(myFileName, System.Text.Encoding.Default)
                        Do
                            s_line = reader.ReadLine()
                            If FileExtension = ".txd" Then s_line = tcrypt(s_line)
                            Dim keyParts As String() = Split(Left(s_line, 29), ".")
                            If UBound(keyParts) - LBound(keyParts) + 1 >= 3 Then
                                If temp_langs.Contains(UCase(keyParts(1))) = False Then temp_langs.Add(UCase(keyParts(1)))
                                i_langLines += 1
                            End If

                            ' The end-of-stream check comes after processing, so the last line is
                            ' still read before the loop stops.
                            If reader.EndOfStream Or i_langLines >= 250 Then Exit Do
                        Loop
                    End Using
                End If
            Next
        End If

        If sourceString IsNot Nothing Then
            i_langLines = 0

            For Each myLine In Split(sourceString, vbCrLf)
                Dim keyParts As String() = Split(Left(myLine, 29), ".")
                If UBound(keyParts) - LBound(keyParts) + 1 >= 3 Then
                    If temp_langs.Contains(UCase(keyParts(1))) = False Then temp_langs.Add(UCase(keyParts(1)))
                    i_langLines += 1
                End If
                If i_langLines >= 250 Then Exit For
            Next
        End If

        If temp_langs.Count > 0 Then Return String.Join(",", temp_langs.ToArray) Else Return ""
    End Function

    ''' <summary>
    ''' Scans the files line by line for the current language and the key, comparing both trimmed
    ''' and case-insensitively. It stops at the first match in each file, but later files that also
    ''' match overwrite the result. Any I/O error ends the scan and keeps the last value, or
    ''' EMPTY_STRING.
    ''' </summary>
    Private Function getValueFromFile(ByVal key As String) As String
        getValueFromFile = EMPTY_STRING
        Dim s_line As String
        Dim s_contents As String
        Dim keyParts As String()
        Try
            For Each fileName As String In p_langFileNames
                Dim FileExtension As String = IO.Path.GetExtension(fileName).ToLower
                Using reader As New System.IO.StreamReader(fileName, System.Text.Encoding.Default)
                    Do
                        s_line = reader.ReadLine()
                        If FileExtension = ".txd" Then s_line = tcrypt(s_line)
                        s_contents = Mid(s_line, 30)
                        keyParts = Split(Left(s_line, 29), ".")

                        If UBound(keyParts) - LBound(keyParts) + 1 >= 3 Then
                            If Trim(UCase(keyParts(1))) = Trim(UCase(getLang())) Then
                                If Trim(UCase(keyParts(2))) = Trim(UCase(key)) Then
                                    getValueFromFile = replaceControlChars(s_contents)
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop While reader.EndOfStream = False


                End Using
            Next
        Catch ex As Exception
        End Try
    End Function

    Private Function getValueFromMemory(ByVal key As String) As String
        Try
            ' Keys are trimmed and upper-cased the same way splitLine stores them. A missing key
            ' raises inside Item and is turned into EMPTY_STRING.
            getValueFromMemory = p_stringsSaved.Item(Trim(UCase(key)))
        Catch ex As Exception
            getValueFromMemory = EMPTY_STRING
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the cache for getLang(). Files are read in registration order, and the source
    ''' string is read last. Because a failed Add falls back to overwriting, later entries win, so
    ''' source-string lines override file lines with the same key. The cache is cleared only when a
    ''' source exists. The filled flag is set even when nothing was loaded, so later lookups do not
    ''' reload.
    ''' </summary>
    Private Sub fillStrings()
        If p_langFileNames.Count > 0 Or sourceString IsNot Nothing Then p_stringsSaved.Clear()
        Dim s_line As Object
        Dim s_key, s_contents As String
        If p_langFileNames.Count > 0 Then
            For Each fileName In p_langFileNames
                Try
                    Dim FileExtension As String = IO.Path.GetExtension(fileName).ToLower

                    Using reader As New System.IO.StreamReader(fileName, System.Text.Encoding.Default)
                        Do
                            s_line = reader.ReadLine()
                            If FileExtension = ".txd" Then s_line = tcrypt(s_line)
                            If splitLine(s_line, s_key, s_contents) Then
                                Try
                                    p_stringsSaved.Add(s_key, s_contents)
                                Catch ex As Exception
                                    Try
                                        p_stringsSaved.Item(s_key) = s_contents
                                    Catch ex2 As Exception
                                    End Try
                                End Try
                            End If
                        Loop While reader.EndOfStream = False
                    End Using
                Catch ex As Exception
                End Try
            Next
        End If

        If sourceString IsNot Nothing Then
            For Each line In Split(sourceString, vbCrLf)
                If splitLine(line, s_key, s_contents) Then
                    Try
                        p_stringsSaved.Add(s_key, s_contents)
                    Catch ex As Exception
                        Try
                            p_stringsSaved.Item(s_key) = s_contents
                        Catch ex2 As Exception
                        End Try
                    End Try
                End If
            Next
        End If

        p_stringsFilled = True
    End Sub

    ''' <summary>
    ''' Splits a line at the fixed 29-character header. For a header like "x.EN.HELLO" padded to 29
    ''' characters, the parts are "x", "EN" and "HELLO". The line is accepted only when the second
    ''' part equals the current language. The key is then the trimmed, upper-cased third part, and
    ''' the text from character 30 gets its escapes converted.
    ''' </summary>
    Private Function splitLine(line As String, ByRef key As String, ByRef contents As String) As Boolean
        Dim s_longKey As String
        Dim s_contents As String
        Dim keyParts As String()
        s_contents = Mid(line, 30)
        keyParts = Split(Left(line, 29), ".")
        If UBound(keyParts) - LBound(keyParts) + 1 >= 3 Then
            If Trim(UCase(keyParts(1))) = Trim(UCase(getLang())) Then
                s_longKey = keyParts(2)
                key = Trim(UCase(s_longKey))
                contents = replaceControlChars(s_contents)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Flattens the replacements: array arguments add each element, while other arguments add their
    ''' ToString. The flat list feeds String.Format. For example, "{0}-{1}" with "A" and {"B"} gives
    ''' "A-B". The result is also written back through the ByRef text.
    ''' </summary>
    Public Function stringBuild(ByRef text As String, ParamArray replacements() As Object) As String
        'replacement can replace an multilang translatable text and is as String or a list of Strings e.g. an enumerator
        Dim list As New List(Of String)
        For Each replacement In replacements
            If IsArray(replacement) Then
                For Each item As String In replacement
                    list.Add(item.ToString)
                Next
            Else
                list.Add(replacement.ToString)
            End If
        Next
        Dim s As String = String.Format(text, list.ToArray)
        text = s
        Return s
    End Function

#Region "MLstringModification"
    Private Function replaceControlChars(ByVal text As String) As String
        Dim myText As String = text
        ' The two-character pairs are replaced first so "\r\n" becomes one line feed. For example,
        ' "a\r\nb" becomes "a", a line feed and "b" instead of two line feeds.
        myText = Replace(myText, "\n\r", vbLf)
        myText = Replace(myText, "\r\n", vbLf)
        myText = Replace(myText, "\n", vbLf)
        myText = Replace(myText, "\r", vbLf)
        myText = Replace(myText, "\t", vbTab)

        Return myText
    End Function

    ''' <summary>
    ''' Handles values of the form "ML:KEY,default", which become ml(KEY, default), or "ML:KEY".
    ''' Text without the case-insensitive "ML:" prefix is returned unchanged, as is a key-only
    ''' lookup that yields "".
    ''' </summary>
    Public Function MLTag(mlText As String) As String
        If UCase(Left(mlText, 3)) = "ML:" Then
            Dim tempText As String = Mid(mlText, 4)
            Dim tempSepIndex = InStr(tempText, ",")
            If tempSepIndex > 0 Then
                Return ml(Left(tempText, tempSepIndex - 1), Mid(tempText, tempSepIndex + 1))
            Else
                tempText = ml(tempText)
                Return IIf(tempText = "", mlText, tempText)
            End If
        Else
            Return mlText
        End If
    End Function


#End Region
#End Region

#Region "crypt"
    ''' <summary>
    ''' XORs each character code with 3 + (length Mod 20), because Mod binds tighter than +. For a
    ''' 25-character line the mask is 3 + 5 = 8. XOR with the same mask reverses itself, and the
    ''' mask depends only on the length, so the same function both encodes and decodes a line.
    ''' </summary>
    Private Function tcrypt(ByVal myText As String) As String
        Dim myAsc As Integer
        Dim myLength As Long = 3 + Len(myText) Mod 20

        Dim i As Integer

        Dim charList() As Char = myText.ToCharArray 'get all characters of the string
        For i = 0 To charList.Length - 1
            myAsc = Asc(charList(i)) 'for each: get Number of Character
            myAsc = myAsc Xor myLength 'unencrypt by Xor with the Length to an "old" ascii number
            charList(i) = Chr(myAsc) 'convert from ascii to normal character
        Next
        Return New String(charList) 'return all characters in one string

    End Function
#End Region

    ''' <summary>
    ''' Looks through the installation directories in order for ben_lang.txt, then ben_lang.txd, and
    ''' stops at the first hit. The language comes from c_wmINI's getINI for section "General" and
    ''' key "Language", with DE passed along. It returns True once a file was found, whatever
    ''' setFileAndLang reports, and False when none is found or an exception occurs.
    ''' </summary>
    Public Function setDefaults() As Boolean
        Try
            Dim WM_ML, WM_LANG As String
            Dim WM_INI As New c_wmINI

            WM_ML = ""
            WM_LANG = ""

            Dim myInstallationdir As String
            Dim found As Boolean = False
            For Each keyValuePair In Basics.Paths.AlveNoInstallationDirectories
                myInstallationdir = keyValuePair.Value
                WM_ML = IO.Path.Combine(myInstallationdir, "ben_lang.txt")
                If IO.File.Exists(WM_ML) Then
                    found = True
                    Exit For
                End If
                WM_ML = IO.Path.Combine(myInstallationdir, Replace("ben_lang.txt", ".txt", ".txd"))
                If IO.File.Exists(WM_ML) Then
                    found = True
                    Exit For
                End If
            Next
            If found Then
                WM_INI.setDefaultIniFileName()
                WM_INI.setDefaultUserIniFileName()
                WM_LANG = WM_INI.getINI("General", "Language", DEFAULT_LANGUAGESTRING, False, False)
                setFileAndLang(WM_ML, WM_LANG)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
#End Region

    Public Sub New()
        ' Going through the property also sets the default log path, so logFilename is never empty
        ' after construction.
        logUsedKeys = False
    End Sub

End Class
