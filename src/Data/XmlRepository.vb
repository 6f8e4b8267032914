Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Caching
Imports System.IO
Imports System.Xml

Namespace Data
	''' <summary>
	''' Holds the index, areas and configuration as one DataSet, saved as XML with its schema and
	''' cached in the ASP.NET cache.
	''' </summary>
	Public Class XmlRepository

		Implements IRepository

		''' <summary>
		''' The index file's path is appended, so each index (per folder, and per domain with
		''' per-domain indexing) gets its own cache entry.
		''' </summary>
		Private Const DataSetKey As String = "BrivoRa.NET.CachedDataSet"

		Private DataSetFolderPath As String
		Private indexProgressFilename As String

		''' <summary>
		''' The data folder lies under the folder of the running page, or of the API's data folder
		''' location, so every new repository sees a crawl in progress.
		''' </summary>
		Public Sub New()
			Dim sitePath As String = If(Configuration.Current.ApiRun, Configuration.Current.ApiDataFolderLocation, Configuration.Current.ServerPathTranslated)
			DataSetFolderPath = sitePath.Substring(0, sitePath.LastIndexOf(Path.DirectorySeparatorChar))
			indexProgressFilename = TrackIndexProgressFilename()
		End Sub

		Private ReadOnly Property ServerNameWithoutPort() As String
			Get
                Dim servername As String = Configuration.Current.ServerName
                ' Strips the port, e.g. "example.com:8080" becomes "example.com". A name without a
                ' colon is returned unchanged.
                If servername.IndexOf(":") = -1 Then Return servername
                Return servername.Substring(0, servername.IndexOf(":"))
            End Get
        End Property

		Public Function ReadIndex(ByVal whereClause As String) As DataView Implements IRepository.ReadIndex

			Dim ds As DataSet = GetDataSet()
			' Nothing means no index file exists yet.
			If ds Is Nothing Then Return Nothing
			Dim dt As DataTable = ds.Tables(collectionNames.Index)
			SchemaInitialisers.AddQuerierFields(dt)
			' whereClause is a DataView RowFilter expression.
			Return New DataView(dt, whereClause, "", DataViewRowState.CurrentRows)

		End Function

		Public Function ReadAreas() As DataView Implements IRepository.ReadAreas

			Dim ds As DataSet = GetDataSet()
            If ds Is Nothing Then Return Nothing
            Return New DataView(ds.Tables(searchConstants.Area), Nothing, "", DataViewRowState.CurrentRows)

		End Function

		Public Function ReadConfiguration() As DataView Implements IRepository.ReadConfiguration

			Dim ds As DataSet = GetDataSet()

			If ds Is Nothing Then
				' Unlike the other reads, missing data throws here instead of returning Nothing.
				Throw New DataRepositoryNotAvailableException()
			End If

			If Not ds.Tables.Contains(collectionNames.Configuration) Then
				Throw New ConfigurationTableNotAvailableException()
			End If

			Return New DataView(ds.Tables(collectionNames.Configuration), Nothing, "", DataViewRowState.CurrentRows)

		End Function

        Private Function GetDataSet(Optional ByVal overrideFolderPath As Boolean = False, Optional ByVal newFolderPath As String = "") As DataSet

			CheckFolderPath()

			Dim ds As New DataSet

			If HttpContext.Current.Cache(CacheKey()) Is Nothing Then

				' Data set is not in the cache, so get it from file

                If overrideFolderPath Then
                    ' Moves FolderPath into DataSetFolderPath and blanks FolderPath, so the folder
                    ' appears only once in the joined paths. CheckFolderPath then throws on later
                    ' calls until FolderPath is set again.
                    DataSetFolderPath = Configuration.Current.FolderPath
                    Configuration.Current.FolderPath = ""
                End If

				Dim dataFileName As String = FileName()

                BuildIndexPathForDomain()

				Dim folderName As String = DataSetFolderPath & Configuration.Current.FolderPath

				' The folder is created even when no file exists, so Update has somewhere to
				' write.
				If Not Directory.Exists(folderName) Then Directory.CreateDirectory(folderName)

				' Nothing is cached in this case, so the next call checks the disk again.
				If Not File.Exists(dataFileName) Then Return Nothing

				ds.ReadXml(dataFileName, XmlReadMode.ReadSchema)

				' The entry is dropped when the file changes or at an absolute expiry, e.g.
				' HoursBeforeReindex = 24 expires it a day after loading.
				HttpContext.Current.Cache.Insert(CacheKey(), ds, New CacheDependency(New String() {dataFileName}), DateTime.Now.AddHours(Configuration.Current.HoursBeforeReindex), System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.High, Nothing)

			Else

				If overrideFolderPath Then
					DataSetFolderPath = Configuration.Current.FolderPath
					Configuration.Current.FolderPath = ""
				End If

				FileName()
                BuildIndexPathForDomain()
                Dim folderName As String = DataSetFolderPath & Configuration.Current.FolderPath

                If Not Directory.Exists(folderName) Then Directory.CreateDirectory(folderName)

				' This is the cached instance itself, shared by every request.
				ds = CType(HttpContext.Current.Cache.Item(CacheKey()), DataSet)

			End If

			Return ds

		End Function

		Public Sub Update(ByVal dataSet As DataSet) Implements IRepository.Update

			' Turn off autoincrement for pagerank because it was being treated as a key and entering 0 for every row.
            If dataSet.Tables(collectionNames.Index).Columns.Contains(databaseFields.Pagerank) Then dataSet.Tables(collectionNames.Index).Columns(databaseFields.Pagerank).AutoIncrement = False

			CheckFolderPath()

            ' FileMode.Create replaces the file, and the CacheDependency then evicts the cached
            ' DataSet.
            Using stream As New FileStream(FileName(), FileMode.Create)
				Dim textWrite As XmlTextWriter = New XmlTextWriter(stream, System.Text.Encoding.UTF8)
				dataSet.WriteXml(textWrite, XmlWriteMode.WriteSchema)
			End Using

            Debugging.Debugger.Write("Index collection (" & FileName() & ") written.")

        End Sub

		Public Sub TrackIndexFinish() Implements IRepository.TrackIndexFinish

			' indexProgressFilename is set when the repository is made, and again by TrackIndexStart.
			If File.Exists(indexProgressFilename) Then
				Try
					' Failures are ignored. IndexStatus treats a progress file older than 240
					' minutes as stale anyway.
					File.Delete(indexProgressFilename)
				Catch
				End Try
			End If

		End Sub

		Public Sub TrackIndexProgress(ByVal current As Integer, ByVal total As Integer) Implements IRepository.TrackIndexProgress

			Try
				' CreateText overwrites, so the file holds only the latest "Document 3 of 10". Its
				' write time acts as the heartbeat IndexStatus checks.
				Dim indexProgressWriter As StreamWriter = File.CreateText(indexProgressFilename)
				indexProgressWriter.Write("Document " & current & " of " & total)
				indexProgressWriter.Close()
			Catch
			End Try

		End Sub

		Public Sub TrackIndexStart() Implements IRepository.TrackIndexStart

			' Must run before the other tracking members, since it sets the path they use.
			indexProgressFilename = TrackIndexProgressFilename()
			' An empty file marks indexing as started before any document is counted.
			File.Create(indexProgressFilename).Close()

		End Sub

		Public ReadOnly Property IndexProgressCount() As String Implements IRepository.IndexProgressCount

			Get
                Try
                    ' Returns "" if the file is missing or unreadable.
                    Dim progress As StreamReader = File.OpenText(indexProgressFilename)
                    Dim progressCount As String = progress.ReadToEnd
                    progress.Close()
                    Return progressCount
                Catch
                End Try
                Return ""

            End Get

		End Property

		Public ReadOnly Property IndexStatus() As IndexStatus Implements IRepository.IndexStatus

			Get

                ' If indexing progress indicator is at least 4 hours old, delete it and return that index is old.
				If File.Exists(indexProgressFilename) Then
                    ' 240 minutes since the last write counts as stale, e.g. last write at 10:00
                    ' is stale after 14:00.
                    Dim writeTime As DateTime = File.GetLastWriteTime(indexProgressFilename)
                    Dim rightNow As DateTime = DateTime.Now
                    Dim limitTime As DateTime = writeTime.AddMinutes(240)
                    Dim timeComparison As Int32 = DateTime.Compare(limitTime, rightNow)

                    If timeComparison < 0 Then
                        Try
                            File.Delete(indexProgressFilename)
                        Catch
                        End Try
                        Return Data.IndexStatus.RequiresReindex
                    End If
				End If

				' Initial index progress indicator exists, but no index
				If File.Exists(indexProgressFilename) AndAlso Not File.Exists(FileName()) Then
					Return Data.IndexStatus.InitialIndexInProgress
				End If

                ' Only reindex progress indicator exists
                If File.Exists(indexProgressFilename) Then
                    Return Data.IndexStatus.ReindexInProgress
                End If

				' Reached only when no progress file exists.
				If Not File.Exists(FileName()) Then
					Return Data.IndexStatus.IndexDoesntExist
				End If

                Dim indexModified As DateTime = File.GetLastWriteTime(FileName())
                ' e.g. with HoursBeforeReindex = 24, an index written at 09:00 needs reindexing
                ' after 09:00 the next day.
                If DateTime.Compare(indexModified.AddHours(Configuration.Current.HoursBeforeReindex), DateTime.Now) < 0 Then
                    Return Data.IndexStatus.RequiresReindex
                End If

                Return Data.IndexStatus.Okay

            End Get

        End Property

		Public Sub Delete() Implements IRepository.Delete

			CheckFolderPath()

			' The cache entry is removed first so requests stop getting the old DataSet before the
			' file goes.
			HttpContext.Current.Cache.Remove(CacheKey())

			Try
				If File.Exists(FileName()) Then
					File.Delete(FileName())
				End If
			Catch
			End Try

		End Sub

		Private Sub CheckFolderPath()

			' An empty FolderPath stops every file operation with a generic Exception.
			If Configuration.Current.FolderPath.Length = 0 Then
				Throw New Exception("No folder path has been set for the data to be stored in.")
			End If

		End Sub

		' The IndexPathForDomain function is to isolate domain-specific code. So, if the index folder is set to temp indexing,
		' this function is just blank. If the folder name is the name of the server, this function returns that. You'd think
		' this could be done using the Path classes but it appears that the "/" needs to be translated to "\" at some point.
		' Not sure why.

		Private Function CacheKey() As String
			Return DataSetKey & FileName()
		End Function

		Private Function FileName() As String
			' The parts are joined with no separator added, so FolderPath must supply any
			' separator.
			Return DataSetFolderPath & Configuration.Current.FolderPath & InstallationDirectory() & collectionNames.Index & ".xml"
		End Function

		Private Function BuildIndexPathForDomain() As String
			Return DataSetFolderPath & Configuration.Current.FolderPath & InstallationDirectory()
		End Function

		Private Function TrackIndexProgressFilename() As String
			Return DataSetFolderPath & Configuration.Current.FolderPath & InstallationDirectory() & "index.txt"
		End Function

		Private Function InstallationDirectory() As String
			' Returns "" when all domains share one index.
			If Configuration.Current.IndexDomainsIndependently Then Return ServerNameWithoutPort
			Return ""
		End Function

	End Class
End Namespace
