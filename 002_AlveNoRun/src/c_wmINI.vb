''' <summary>
''' INI files as plain text: "[section]" lines and "key=value" lines below them. Section and key
''' names are compared without case.
''' </summary>
Public Class c_wmINI

    ''' <summary>The main INI file (ben_main.ini by default).</summary>
    Public Property iniFileName As String = ""

    ''' <summary>The user's INI file (ben_user.ini by default); writeINI writes here.</summary>
    Public Property userIniFileName As String = ""

    Public Sub setDefaultIniFileName()
        iniFileName = Basics.Paths.AlveNoIniFile
    End Sub

    Public Sub setDefaultUserIniFileName()
        userIniFileName = Basics.Paths.AlveNoUserIniFile
    End Sub

    ''' <summary>
    ''' The value of key in section, or defaultValue when file, section or key is missing.
    ''' </summary>
    ''' <param name="mainIniOnly">True reads iniFileName alone; False reads userIniFileName first,
    ''' then iniFileName.</param>
    ''' <param name="reserved">False at every caller; it changes nothing.</param>
    Public Function getINI(section As String, key As String, defaultValue As String, mainIniOnly As Boolean, reserved As Boolean) As String
        Dim files As New List(Of String)
        If Not mainIniOnly Then files.Add(userIniFileName)
        files.Add(iniFileName)

        For Each fileName As String In files
            If fileName <> "" AndAlso IO.File.Exists(fileName) Then
                Dim lines As List(Of String) = IO.File.ReadAllLines(fileName, Text.Encoding.Default).ToList
                Dim index As Integer = findKey(lines, section, key)
                If index >= 0 Then
                    Return Trim(Mid(lines(index), InStr(lines(index), "=") + 1))
                End If
            End If
        Next
        Return defaultValue
    End Function

    ''' <summary>
    ''' Writes key=value into section of userIniFileName (iniFileName when that is empty), creating
    ''' file and section and replacing an existing key.
    ''' </summary>
    Public Sub writeINI(section As String, key As String, value As String)
        Dim fileName As String = If(userIniFileName <> "", userIniFileName, iniFileName)
        Dim lines As New List(Of String)
        If IO.File.Exists(fileName) Then lines = IO.File.ReadAllLines(fileName, Text.Encoding.Default).ToList

        Dim newLine As String = key & "=" & value
        Dim index As Integer = findKey(lines, section, key)
        If index >= 0 Then
            lines(index) = newLine
        Else
            Dim sectionIndex As Integer = lines.FindIndex(Function(l) isSection(l, section))
            If sectionIndex < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(newLine)
            Else
                ' After the last line of the section, before the next section.
                Dim insertAt As Integer = sectionIndex + 1
                Do While insertAt < lines.Count AndAlso Not Trim(lines(insertAt)).StartsWith("[")
                    insertAt += 1
                Loop
                lines.Insert(insertAt, newLine)
            End If
        End If
        IO.File.WriteAllLines(fileName, lines, Text.Encoding.Default)
    End Sub

    Private Shared Function isSection(line As String, section As String) As Boolean
        Return String.Equals(Trim(line), "[" & section & "]", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The index of the line holding key in section, or -1.</summary>
    Private Shared Function findKey(lines As List(Of String), section As String, key As String) As Integer
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = Trim(lines(i))
            If line.StartsWith("[") Then
                inSection = isSection(line, section)
            ElseIf inSection AndAlso InStr(line, "=") > 0 Then
                If String.Equals(Trim(Left(line, InStr(line, "=") - 1)), key, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
End Class
