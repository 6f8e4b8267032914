' Stand-in for the PDFBox library (org.pdfbox.*), which cannot be had here. It holds only the
' members that Indexer/DocumentParsers/PDF.vb calls and hands the reading of the PDF to PdfPig.

Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor

Namespace org.pdfbox.pdmodel

    ''' <summary>A loaded PDF document.</summary>
    Public Class PDDocument
        Friend Document As PdfDocument
        Friend Path As String

        Public Shared Function load(ByVal fileName As String) As PDDocument
            Dim result As New PDDocument()
            result.Path = fileName
            result.Document = PdfDocument.Open(fileName)
            Return result
        End Function

        Public Function isEncrypted() As Boolean
            Return Document.IsEncrypted
        End Function

        Public Function getDocumentInformation() As PDDocumentInformation
            Return New PDDocumentInformation(Document.Information.Title)
        End Function

        Public Sub close()
            If Document IsNot Nothing Then Document.Dispose()
        End Sub
    End Class

    Public Class PDDocumentInformation
        Private ReadOnly title As String

        Friend Sub New(ByVal title As String)
            Me.title = title
        End Sub

        Public Function getTitle() As String
            Return title
        End Function
    End Class

End Namespace

Namespace org.pdfbox.encryption

    ''' <summary>Opens an encrypted document again with the given password.</summary>
    Public Class DocumentEncryption
        Private ReadOnly document As pdmodel.PDDocument

        Public Sub New(ByVal document As pdmodel.PDDocument)
            Me.document = document
        End Sub

        Public Sub decryptDocument(ByVal password As String)
            Dim options As New ParsingOptions()
            options.Password = password
            document.Document.Dispose()
            document.Document = PdfDocument.Open(document.Path, options)
        End Sub
    End Class

End Namespace

Namespace org.pdfbox.util

    ''' <summary>The text of every page, in reading order, a line to each line of text.</summary>
    Public Class PDFTextStripper
        Public Function getText(ByVal document As pdmodel.PDDocument) As String
            Dim text As New System.Text.StringBuilder()
            For Each page As Content.Page In document.Document.GetPages()
                For Each line As String In ContentOrderTextExtractor.GetText(page).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    text.Append(line.TrimEnd(ControlChars.Cr)).Append(ControlChars.CrLf)
                Next
            Next
            Return text.ToString()
        End Function
    End Class

End Namespace
