Imports System.Runtime.InteropServices
Imports System.Text


Namespace Indexer.DocumentParsers.Decoders.Office
    ''' <summary>
    ''' Members are numbered 0 to 4 in declaration order and marshalled as U4, so this order must
    ''' not change.
    ''' </summary>
    Friend Enum CHUNK_BREAKTYPE
        CHUNK_NO_BREAK
        CHUNK_EOW
        CHUNK_EOS
        CHUNK_EOP
        CHUNK_EOC
    End Enum

    <Flags()> _
    Friend Enum CHUNKSTATE
        CHUNK_TEXT = &H1
        CHUNK_VALUE = &H2
        ' This chunk was issued to the filter as an owned value.
        'Filters will see this only if the IFILTER_FLAGS_OWNED_VALUE was
        'passed on startup
        CHUNK_FILTER_OWNED_VALUE = &H4
    End Enum

    ''' <summary>
    ''' Backed by UInteger to match the unsigned flag word passed to Init. Members combine with Or.
    ''' APPLY_CRAWL_ATTRIBUTES is &amp;H100 although it is listed before &amp;H20, so keep each
    ''' value as given.
    ''' </summary>
    <Flags()> _
    Friend Enum IFILTER_INIT As UInteger
        NONE = &H0
        CANON_PARAGRAPHS = &H1
        HARD_LINE_BREAKS = &H2
        CANON_HYPHENS = &H4
        CANON_SPACES = &H8
        APPLY_INDEX_ATTRIBUTES = &H10
        APPLY_CRAWL_ATTRIBUTES = &H100
        APPLY_OTHER_ATTRIBUTES = &H20
        INDEXING_ONLY = &H40
        SEARCH_LINKS = &H80
        FILTER_OWNED_VALUE_OK = &H200
    End Enum

    ''' <summary>
    ''' Sequential layout sends fields in declaration order, so reordering or resizing a field
    ''' breaks marshalling.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
     Structure FILTERREGION
        Dim idChunk As UInteger
        Dim cwcStart As UInteger
        Dim cwcExtent As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
     Structure PROPSPEC
        Dim ulKind As UInteger
        Dim propid As UInteger
        Dim lpwstr As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
     Structure FULLPROPSPEC
        Dim guidPropSet As Guid
        Dim psProperty As PROPSPEC
    End Structure
    
    ''' <summary>
    ''' GetChunk fills this structure, so field order and sizes must match the native chunk
    ''' description.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
     Structure STAT_CHUNK
        Dim idChunk As UInteger
        ' Specifies the break at the end of a chunk. 
        <MarshalAs(UnmanagedType.U4)> _
         Dim breakType As CHUNK_BREAKTYPE
        ' Flags indicating how to interpret the and . 
        <MarshalAs(UnmanagedType.U4)> _
         Dim flags As CHUNKSTATE
        ' The locale info for the text in this chunk. 
        Dim locale As UInteger
        ' The description of how this chunk relates to other chunk. Could be a property or 
        ' the relationship would be dynamically determined by the IFilter based on the text. 
        <MarshalAs(UnmanagedType.Struct)> _
         Dim attribute As FULLPROPSPEC
        ' if !=0 then the Chunk came from some source not explicit in the document
        ' (for example, CLSID, URL, embedded/linked object). It depends on the particular implementation
        ' of the filter what goes in the idChunkSource. 
        ' EffectiveChunkSource = FoldChunkIdentifier(idChunk, idChunkSource)
        Dim idChunkSource As UInteger
        ' Position in source. For text, where in the property was the beginning of this chunk.
        ' For pages, slides, etc, the offset of the page in the property
        Dim cwcStartSource As UInteger
        ' For text, the length of the source . For pages, always 1
        Dim cwcLenSource As UInteger
    End Structure

    ''' <summary>
    ''' The GUID is the IFilter interface ID. Methods are bound by position in the IUnknown vtable,
    ''' so their order must not change.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("89BCB740-6119-101A-BCB7-00DD010655AF")> _
     Interface IFilter

        ''' <summary>
        ''' Without PreserveSig, a failing HRESULT from Init is raised as a COMException.
        ''' </summary>
        Sub Init(<MarshalAs(UnmanagedType.U4)> ByVal grfFlags As IFILTER_INIT, ByVal cAttributes As UInteger, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> ByVal aAttributes As FULLPROPSPEC(), ByRef pdwFlags As UInteger)

        ''' <summary>
        ''' PreserveSig returns the HRESULT, so end-of-chunk and no-more-text codes reach the caller
        ''' as values, not exceptions.
        ''' </summary>
        <PreserveSig()> _
        Function GetChunk(<Out()> ByRef pStat As STAT_CHUNK) As Integer
        ''' <summary>
        ''' pcwcBuffer goes in as the buffer capacity in characters and comes back as the count
        ''' written. The StringBuilder capacity must be at least that size.
        ''' </summary>
        <PreserveSig()> _
        Function GetText(ByRef pcwcBuffer As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByVal buffer As StringBuilder) As Integer

        Sub GetValue(ByRef ppPropValue As UIntPtr)

        Sub BindRegion(<MarshalAs(UnmanagedType.Struct)> ByVal origPos As FILTERREGION, ByRef riid As Guid, ByRef ppunk As UIntPtr)

    End Interface
End Namespace
