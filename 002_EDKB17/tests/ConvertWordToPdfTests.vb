''' <summary>
''' Checks clsVerarbeitung.Convert_word_to_pdf from outside: a sample Word file copied into a fresh
''' temp folder must become a PDF beside it whose text holds the letter's phrases, and a plain text
''' file named .docx must give an empty name, no PDF and a log entry naming the file.
''' </summary>
Public Class ConvertWordToPdfTests

    Private Shared Function PdfText(pdf As String) As String
        ' The "-" output argument makes pdftotext print the text to standard output, which is read
        ' here instead of a file.
        Dim start As New ProcessStartInfo("pdftotext", """" & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(start)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub A_Word_document_becomes_a_PDF_beside_it_with_its_words()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "edkb17tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "Brief.docx"), Path.Combine(folder, "Brief.docx"))

        Dim result As String = New clsVerarbeitung().Convert_word_to_pdf(folder & "\Brief.docx")

        ' Only the file name comes back, not the folder it was written to.
        Assert.Equal("Brief.pdf", result)
        Dim text As String = PdfText(Path.Combine(folder, "Brief.pdf"))
        Assert.Contains("Sehr geehrter Herr Mueller", text)
        Assert.Contains("Freundliche Gruesse", text)
        Assert.Contains("Saldo", text)
    End Sub

    <Fact>
    Public Sub A_file_that_is_no_Word_document_gives_an_empty_name_and_a_log_entry()
        Using env As New TestEnvironment
            File.WriteAllText(Path.Combine(env.TempFolder, "Kaputt.docx"), "kein Word-Dokument")

            Assert.Equal("", New clsVerarbeitung().Convert_word_to_pdf(env.TempFolder & "\Kaputt.docx"))
            Assert.False(File.Exists(Path.Combine(env.TempFolder, "Kaputt.pdf")))
            Assert.Contains("Kaputt.docx", env.LogText())
        End Using
    End Sub

End Class
