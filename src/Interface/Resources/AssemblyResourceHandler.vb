Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web

Namespace [Interface].Resources

    ''' <summary>
    ''' Answers a request carrying Constants.ResourceIdQueryParameterName with the web resource of
    ''' that name that the assembly declares with WebResourceAttribute.
    ''' </summary>
    Public Class AssemblyResourceHandler

        ''' <summary>WebResource("name") in a resource whose PerformSubstitution is set.</summary>
        Private Shared ReadOnly SubstitutionPattern As New Regex("<%\s*=\s*WebResource\((""|')(.+?)\1\)\s*%>")

        ''' <summary>The URL that Process answers with the resource, relative to pageUrl.</summary>
        Public Shared Function CreateWebResourceUrl(ByVal pageUrl As String, ByVal resourceName As String, ByVal extraQuery As String) As String
            Return pageUrl & Constants.StartQueryString & Constants.ResourceIdQueryParameterName & Constants.QueryStringValueSeperatorChar & HttpUtility.UrlEncode(resourceName) & extraQuery
        End Function

        ''' <summary>
        ''' Writes the resource and ends the response; a name the assembly does not declare gets
        ''' a 404 answer.
        ''' </summary>
        Public Sub Process()
            Dim response As HttpResponse = HttpContext.Current.Response
            Dim name As String = HttpContext.Current.Request.QueryString(Constants.ResourceIdQueryParameterName)
            Dim thisAssembly As Assembly = GetType(AssemblyResourceHandler).Assembly
            Dim declared As WebResourceAttribute = Nothing
            For Each attribute As WebResourceAttribute In thisAssembly.GetCustomAttributes(GetType(WebResourceAttribute), False)
                If attribute.WebResource = name Then declared = attribute
            Next
            Dim stream As Stream = If(declared Is Nothing, Nothing, thisAssembly.GetManifestResourceStream(name))

            response.Clear()
            If stream Is Nothing Then
                response.StatusCode = 404
                response.Write("No such resource.")
            Else
                response.ContentType = MimeMapping.GetMimeMapping(name)
                Using stream
                    If declared.PerformSubstitution Then
                        Dim evaluator As New WebResourceEvaluator()
                        response.Write(SubstitutionPattern.Replace(New StreamReader(stream).ReadToEnd(), AddressOf evaluator.Evaluator))
                    Else
                        Dim buffer(4095) As Byte
                        Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                        While count > 0
                            response.OutputStream.Write(buffer, 0, count)
                            count = stream.Read(buffer, 0, buffer.Length)
                        End While
                    End If
                End Using
            End If
            response.End()
        End Sub

    End Class

End Namespace
