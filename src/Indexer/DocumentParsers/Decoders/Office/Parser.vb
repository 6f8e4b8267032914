' Pulls plain text out of a file through the Windows IFilter interface, which LoadIFilter gets
' from query.dll. Load returns the filter for a path, or Nothing when the native call reports a
' nonzero result. IsParseable only uses Load as a test and releases the object at once. Parse
' initialises the filter, walks its chunks and appends the text of each text chunk. Each COM
' object obtained is released with Marshal.ReleaseComObject; in Parse this happens in the Finally
' block.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Indexer.DocumentParsers.Decoders.Office

    Class Parser

        <DllImport("query.dll", CharSet:=CharSet.Unicode)> _
        Private Shared Function LoadIFilter(ByVal pwcsPath As String, ByRef pUnkOuter As IUnknown, ByRef ppIUnk As IFilter) As Integer
        End Function

        Friend Shared Function IsParseable(ByVal filename As String) As Boolean
            Dim objIFilter As IFilter = Load(filename)
            If objIFilter IsNot Nothing Then Marshal.ReleaseComObject(objIFilter)
            Return (objIFilter IsNot Nothing)
        End Function

        Friend Shared Function Parse(ByVal filename As String) As String

            Dim objIFilter As IFilter = Nothing
            Try

                Dim objResults As New StringBuilder

                objIFilter = Load(filename)

                Dim objStatChunk As New STAT_CHUNK
                Dim hr As Integer
                Dim initFlags As UInt32 = 0

                ' Init runs before the first GetChunk. The outer loop keeps asking for chunks
                ' while GetChunk returns zero, so any nonzero code ends the walk.
                objIFilter.Init(IFILTER_INIT.NONE, 0, Nothing, initFlags)
                hr = objIFilter.GetChunk(objStatChunk)
                Do While hr = 0
                    If objStatChunk.flags = CHUNKSTATE.CHUNK_TEXT Then
                        Dim bufferSize As UInt32 = 60000
                        Dim textResult As Integer = 0
                        ' The text of one chunk can take several GetText calls; this loop repeats
                        ' while the result is zero or the code noted beside it.
                        Do While textResult = &H41709 OrElse textResult = 0 ' FILTER_S_LAST_TEXT
                            ' bufferSize is reset on each pass because its value after GetText is
                            ' the count of characters copied from objBuff. For example, a call
                            ' that leaves it at 1200 appends characters 0 to 1199.
                            bufferSize = 60000
                            Dim objBuff As New StringBuilder(CType(bufferSize, Integer))
                            textResult = objIFilter.GetText(bufferSize, objBuff)
                            If bufferSize > 0 Then
                                If objBuff.Length > 0 Then
                                    Dim textChunk As String = objBuff.ToString(0, CType(bufferSize, Integer))
                                    objResults.Append(textChunk)
                                End If
                            End If
                        Loop
                    End If
                    hr = objIFilter.GetChunk(objStatChunk)
                Loop

                Return objResults.ToString

            Finally
                If Not objIFilter Is Nothing Then
                    Marshal.ReleaseComObject(objIFilter)
                End If
            End Try

        End Function

        Private Shared Function Load(ByVal filename As String) As IFilter

            Dim unk As IUnknown = Nothing
            Dim f As IFilter = Nothing
            Dim result As Integer = LoadIFilter(filename, unk, f)
            If result <> 0 Then
                Return Nothing
            Else
                Return f
            End If

        End Function

        ''' <summary>
        ''' Gives LoadIFilter a type for its outer-unknown argument; Load always passes Nothing
        ''' through it.
        ''' </summary>
        <ComImport(), _
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
        Guid("00000000-0000-0000-C000-000000000046")> _
        Private Interface IUnknown

            <PreserveSig()> _
            Function QueryInterface( _
                ByRef riid As Guid, _
                <Out()> _
                ByRef pVoid As IntPtr) _
                 As IntPtr

            <PreserveSig()> _
            Function AddRef() As IntPtr

            <PreserveSig()> _
            Function Release() As IntPtr

        End Interface

    End Class

End Namespace
