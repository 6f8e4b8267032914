Namespace Indexer
Class SearchIndexerThread
    Public Delegate Sub Start(ByVal argument As Object)

    Public Shared Function CreateThread(ByVal start As Start, ByVal arg As Object) As System.Threading.Thread
        Try
            ' ThreadStart takes no argument, so the routine and its argument travel on this
            ' object.
            ' The new thread has no request to read the site's address and paths from: they are
            ' read into the configuration now, so that its clone on the thread carries them.
            Configuration.Current.ServerName = Configuration.Current.ServerName
            Configuration.Current.ServerDomainToIndex = Configuration.Current.ServerDomainToIndex
            Configuration.Current.ServerPathTranslated = Configuration.Current.ServerPathTranslated
            Dim queueStart As New QueueStart()
            queueStart.argument = arg
            queueStart.start = start
            ' The thread is returned unstarted; the caller must call Start.
            Return New Threading.Thread(AddressOf queueStart.work)
        Catch exp As Exception
            Debugging.Debugger.Write("CreateThread " & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source)
            Return Nothing
        End Try
    End Function

    Private Class QueueStart
        Public argument As Object
        Public start As Start

        Public Sub work()
            ' Errors are logged here rather than left unhandled on the worker thread.
            Try
                start(argument)
            Catch exp As Exception
                Debugging.Debugger.Write("QueueStart " & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source)
            End Try
        End Sub
    End Class
End Class
End Namespace
