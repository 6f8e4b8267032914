Imports BrivoRa.NET.Indexer

Imports System.IO

Imports System.Web

Namespace API

    Public Class Indexer

        Private licenseEngine As Licensing.LicenseEngine

        ''' <summary>
        ''' Reindexes the site, either directly in debug mode or on a background thread.
        ''' </summary>
        ''' <param name="indexInDebugMode">Specifies whether or not to 
        ''' index in debug mode.</param>
        Public Sub ReIndexSite(ByVal indexInDebugMode As Boolean, dataFolderLocation As String, urlToBeginIndexingAt As String)

            ' Checked before any configuration is changed, so a live lock throws
            ' IndexInProgressException and leaves the settings untouched.
            CheckIfRunning(dataFolderLocation)

            CheckContext()

            CheckLicense()

            'Set the below values directly in the configuration class
            ' to avoid hitting the web config on every page load

            Configuration.Current.ApiDataFolderLocation = dataFolderLocation

            ' These settings are on the shared Configuration.Current, so they apply
            ' application-wide, not just to this call.
            Configuration.Current.ApiRun = True

            Configuration.Current.ApiUrlToBeginIndexingAt = urlToBeginIndexingAt

            Configuration.Current.ServerDomainToIndex = urlToBeginIndexingAt

            If indexInDebugMode Then

                Configuration.Current.Debug = True

                ' Debug mode indexes synchronously on the request thread.
                Engine.RunWithRequestConfiguration(HttpContext.Current)

            Else

                Dim pageThread As Threading.Thread = SearchIndexerThread.CreateThread(AddressOf Engine.RunWithRequestConfiguration, HttpContext.Current)

                pageThread.Start()

                ' The calling request is held for 2 seconds after the background indexer starts.
                System.Threading.Thread.Sleep(2000)

            End If

        End Sub

        Public Sub RequestReIndex(logEachPoll As Boolean)

            ' Automatic indexing is switched off before the licence check, so it stays off even
            ' when the check throws.
            Configuration.Current.IndexAutomatically = False

            Dim engine As New Licensing.LicenseEngine()

            engine.Initialise()

            ' Only the two enterprise levels may request a reindex.
            Dim isEnterprise As Boolean = (Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseServer OrElse
                Configuration.Current.License_LicenseLevel = Licensing.LicenseLevel.EnterpriseUrl)

            If Not isEnterprise Then Throw New Exception(Lang.Errors_ApiEnt)

            Dim scheduleController As New ScheduleController()

            scheduleController.Run(logEachPoll)

        End Sub

        Private Sub CheckIfRunning(dataFolderLocation As String)
            ' Plain concatenation, so any path separator must come from dataFolderLocation or the
            ' lock name.
            Dim lockTextFileName As String = dataFolderLocation & Lang.Indexer_Lock

            If File.Exists(lockTextFileName) Then

                ' 240 minutes since the lock file was last written counts as stale.
                If File.GetLastWriteTime(lockTextFileName).AddMinutes(240D) < DateTime.Now Then

                    ' over four hours have gone by since last logged progress.

                    Try

                        ' I tried just overwriting the file, when it's logged again and this never needed
                        ' deleting but it was messy with writing to a firstly substantially larger
                        ' file in normal circumstances then you're trying to make smaller.

                        File.Delete(lockTextFileName)

                    Catch

                        ' permissions error - leave the lock file in place.

                    End Try

                    ' Returns even if the delete failed, so indexing proceeds with the old
                    ' lock file still present.
                    Return

                End If

                ' A lock file written within the last 4 hours blocks the run.
                Throw New IndexInProgressException()

            End If

        End Sub

        ''' <summary>Check that there is an HttpContext to bind against.</summary>
        Private Sub CheckContext()

            ' We must have an HttpContext to bind against.
            If HttpContext.Current Is Nothing Then _
                Throw New Exception(Lang.Errors_NeedsHttpContext)

        End Sub

        Private Sub CheckLicense()

            '' Need to be able to ascertain the license level before
            '' deciding what the index call is going to do.

            licenseEngine = New Licensing.LicenseEngine()

            licenseEngine.Initialise()

            ' Only LicenseLevel.None is rejected here.
            If licenseEngine.LicenseLevel = Licensing.LicenseLevel.None Then

                Throw New Exception(Lang.Errors_NoLicense)

            End If

        End Sub

    End Class

End Namespace
