' Declares an assembly attribute, allowed several times per assembly, that names a web resource
' and whether substitution applies. WebResourceEvaluator turns regex matches into resource URLs.
Imports System.Text.RegularExpressions

Namespace [Interface].Resources

    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
    Public Class WebResourceAttribute
        Inherits Attribute

        Dim _webResource As String

        Dim _contentType As String

        Dim _performSubstitution As Boolean

        Public Property PerformSubstitution() As Boolean
            Get
                Return _performSubstitution
            End Get
            Set(ByVal value As Boolean)
                _performSubstitution = value
            End Set
        End Property

        Public Property WebResource() As String
            Get
                Return _webResource
            End Get
            Set(ByVal value As String)
                _webResource = value
            End Set
        End Property
    End Class

    Public Class WebResourceEvaluator

        Dim _webResource As String

        ''' <summary>
        ''' The signature fits MatchEvaluator, so it can be passed to Regex.Replace; the second
        ''' argument comes from capture group 2, which is empty if the pattern has no such group.
        ''' </summary>
        Public Function Evaluator(ByVal m As Match) As String
            Return AssemblyResourceHandler.CreateWebResourceUrl(_webResource, m.Groups(2).Value, String.Empty)
        End Function

    End Class

End Namespace
