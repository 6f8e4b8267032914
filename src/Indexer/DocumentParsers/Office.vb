' Turns raw document bytes into text by writing them to a file in tempFolderPath, passing that
' path to the IFilter-based Parser, and then deleting the file.
Imports System
Imports System.IO

Namespace Indexer.DocumentParsers

    Class Office

        Friend Function ExtractText(ByVal documentData() As Byte, ByVal tempFolderPath As String, ByVal documentType As DocumentTypes, ByVal docIsNextGenOffice As Boolean) As String

            Dim documentFileName As String = "temp" ' This has to be "temp" for the Office IFilter to work. Not sure why.

            ' Excel gives temp.xls, PowerPoint temp.ppt, and any other type stays temp. The flag
            ' then adds x, so a newer-format Excel document becomes temp.xlsx and another type
            ' becomes tempx.
            If documentType = DocumentTypes.Excel Then
                documentFileName = "temp.xls"
            ElseIf documentType = DocumentTypes.PowerPoint Then
                documentFileName = "temp.ppt"
            End If

            If docIsNextGenOffice Then
                documentFileName += "x"
            End If

            Dim documentPath As String = tempFolderPath & IO.Path.DirectorySeparatorChar & documentFileName

            Using fileWriter As New System.IO.BinaryWriter(File.Open(documentPath, FileMode.Create))
                fileWriter.Write(documentData)
            End Using
            ' The delete sits in Finally, so the file is removed whether Parse returns or throws.
            Try
                Return Decoders.Office.Parser.Parse(documentPath)
            Finally
                File.Delete(documentPath)
            End Try

        End Function

    End Class

End Namespace
