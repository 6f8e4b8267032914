Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlDbType
Imports System.Web

Namespace Indexer

	Class IndexingTools

        Friend Shared Sub SetThreadPriorityLow()
            ' BelowNormal lets the crawl give way to threads at normal priority.
            Thread.CurrentThread.Priority = ThreadPriority.BelowNormal
        End Sub

		Friend Shared Sub AddCorrectHeadersIfDebugMode()
			If Configuration.Current.Debug AndAlso Not HttpContext.Current Is Nothing Then
				' The response is cleared and unbuffered so debug output reaches the browser while
				' indexing runs.
				HttpContext.Current.Response.Clear()
				HttpContext.Current.Response.Buffer = False
				HttpContext.Current.Response.Write(vbNewLine & "Starting index with BrivoRa.NET ver. " & BrivoRa.NET.Misc.Tools.GetReflectionVersion() & vbNewLine & "<pre>")
			End If
		End Sub

		Friend Shared Sub SendResponseEndIfDebugMode()
			' The outer Try also absorbs failures while reading the configuration.
			Try
				If Configuration.Current.Debug AndAlso Not Configuration.Current.ApiRun Then
					Try
						HttpContext.Current.Response.End()
					Catch
                        ' HttpContext isn't available. It's probably being run using the Timer control in the Lightbox example.
					End Try
				End If
			Catch
			End Try
		End Sub

		Friend Shared Function StartsWithHostInIndexList(ByVal urlToCheck As String) As Boolean

			'	This code determines whether the URL passed in is starting with the scheme, host and port settings
			'	of any of the items in the indexing list.

			Dim match As Boolean = False

			' There is no early exit, and any single matching domain makes the result True.
			For Each uriToValidate As Uri In Configuration.Current.ServerDomainsToIndex

				If urlToCheck.ToLower.StartsWith(uriToValidate.Scheme & "://" & uriToValidate.Host.ToLower & ":" & uriToValidate.Port) Then
					match = True
				End If

			Next

			Return match

		End Function

		Friend Shared Function HostInIndexList(ByVal uriToValidate As Uri) As Boolean

			Dim match As Boolean = False

			'	This code determines whether the URI passed in is in the indexing list
			'	or not.

			For Each indexItemAsUri As Uri In Configuration.Current.ServerDomainsToIndex
				' Only host and port are compared, and the scheme is ignored.
				If uriToValidate.Host.ToLower & ":" & uriToValidate.Port = indexItemAsUri.Host.ToLower & ":" & indexItemAsUri.Port Then
					match = True
				End If
			Next

			Return match

		End Function

		Friend Shared Function BuildAbsoluteUriWithPort(ByVal uri As Uri) As String
			Return uri.Scheme & "://" & uri.Host & ":" & uri.Port & uri.PathAndQuery
		End Function

		Friend Shared Sub AddBaseUrlToIndexQueue(ByVal indexDataTable As DataTable)

			'	Loop through each server to index and add it to the list

			For Each uri As Uri In Configuration.Current.ServerDomainsToIndex
				Dim newRow As DataRow = indexDataTable.NewRow()
				' In API runs the script name and data folder come from the API settings. Every
				' loop pass assigns the same values.
				If Configuration.Current.ApiRun Then
					Configuration.Current.ServerScriptName = New System.Uri(Configuration.Current.ApiUrlToBeginIndexingAt).PathAndQuery
					Configuration.Current.ServerPathTranslated = Configuration.Current.ApiDataFolderLocation
				End If
				Dim url As String = BuildAbsoluteUriWithPort(uri)
				newRow(databaseFields.URL) = url
				newRow(DataColumnNames.NonWWWUrl) = url
                ' New rows start as not indexed so the crawler picks them up.
                newRow(databaseFields.Indexed) = False

				indexDataTable.Rows.Add(newRow)

                Debugging.Debugger.Write("Added base URL: " & url)

            Next

		End Sub

		Friend Shared Sub ExtendServerScriptTimeout()
			Try
				' ScriptTimeout is in seconds: 1080 * 60 = 64,800 s, i.e. 18 hours.
				If Not HttpContext.Current Is Nothing Then HttpContext.Current.Server.ScriptTimeout = 1080 * 60
            Catch
                Debugging.Debugger.Write(ErrorMessages.SCRIPT_TIMEOUT_NOT_EXTENDED)
            End Try
		End Sub

	End Class

End Namespace
