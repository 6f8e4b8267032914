' Provides the public search entry point. Each Query overload fills in defaults and delegates to
' the widest one. That overload first checks that a current HTTP context exists and that a license
' is present, then writes its flags onto Configuration.Current, and only then asks a new Engine
' for results. The order is check, configure, query.
Option Strict On
Option Explicit On 

Imports System.Web
Imports System.Web.Caching
Imports System.Web.Mail

Imports BrivoRa.NET.Misc
Imports BrivoRa.NET.Licensing


Namespace API

    Public Class Querier

        ''' <summary>
        ''' The simplest overload passes an empty type and area and turns both smart summary and
        ''' ranking on.
        ''' </summary>
        Public Function Query(ByVal queryText As String) As DataView

            Return Query(queryText, "", String.Empty, True, True)

        End Function

        Public Function Query(ByVal queryText As String, ByVal type As String, ByVal area As String, ByVal generateSmartSummary As Boolean, ByVal generateRanking As Boolean) As DataView

            ' Searches titles, text, area, meta keywords and description, and leaves whole-word
            ' matching off.
            Return Query(queryText, type, area, True, True, True, True, True, generateSmartSummary, generateRanking, False)

        End Function

	Public Function Query(ByVal queryText As String, ByVal type As String, ByVal area As String, ByVal searchPageTitles As Boolean, ByVal searchPageText As Boolean, ByVal searchPageArea As Boolean, ByVal searchMetaKeywords As Boolean, ByVal searchMetaDescription As Boolean, ByVal generateSmartSummary As Boolean, ByVal generateRanking As Boolean, ByVal matchWholeWordOnly As Boolean) As DataView

		' Both checks throw before any setting is written, so a rejected call leaves
		' Configuration.Current unchanged.
		IsAvailable()
		IsLicensed()

		' Set config
		Configuration.Current.GenerateSmartSummary = generateSmartSummary
		Configuration.Current.GenerateRanking = generateRanking
		Configuration.Current.SearchPageTitles = searchPageTitles
		Configuration.Current.SearchPageText = searchPageText
		Configuration.Current.SearchPageArea = searchPageArea
		Configuration.Current.SearchMetaKeywords = searchMetaKeywords
		Configuration.Current.SearchMetaDescription = searchMetaDescription
		Configuration.Current.MatchWholeWordOnly = matchWholeWordOnly
		Configuration.Current.SearchMetaKeywords = searchMetaKeywords

		' Run query
		Dim engine As New BrivoRa.NET.Querier.Engine
		Return engine.GetResults(queryText, type, area, Nothing)

	End Function

	Private Sub IsAvailable()

		' Check HttpContext
		If HttpContext.Current Is Nothing Then
			' Reached when the method is called outside an ASP.NET request, for example from a
			' plain console process.
			Throw New Exception("BrivoRa.NET does not work without a HttpContext. Campaign Monitor needs to be run within a ASP.NET application.")
		End If

	End Sub

	Private Sub IsLicensed()

		' Check license
		Dim licenseEngine As New BrivoRa.NET.Licensing.LicenseEngine
		' LicenseLevel is read only after Initialise has run on this new engine instance.
		licenseEngine.Initialise()
		' Only the None level is rejected; any other level lets the query continue.
		If licenseEngine.LicenseLevel = Licensing.LicenseLevel.None Then
			Throw New Exception("BrivoRa.NET needs to be licensed to make API calls.")
		End If

	End Sub


    End Class

End Namespace
