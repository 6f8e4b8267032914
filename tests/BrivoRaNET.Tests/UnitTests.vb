Imports System.IO
Imports System.IO.Compression
Imports BrivoRa.NET.Indexer.DocumentParsers
Imports BrivoRa.NET.Indexer.DocumentParsers.Decoders.PDF

''' <summary>The parts that run without a web host.</summary>
Public Class UnitTests

    <Fact>
    Public Sub StemmerGivesOneStemForTheFormsOfAWord()
        Dim stemmer As New Misc.StemmingEngine.PorterStemmer()
        For Each word As String In {"connected", "connecting", "connection", "connections"}
            Assert.Equal("connect", stemmer.stemTerm(word))
        Next
        ' Longer forms lose more than a suffix: "generalization" becomes "gener". A short word
        ' like "sky" is left unchanged.
        Assert.Equal("gener", stemmer.stemTerm("generalization"))
        Assert.Equal("hope", stemmer.stemTerm("hoping"))
        Assert.Equal("sky", stemmer.stemTerm("sky"))
    End Sub

    ''' <summary>
    ''' Builds a zlib stream by hand: two fixed header bytes, raw deflate data, then the Adler-32 of
    ''' the uncompressed input. leaveOpen is True so output stays usable once the deflate stream is
    ''' disposed, and that disposal writes the last block before the trailer.
    ''' </summary>
    Private Shared Function Zlib(ByVal data As Byte(), ByVal level As CompressionLevel) As Byte()
        Dim output As New MemoryStream()
        output.WriteByte(&H78)
        output.WriteByte(&H9C)
        Using deflate As New DeflateStream(output, level, True)
            deflate.Write(data, 0, data.Length)
        End Using
        Dim adler As New DecompressionTools.Checksums.Adler32()
        adler.Reset()
        adler.Update(data)
        Dim value As Long = adler.Value
        ' Writes the checksum high byte first. For example, &H12345678 becomes 12 34 56 78.
        For shift As Integer = 24 To 0 Step -8
            output.WriteByte(CByte((value >> shift) And &HFF))
        Next
        Return output.ToArray()
    End Function

    <Fact>
    Public Sub FlateDecoderInflatesStoredFixedAndDynamicBlocks()
        ' The fixed seed makes the random input the same on every run.
        Dim random As New Random(7)
        Dim words As Byte() = System.Text.Encoding.ASCII.GetBytes(String.Join(" ", Enumerable.Range(0, 20000).Select(Function(i) "word" & (i Mod 97).ToString())))
        ' A VB array bound is the upper index, so this holds 70001 bytes.
        Dim noise(70000) As Byte
        random.NextBytes(noise)
        ' Short text, repetitive text and random bytes are each packed with no compression and
        ' with optimal compression, and each must decode back exactly.
        For Each data As Byte() In {System.Text.Encoding.ASCII.GetBytes("short"), words, noise}
            For Each level As CompressionLevel In {CompressionLevel.NoCompression, CompressionLevel.Optimal}
                Assert.Equal(data, New FlateDecoder().Decode(Zlib(data, level)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub FlateDecoderRejectsABrokenChecksumAndAMissingHeader()
        Dim packed As Byte() = Zlib(System.Text.Encoding.ASCII.GetBytes("checked data"), CompressionLevel.Optimal)
        ' Flipping the low bit of the last trailer byte breaks the checksum, so decoding must
        ' throw.
        packed(packed.Length - 1) = CByte(packed(packed.Length - 1) Xor 1)
        Assert.ThrowsAny(Of Exception)(Function() New FlateDecoder().Decode(packed))
        Assert.ThrowsAny(Of Exception)(Function() New FlateDecoder().Decode(New Byte() {1, 2, 3, 4}))
    End Sub

    <Fact>
    Public Sub Ascii85DecoderDecodesTheLastGroupWithOrWithoutTheEndMarker()
        ' "9jqo^" is one full group of 4 bytes. The trailing "Bla" is a partial group of 3
        ' characters that yields 2 bytes, with or without "~>".
        For Each pair As String() In {New String() {"9jqo^", "Man "}, New String() {"9jqo^Bla~>", "Man is"}, New String() {"9jqo^Bla", "Man is"}}
            Assert.Equal(pair(1), System.Text.Encoding.ASCII.GetString(New ASCII85Decoder().Decode(System.Text.Encoding.ASCII.GetBytes(pair(0)))))
        Next
    End Sub

    <Fact>
    Public Sub RenderRefusesAnUnknownItem()
        ' An unknown item name throws ArgumentException, and its message must name the item.
        Dim ex As ArgumentException = Assert.Throws(Of ArgumentException)(Function() [Interface].Search.Render(New Web.UI.Control(), "nonsense"))
        Assert.Contains("nonsense", ex.Message)
    End Sub

    <Fact>
    Public Sub LicenceGoesToThisMachineOnlyWhateverTheCode()
        ' Configuration.Current is shared state, and the values set here remain after the test.
        Dim config As ConfigurationContainer = Configuration.Current
        config.LicenseCode = "ABCD-1234-EFGH"
        ' With this code, both a foreign host and localhost on port 80 are refused: Initialise
        ' throws, the level is None and the licence is not valid.
        For Each serverName As String In {"www.harbour.example:80", "localhost:80"}
            config.ServerName = serverName
            Assert.Throws(Of Licensing.LicenseException)(Function() New Licensing.LicenseEngine().Initialise())
            Assert.Equal(Licensing.LicenseLevel.None, config.License_LicenseLevel)
            Assert.False(config.License_IsValid)
        Next
    End Sub

    Private Shared Function NewRow() As DataRow
        ' A new row of the index table from the full schema, so ParseTitle writes into the real
        ' columns.
        Return Data.SchemaInitialisers.InitDataSetSchema().Tables(collectionNames.Index).NewRow()
    End Function

    <Fact>
    Public Sub DocumentTitleComesFromMetadataOnlyWhenSwitchedOn()
        Dim text As String = "First line" & vbCrLf & "second line"
        Dim row As DataRow = NewRow()
        ' The last argument turns on the metadata title. When True, the metadata wins. When False,
        ' the title is the first line of the text.
        HtmlTools.ParseTitle(row, text, text.ToLower, Indexer.DocumentTypes.PDF, "Metadata title", True)
        Assert.Equal("Metadata title", row(DataColumnNames.Title))
        row = NewRow()
        HtmlTools.ParseTitle(row, text, text.ToLower, Indexer.DocumentTypes.PDF, "Metadata title", False)
        Assert.Equal("First line", row(DataColumnNames.Title))
    End Sub

    <Fact>
    Public Sub RelativeAndAbsoluteLinksBecomeSitePaths()
        ' Results are relative to the site root with no leading slash. "b.aspx" from /news/a.aspx
        ' becomes news/b.aspx, "../c.aspx" climbs out to c.aspx, and an absolute URL on the same
        ' host but another port becomes d.aspx.
        Assert.Equal("news/b.aspx", HtmlTools.FixUrlFound("/news/a.aspx", "b.aspx", "127.0.0.1", False, False))
        Assert.Equal("c.aspx", HtmlTools.FixUrlFound("/news/a.aspx", "../c.aspx", "127.0.0.1", False, False))
        Assert.Equal("d.aspx", HtmlTools.FixUrlFound("/news/a.aspx", "http://127.0.0.1:8080/d.aspx", "127.0.0.1", False, False))
        Assert.Equal("e.aspx", HtmlTools.FixUrlFound("/a.aspx", "/e.aspx", "127.0.0.1", False, False))
    End Sub

End Class
