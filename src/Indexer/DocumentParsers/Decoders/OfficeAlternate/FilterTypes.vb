Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices

Namespace Indexer.DocumentParsers.Decoders.OfficeAlternate

    ''' <summary> ''' Enumeration capturing the Property Identifier 
    ''' ''' <para>Some common property identifiers used to identify specific properties from 
    ''' ''' the standard Property Sets.</para> 
    ''' ''' </summary>
    Friend Enum PROPID
        ''' <summary>
        ''' Minus one sits outside the non-negative IDs below and marks an unknown property.
        ''' </summary>
        PID_UNKNOWN = -1
        ''' <summary>
        ''' IDs 0 and 1 are reserved for the dictionary and the code page. The document summary
        ''' properties start at 2.
        ''' </summary>
        PID_DICTIONARY = 0
        ' Code page identifier For strings in the property-set stream.
        PID_CODEPAGE = 1
        PID_TITLE = &H2
        PID_SUBJECT = &H3
        PID_AUTHOR = &H4
        PID_KEYWORDS = &H5
        PID_COMMENTS = &H6
        PID_TEMPLATE = &H7
        PID_LASTAUTHOR = &H8
        PID_REVNUMBER = &H9
        PID_EDITTIME = &HA
        PID_LASTPRINTED = &HB
        PID_CREATE_DTM = &HC
        PID_LASTSAVE_DTM = &HD
        PID_PAGECOUNT = &HE
        PID_WORDCOUNT = &HF
        PID_CHARCOUNT = &H10
        PID_THUMBNAIL = &H11
        PID_APPNAME = &H12
        PID_SECURITY = &H13
    End Enum

    ''' <summary> ''' Identifies what kind of chunk we are proccessing. ''' 
    '''<para>The ''' \0 to ''' \37 range is reserved to enable ''' deliberately introduced 
    '''element tags to be passed to the IFilters ''' </para> 
    ''' </summary>
    Friend Enum CHUNKSTATE
        ''' <summary>
        ''' Bit values that may be combined in STAT_CHUNK flags.
        ''' </summary>
        CHUNK_TEXT = &H1
        CHUNK_VALUE = &H2
        CHUNK_FILTER_OWNED_VALUE = &H4
    End Enum

    ''' <summary> 
    ''' ''' Identifies how the end of chunk is detected.''' 
    ''' <para>For example, CHUNK_EOS for end of sentence</para> ''' 
    ''' </summary>
    Friend Enum CHUNK_BREAKTYPE
        ''' <summary>
        ''' Implicit values 0 to 4; the marshalled number depends on this order.
        ''' </summary>
        CHUNK_NO_BREAK
        CHUNK_EOW
        CHUNK_EOS
        CHUNK_EOP
        CHUNK_EOC
    End Enum


    ''' <summary> 
    ''' Determines if the Property is written in LPWSTR or PROPID 
    ''' </summary> 
    <StructLayout(LayoutKind.Explicit)> _
    Friend Structure PROPSPEC
        ''' <summary>
        ''' ulKind decides which of the two overlapping fields at offset 4 holds the property.
        ''' </summary>
        <FieldOffset(0)> _
        Public ulKind As PROPSPECKIND
        <FieldOffset(4)> _
        Public propid As System.UInt32
        ''' <summary>
        ''' Shares storage with propid; it is meaningful only when ulKind is PRSPEC_LPWSTR.
        ''' </summary>
        <FieldOffset(4)> _
        Public lpwstr As IntPtr
    End Structure

    ''' <summary>
    ''' These numbers select the propid or string form of PROPSPEC, so they must stay 0 and 1.
    ''' </summary>
    Friend Enum PROPSPECKIND
        PRSPEC_LPWSTR = 0
        PRSPEC_PROPID = 1
    End Enum

    ''' <summary>
    ''' Structures default to sequential layout, so the fields marshal in declaration order.
    ''' </summary>
    Friend Structure FULLPROPSPEC
        Public guidPropSet As Guid
        Public psProperty As PROPSPEC
    End Structure

    ''' <summary>
    ''' Bit flags combined with Or. Unlike the other enums here, it is Public and Integer-based.
    ''' </summary>
    <Flags()> _
     Public Enum IFILTER_INIT
        ' Paragraph breaks and Hard Returns are filtered into the text chunks.
        ' Set if we need the filter to canonicalize the different paragraph
        ' breaks into a consistent character
        IFILTER_INIT_CANON_PARAGRAPHS = &H1
        ' Do not worry about this flag, this has not been implemented.
        IFILTER_INIT_HARD_LINE_BREAKS = &H2
        IFILTER_INIT_CANON_HYPHENS = &H4
        IFILTER_INIT_CANON_SPACES = &H8
        ' Return text that is in its own property sets to occur first
        ' (based out of the property set's PID ordering). After returning
        ' all the text chunks in that property set, the filter shoud then
        ' return chunks from the property set's values.
        ' Also, return the value as IFilter-owned with
        ' the adjacent text chunk in the given property set.
        ' Here we release the onus on the IFilter to return the property
        ' set values sorted based on their associated properties (PID ordering).
        IFILTER_INIT_APPLY_INDEX_ATTRIBUTES = &H10
        ''' <summary>
        ''' &amp;H100 breaks the ascending sequence; the values are fixed numbers, not positions.
        ''' </summary>
        IFILTER_INIT_APPLY_CRAWL_ATTRIBUTES = &H100
        IFILTER_INIT_APPLY_OTHER_ATTRIBUTES = &H20
        ' A simple mode of operation (from the filter's perspective).
        ' Here the filter can safely ignore output parameters such as 
        ' cwcStartSource And cwcLenSource in the STAT_CHUNK.
        IFILTER_INIT_INDEXING_ONLY = &H40
        IFILTER_INIT_SEARCH_LINKS = &H80
        IFILTER_INIT_FILTER_OWNED_VALUE_OK = &H200
    End Enum

End Namespace
