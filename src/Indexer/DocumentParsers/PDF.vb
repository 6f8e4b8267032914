' Extracts plain text, and the document title when one can be read, from PDF bytes. It writes the
' bytes to a fixed-name file in tempFolderPath, loads that file with PDFBox, decrypts it with an
' empty owner password if it is encrypted, and strips the text. Any failure returns an empty
' string, and the temp file is then deleted with errors ignored.
#Region " Imports "

Imports System.IO
Imports org.pdfbox.pdmodel
Imports org.pdfbox.util

#End Region

Namespace Indexer.DocumentParsers

    Friend Class PDF

#Region " Methods "

        Friend Function ExtractText(ByVal pdfData() As Byte, ByVal tempFolderPath As String, ByVal documentType As DocumentTypes, ByRef extractedTitle As String) As String
            Dim tempFile As String = tempFolderPath & _
              Constants.PathSep & Constants.PdfTempFileName
            ' The Using block closes the file before PDDocument.load opens it.
            Using writer As BinaryWriter = New  _
              BinaryWriter(File.Open(tempFile, FileMode.Create))
                writer.Write(pdfData)
            End Using
            Dim PDFContents As String = ""
            Try
                Dim pdfDoc As PDDocument = Nothing
                Try
                    pdfDoc = PDDocument.load(tempFile)
                    'If the PDF File is encrypted, you must decrypt the document. 
                    If pdfDoc.isEncrypted Then
                        Dim decryptor As New org.pdfbox.encryption.DocumentEncryption(pdfDoc)
                        decryptor.decryptDocument(Constants.EmptyString) 'Decrypt with Owner password
                    End If
                    Dim stripper As New PDFTextStripper
                    PDFContents = stripper.getText(pdfDoc)
                    Try
                        ' A failure reading the title is ignored, so the text already extracted is
                        ' kept and extractedTitle keeps its incoming value.
                        extractedTitle = pdfDoc.getDocumentInformation.getTitle
                    Catch
                    End Try
                Finally
                    ' Closing in Finally releases the document even when decryption or stripping
                    ' throws.
                    If Not (pdfDoc Is Nothing) Then pdfDoc.close()
                End Try
            Catch
            End Try
            Try
                File.Delete(tempFile)
            Catch
            End Try
            Return PDFContents
        End Function

#End Region

    End Class

End Namespace
