Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices


Namespace Indexer.DocumentParsers.Decoders.OfficeAlternate

    ''' <summary>
    ''' Integer fields are the same size as the unsigned native fields, so the layout holds. The
    ''' enum and FULLPROPSPEC types come from the OfficeAlternate namespace.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
     Friend Structure STAT_CHUNK
        Dim idChunk As Integer
        ' Specifies the break at the end of a chunk. 
        <MarshalAs(UnmanagedType.U4)> _
         Dim breakType As CHUNK_BREAKTYPE

        <MarshalAs(UnmanagedType.U4)> _
         Dim flags As CHUNKSTATE

        ' The locale info for the text in this chunk. 
        Dim locale As Integer

        ''' <summary>
        ''' This FULLPROPSPEC carries the explicit-layout PROPSPEC with its overlapping fields.
        ''' </summary>
        Dim attribute As FULLPROPSPEC

        Dim idChunkSource As Integer

        ' Position in source. 
        'For text, where in the property was the beginning of this chunk. 
        ' For pages, slides, etc, the offset of the page in the property 
        Dim cwcStartSource As Integer

        ' For text, the length of the source . For pages, always 1 
        Dim cwcLenSource As Integer
    End Structure

End Namespace
