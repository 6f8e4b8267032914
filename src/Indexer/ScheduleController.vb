' Decides from the repository's IndexStatus whether to rebuild the search index, then runs the
' Engine. In debug mode or outside a web request it runs synchronously; otherwise it runs on a new
' thread that is handed the current HttpContext. Start and end messages go to the console and,
' under unrestricted trust, to the Application event log. Any exception is emailed and then
' rethrown to the caller.
Imports System.Threading
Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace Indexer

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The ScheduleController class handles the updating of the index.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Class ScheduleController

#Region " Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' 	The indexer method schedules the building of the index file.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Friend Sub Run(ByVal forceIfPossible As Boolean)
            Try
                Dim repository As New Data.Repository()
                ' A rebuild starts when a reindex is required or no index exists. forceIfPossible
                ' forces one only when the status is Okay, so it never starts a second run while
                ' one is in progress. Any other status does nothing and logs nothing.
                If (repository.IndexStatus = Data.IndexStatus.RequiresReindex) OrElse _
                   (repository.IndexStatus = Data.IndexStatus.IndexDoesntExist) OrElse _
                   ((forceIfPossible) AndAlso (repository.IndexStatus = Data.IndexStatus.Okay)) Then
                    LogEvent(Constants.StartIndexing, EventLogEntryType.Information)
                    If Configuration.Current.Debug OrElse HttpContext.Current Is Nothing Then
                        ' skip RunWithRequestConfiguration for debug/consoleapp use
                        Dim indexer As New Engine
                        indexer.Run()
                    Else
                        ' The worker thread receives the request's HttpContext because
                        ' HttpContext.Current is not set on newly started threads.
                        Dim thread As Threading.Thread = _
                            SearchIndexerThread.CreateThread(AddressOf Engine.RunWithRequestConfiguration, HttpContext.Current)
                        thread.Start()
                        ' Run returns after this pause without waiting for the thread, so on this
                        ' path the end event below marks only that indexing was started.
                        System.Threading.Thread.Sleep(2000)
                    End If
                    LogEvent(Constants.EndIndexing, EventLogEntryType.SuccessAudit)
                ElseIf repository.IndexStatus = Data.IndexStatus.ReindexInProgress Then
                    LogMessage(Constants.IndexAlreadyRunning)
                    Exit Sub
                End If
            Catch ex As Exception
                Misc.Tools.SendExceptionEmail(ex)
                Misc.Tools.GetCurrentTrustLevel()
                ' A bare Throw keeps the original stack trace.
                Throw
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' writes a string to console, fails silently in WebApps
        ''' </summary>
        ''' <param name="Message"></param>
        ''' -----------------------------------------------------------------------------
        Private Shared Sub LogMessage(ByVal Message As String)
            ' Console failures are swallowed, so logging never interrupts the caller.
            Try
                Console.WriteLine(Message)
            Catch
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Writes to the event log
        ''' </summary>
        ''' <param name="Message"></param>
        ''' -----------------------------------------------------------------------------
        Private Shared Sub LogEvent(ByVal Message As String, ByVal EventType As System.Diagnostics.EventLogEntryType)
            Try
                Console.WriteLine(Message)
                ' The event log is written only under unrestricted trust; any failure there, such
                ' as being unable to use the fixed source name, is swallowed.
                If Misc.Tools.GetCurrentTrustLevel = AspNetHostingPermissionLevel.Unrestricted Then
                    Using logger As New System.Diagnostics.EventLog("Application")
                        logger.Source = "BrivoRa.NET"
                        logger.WriteEntry(System.Diagnostics.Process.GetCurrentProcess.ProcessName & " - " & Message, EventType)
                    End Using
                End If
            Catch
            End Try
        End Sub

#End Region

    End Class

End Namespace
