' Shared text, mail and environment helpers. ExtractWordAndPunctuation first flattens line breaks
' through CleanNewlinesFromText, then peels leading and trailing punctuation, as judged by
' IsPunctuation, into prefix and suffix and rejoins the parts with spaces. The escape helpers make
' strings fit for DataColumn expression literals and LIKE patterns. The remaining members mail
' exception details, run case-insensitive regex replacements, read files, report an assembly
' version and probe the ASP.NET trust level.
Option Strict On
Option Explicit On 

Imports System.Configuration
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.IO

Namespace Misc

    Public Class Tools


        Friend Shared Sub SendExceptionEmail(ByVal e As Exception)

            ' Any failure while building or sending the mail is swallowed, so reporting an
            ' exception never raises another one.
            Try
                ' Nothing is sent unless an exception address is configured.
                If Not String.IsNullOrEmpty(BrivoRa.NET.Configuration.Current.ExceptionEmailAddress) Then

                    ' Set up email
                    Dim message As New MailMessage
                    message.From = NO_REPLY_EMAIL
                    message.To = BrivoRa.NET.Configuration.Current.ExceptionEmailAddress
                    message.Subject = EXCEPTION_EMAIL_SUBJECT & BrivoRa.NET.Configuration.Current.ServerName
                    message.Body = EXCEPTION_EMAIL_HEADER1 & e.Message & EXCEPTION_EMAIL_HEADER2 & e.StackTrace & EXCEPTION_EMAIL_FOOTER1 & e.Source

                    ' Send
                    SmtpMail.SmtpServer = BrivoRa.NET.Configuration.Current.ExceptionEmailSmtpServer
                    ' The server is set on the shared SmtpMail property just before the message is
                    ' sent.
                    SmtpMail.Send(message)

                End If
            Catch
            End Try

        End Sub


        ''' <summary>
        ''' Discards the prefix, middle and suffix outputs and keeps only the rejoined string.
        ''' </summary>
        Friend Shared Function ExtractWordAndPunctuation(ByVal word As String) As String

            Dim prefix As String = Nothing
            Dim middle As String = Nothing
            Dim suffix As String = Nothing
            Return ExtractWordAndPunctuation(word, prefix, middle, suffix)

        End Function


        Friend Shared Function RegexReplace(ByVal content As String, ByVal find As String, ByVal replace As String) As String

            ' The find argument is a pattern, not literal text, and matching ignores case.
            Dim regex As New Regex(find, RegexOptions.IgnoreCase)
            Return regex.Replace(content, replace)

        End Function


        Friend Shared Function GetReflectionVersion() As String

            Try
                ' Reports the version of the assembly that called this method; any failure yields
                ' the fixed fallback text.
                Return Assembly.GetCallingAssembly.GetName.Version.ToString
            Catch
                Return "Version n/a (using ionic zip/reflection.dll plugins)"
            End Try

        End Function


        Friend Shared Function ReadFile(ByVal filePath As String) As String

            ' Using disposes the reader even if ReadToEnd throws.
            Using reader As StreamReader = File.OpenText(filePath)
                Return reader.ReadToEnd()
            End Using

        End Function


        ''' <summary>
        ''' Example: "(Hello!)" gives prefix "(", middle "Hello" and suffix "!)", joined as prefix,
        ''' WHITE_SPACE, middle, WHITE_SPACE, suffix. Prefix and suffix are assigned only when
        ''' punctuation is found, so otherwise they keep the values the caller passed in.
        ''' </summary>
        Friend Shared Function ExtractWordAndPunctuation(ByVal word As String, ByRef prefix As String, ByRef middle As String, ByRef suffix As String) As String

            ' Remove all new lines
            Dim cleanWord As String = CleanNewlinesFromText(word)

            ' Do we have punctuation at the end?
            Dim hasSuffix As Boolean = False

            ' Pop off all the start non-alphanumerals and put in into prefix
            Dim startIndex As Integer = 0
            Dim startChar As Char
            ' An all-punctuation word such as "!!" is consumed entirely here. It ends up with
            ' prefix "!!" and an empty middle, and the suffix loop never runs.
            Do While startIndex < cleanWord.Length
                startChar = cleanWord.Substring(startIndex, 1).ToCharArray()(0)
                If Not Tools.IsPunctuation(startChar) Then
                    ' Means that we are into real word
                    Exit Do
                End If
                startIndex += 1
            Loop
            If startIndex > 0 Then
                ' We have got some preceding punctuation
                prefix = cleanWord.Substring(0, startIndex)
                cleanWord = cleanWord.Substring(startIndex)
            End If

            ' Pop off all the end non-alphanumerals and put in into suffix
            Dim endIndex As Integer = cleanWord.Length
            Dim typeEndIndex As Integer = 0
            Dim endChar As Char
            ' The prefix loop stops at a non-punctuation character, so a non-empty remainder
            ' always stops this backward scan before index 0.
            Do While (endIndex > 0)
                endChar = cleanWord.Substring(endIndex - 1, 1).ToCharArray()(0)
                If Tools.IsPunctuation(endChar) Then
                    hasSuffix = True
                    endIndex -= 1
                Else
                    typeEndIndex = endIndex
                    Exit Do
                End If
            Loop
            If hasSuffix Then
                ' We have got some trailing punctuation
                middle = cleanWord.Substring(0, typeEndIndex)
                suffix = cleanWord.Substring(typeEndIndex)
            Else
                middle = cleanWord
            End If

            ' A separator is added only beside a non-empty part, so a plain word such as "word"
            ' comes back unchanged.
            Return prefix & If(prefix IsNot Nothing AndAlso prefix.Length > 0, ClassConstants.WHITE_SPACE, "") & middle & If(suffix IsNot Nothing AndAlso suffix.Length > 0, ClassConstants.WHITE_SPACE, "") & suffix

        End Function


        Friend Shared Function IsPunctuation(ByVal character As Char) As Boolean

            ' '#' counts as part of a word, so "#tag" keeps its hash in the middle instead of the
            ' prefix.
            If character = "#"c Then
                Return False
            End If
            Return Char.IsPunctuation(character)

        End Function


        Friend Shared Function CleanNewlinesFromText(ByVal text As String) As String

            ' Nothing becomes an empty string rather than an exception.
            If text Is Nothing Then
                Return ""
            End If

            Dim cp As CompareInfo = CultureInfo.InvariantCulture.CompareInfo

            ' Replace all the extra white space for our info
            Do While cp.IndexOf(text, CARRIAGE_RETURN_LINE_FEED, CompareOptions.Ordinal) > -1
                ' CRLF pairs are replaced before lone LFs, so each pair becomes one space rather
                ' than two.
                text = text.Replace(CARRIAGE_RETURN_LINE_FEED, SINGLE_WHITE_SPACE)
            Loop
            Do While cp.IndexOf(text, LINE_FEED, CompareOptions.Ordinal) > -1
                text = text.Replace(LINE_FEED, SINGLE_WHITE_SPACE)
            Loop
            ' Trim drops spaces left by line breaks at either end.
            Return text.Trim()

        End Function


        Friend Shared Function CleanSearchTerm(ByVal term As String) As String

            Dim cp As CompareInfo = CultureInfo.InvariantCulture.CompareInfo

            ' Sanity check
            Dim sSearchTerm As String = (If(term, "")).Replace(HTML_ENCODED_CHAR_REF_PREFIX, "").Trim

            ' Each pass shortens every run of spaces, so the loop repeats until no
            ' DOUBLE_WHITE_SPACE remains.
            Do While cp.IndexOf(sSearchTerm, DOUBLE_WHITE_SPACE, CompareOptions.Ordinal) > -1
                sSearchTerm = sSearchTerm.Replace(DOUBLE_WHITE_SPACE, SINGLE_WHITE_SPACE)
            Loop

            Return sSearchTerm

        End Function


        Friend Shared Function EscapeDataColumnExpression(ByVal expression As String) As String

            ' Doubling single quotes lets the value sit inside a quoted string literal in a
            ' DataColumn expression or row filter.
            Dim builder As New StringBuilder(expression)

            ' Replace ' with ''
            builder.Replace(SINGLE_QUOTE, DOUBLE_SINGLE_QUOTES)

            Return builder.ToString

        End Function


        Friend Shared Function EscapeDataColumnExpressionForLikeQuery(ByVal expression As String) As String

            Dim builder As New StringBuilder(expression)

            ' Protect [ and ] while the other characters are escaped
            builder.Replace(OPEN_SQUARE_BRACKET, OPEN_SQUARE_BRACKET_TOKEN)
            ' Brackets are swapped for tokens first, so the brackets added when escaping * and %
            ' are not escaped a second time. The tokens become escaped brackets only afterwards.
            builder.Replace(CLOSED_SQUARE_BRACKET, CLOSED_SQUARE_BRACKET_TOKEN)

            ' Replace * with [*]
            builder.Replace(ASTERISK, ESCAPED_ASTERISK)

            ' Replace % with [%]
            builder.Replace(PERCENT, ESCAPED_PERCENT)

            ' Replace [ with [[] and ] with []]
            builder.Replace(OPEN_SQUARE_BRACKET_TOKEN, ESCAPED_OPEN_SQUARE_BRACKET)
            builder.Replace(CLOSED_SQUARE_BRACKET_TOKEN, ESCAPED_CLOSED_SQUARE_BRACKET)

            ' Replace ' with ''
            builder.Replace(SINGLE_QUOTE, DOUBLE_SINGLE_QUOTES)

            Return builder.ToString

        End Function


        Public Shared Function GetCurrentTrustLevel() As AspNetHostingPermissionLevel

            ' Levels are probed from most to least permissive, and the first one whose Demand
            ' succeeds is returned. Only SecurityException moves the loop on to the next level;
            ' any other exception propagates.
            For Each trustLevel As AspNetHostingPermissionLevel In New AspNetHostingPermissionLevel() {AspNetHostingPermissionLevel.Unrestricted, AspNetHostingPermissionLevel.High, AspNetHostingPermissionLevel.Medium, AspNetHostingPermissionLevel.Low, AspNetHostingPermissionLevel.Minimal}
                Try
                    Call New AspNetHostingPermission(trustLevel).Demand()
                Catch ex As System.Security.SecurityException
                    Continue For
                End Try

                Return trustLevel
            Next

            ' Reached only when every demand in the list has failed.
            Return AspNetHostingPermissionLevel.None

        End Function


    End Class

End Namespace
