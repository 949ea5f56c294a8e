' Stand-in for the site's HTML-to-PDF renderer (Libraries.PDF): the layout members genPDF sets,
' handed to Debian's wkhtmltopdf, which renders the document.
Namespace Libraries

    Public Class PDF

        Public Class LayoutParts
            Public ReadOnly Property CSS As New Part
            Public ReadOnly Property Header As New Part
            Public ReadOnly Property Footer As New Part
            Public ReadOnly Property Content As New Part
        End Class

        Public Class Part
            Public Property Content As String = ""
            Public Property Show As Boolean
            Public Property ShowOnEveryPage As Boolean
            Public Property Height As Integer
            Public Property AddBlankPageForDuplex As Boolean
        End Class

        Public Shared ReadOnly Property Layout As New LayoutParts

        ''' <summary>The CSS, the header when shown and the content as one PDF.</summary>
        Public Shared Function PrintPDF() As Byte()
            Dim html As String = String.Format("<html><head><meta charset=""utf-8""><style>{0}</style></head><body>{1}{2}</body></html>",
                                               Layout.CSS.Content, If(Layout.Header.Show, Layout.Header.Content, ""), Layout.Content.Content)
            Dim info As New Diagnostics.ProcessStartInfo("wkhtmltopdf", "--quiet - -") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            info.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
            Using proc = Diagnostics.Process.Start(info), pdf As New IO.MemoryStream
                Dim output = proc.StandardOutput.BaseStream.CopyToAsync(pdf)
                Dim input() As Byte = Text.Encoding.UTF8.GetBytes(html)
                proc.StandardInput.BaseStream.Write(input, 0, input.Length)
                proc.StandardInput.Close()
                output.Wait()
                proc.WaitForExit()
                Return pdf.ToArray
            End Using
        End Function

    End Class

End Namespace
