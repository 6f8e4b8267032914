Namespace My.Resources

    ''' <summary>
    ''' The project's string resources: table names, column flags and the crawler's debug lines.
    ''' </summary>
    Friend Module Resources

        ' Tables of the index data set
        Friend Const Table_Index As String = collectionNames.Index
        ''' <summary>
        ''' Bound to collectionNames.Configuration rather than to a literal. Because this is a
        ''' Const, that member must itself be a constant, and each use takes its value at compile
        ''' time.
        ''' </summary>
        Friend Const Table_Global As String = collectionNames.Configuration
        ''' <summary>
        ''' Set from searchConstants.Area, so this table name always matches that constant.
        ''' </summary>
        Friend Const Table_Areas As String = searchConstants.Area

        ' Column flags
        Friend Const CoreIndexer As String = "CoreIndexer"
        ''' <summary>
        ''' The leading underscore lets this text be joined directly onto another name without a
        ''' separator.
        ''' </summary>
        Friend Const IndexerLegacySuffix As String = "_Legacy"
        Friend Const IndexerLegacyDirect As String = "IndexerLegacyDirect"
        Friend Const IndexerLegacyIndirect As String = "IndexerLegacyIndirect"
        ''' <summary>
        ''' Each column-flag constant's value equals its own name, so the text stored or compared is
        ''' exactly what the code refers to.
        ''' </summary>
        Friend Const SiteSearchRemoveCol As String = "SiteSearchRemoveCol"

        ' Texts stored in the index
        Friend Const String_ErrorRetrieving As String = "Error retrieving the page: "
        ''' <summary>
        ''' Unlike the debug lines below, this is a complete sentence and needs no value joined to
        ''' it.
        ''' </summary>
        Friend Const DebugStreamReadError As String = "The document could not be read."

        ' Debug lines
        Friend Const Debug_RunningInDllMode As String = "Running from "
        ''' <summary>
        ''' Texts ending in a colon and a space are prefixes: the value is appended straight after
        ''' them.
        ''' </summary>
        Friend Const Debug_LicenseCode As String = "Licence code: "
        Friend Const Debug_LicenseLevel As String = "Licence level: "
        Friend Const Debug_SavingToDB As String = "Saving the index"
        Friend Const Debug_Exception As String = "Exception: "
        ''' <summary>
        ''' Starts and ends with a space, so it sits between two values, such as a message and where
        ''' it happened. Debug_Exception_Source is used the same way.
        ''' </summary>
        Friend Const Debug_Exception_At As String = " at "
        Friend Const Debug_Exception_Source As String = " source "
        Friend Const Debug_Exiting As String = "Indexer finished"
        Friend Const Debug_IterateUrlsFromDB As String = "Crawling the queued addresses"
        Friend Const Debug_AttemptToIndex As String = "Indexing "
        Friend Const Debug_FirstRequestFailed As String = "HEAD request failed: "
        ''' <summary>
        ''' The leading space means this follows an earlier message, with the address appended after
        ''' it.
        ''' </summary>
        Friend Const Debug_SkippingDueToError As String = " for "
        Friend Const Debug_Exception_HEADAbortMethod As String = "HEAD abort failed: "
        Friend Const Debug_Exception_RESPClose As String = "Closing the response failed: "
        Friend Const Debug_SecondRequestFailed As String = "GET request failed: "
        ''' <summary>
        ''' Has the same text as Debug_RedirURLHostFound. The two differ only in what follows the
        ''' first address: DebugRedirectUrlAlreadyInProjectEnd here, and Debug_RedirURLHostFoundThen
        ''' with a second address there.
        ''' </summary>
        Friend Const DebugRedirectUrlAlreadyInProject As String = "Redirect from "
        Friend Const DebugRedirectUrlAlreadyInProjectEnd As String = " is already queued"
        Friend Const Debug_RedirURLHostNotFound As String = "Redirect host not indexed: "
        ''' <summary>
        ''' Starts with a comma, so it closes a line that has already named the host.
        ''' </summary>
        Friend Const Debug_SkippingURLCrawling As String = ", skipping"
        Friend Const Debug_RedirURLHostFound As String = "Redirect from "
        ''' <summary>
        ''' Placed between the two addresses of a followed redirect.
        ''' </summary>
        Friend Const Debug_RedirURLHostFoundThen As String = " to "
        Friend Const Debug_URLCount As String = "Pages counted: "
        Friend Const Debug_IsDLL_FileFound As String = "Legacy indexing file "
        Friend Const EngineExceptionWhenParsingFiles As String = "Legacy indexing failed on a file: "
        Friend Const Debug_RobotsFound As String = "Reading "
        Friend Const Debug_RobotsDisallowedPattern As String = "robots.txt disallows "
        Friend Const Debug_AddingStemming As String = "Adding stemmed columns"
        Friend Const Debug_StemmingException As String = "Stemming failed: "
        Friend Const Debug_StemmingExceptionEnd As String = ""
        Friend Const Debug_StemmingComplete As String = "Stemming complete"
        Friend Const Debug_PopulatingURIFields As String = "Filling the address fields"
        ''' <summary>
        ''' Ends with ": ", so the address that could not be shortened is appended after it.
        ''' </summary>
        Friend Const Debug_UniqueURI As String = "Address could not be shortened: "
        Friend Const Debug_RemovingNonIndexDocRows As String = "Removing rows that are not indexed"
        Friend Const Debug_DeletingNonIndexDocRows As String = "Removing "
        Friend Const Debug_DeletingNonIndexToDBRows As String = "Removing excluded page "
        Friend Const Debug_NotIndexingContentType As String = "Not indexing content type "
        ''' <summary>
        ''' A complete line with nothing appended; the document's address is not part of it.
        ''' </summary>
        Friend Const PdfVersion5CannotBeProcessed As String = "PDF version not supported, using the inbuilt reader"
        Friend Const Debug_InaccessibleFile As String = "Document could not be read: "
        Friend Const Debug_SiteSearchConfigFieldAuthCookie As String = "Sending the AUTH_COOKIE header"
        ''' <summary>
        ''' The address that was added goes after this prefix.
        ''' </summary>
        Friend Const Debug_URL_Added As String = "Queued "

    End Module

End Namespace
