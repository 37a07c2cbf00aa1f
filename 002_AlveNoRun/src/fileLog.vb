''' <summary>
''' A plain text log: each line is time-stamped and appended at once, so the file is complete even
''' when the program ends unexpectedly.
''' </summary>
Public Class fileLog

    Public ReadOnly Property FileName As String

    ''' <param name="fileName">Nothing: a new file in the temp folder.</param>
    Public Sub New(fileName As String)
        If fileName Is Nothing Then
            fileName = IO.Path.Combine(IO.Path.GetTempPath, String.Format("AlveNoRun_{0:yyyyMMdd_HHmmss}_{1}.log", Now, Guid.NewGuid.ToString("N").Substring(0, 8)))
        End If
        Me.FileName = fileName
        IO.File.WriteAllText(fileName, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}", Now, Environment.CommandLine) & vbNewLine)
    End Sub

    Public Sub logLine(text As String)
        IO.File.AppendAllText(FileName, String.Format("{0:HH:mm:ss.fff} {1}", Now, text) & vbNewLine)
    End Sub

    ''' <summary>Lines are written at once, so nothing is left to flush.</summary>
    Public Sub close()
    End Sub

    ''' <summary>Opens the log with the program the system has for text files.</summary>
    Public Sub openInEditor()
        Process.Start(New ProcessStartInfo(FileName) With {.UseShellExecute = True})
    End Sub

    ''' <summary>A new mail to the support address of the user file's headers, the log as its body.</summary>
    Public Sub mail()
        Dim address As String = ""
        For Each word As String In Split(Join(New c_wmUser().headers, " "), " ")
            If InStr(word, "@") > 0 Then
                address = word
                Exit For
            End If
        Next
        Process.Start(New ProcessStartInfo(String.Format("mailto:{0}?subject={1}&body={2}", address, Uri.EscapeDataString(IO.Path.GetFileName(FileName)),
                                                         Uri.EscapeDataString(IO.File.ReadAllText(FileName)))) With {.UseShellExecute = True})
    End Sub
End Class
