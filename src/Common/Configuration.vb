Imports System.Web

''' <summary>
''' Gives the ConfigurationContainer of the current request, or of the current thread for the
''' crawler thread, which gets a clone of its request's container (Engine.RunWithRequestConfiguration).
''' The first read creates it with its defaults and the appSettings overrides.
''' </summary>
Friend NotInheritable Class Configuration

    Private Const ItemKey As String = "ConfigurationContainer"

    Friend Shared ReadOnly Property Current() As ConfigurationContainer
        Get
            Dim items As IDictionary
            If HttpContext.Current IsNot Nothing Then
                items = HttpContext.Current.Items
            Else
                items = ThreadContextStore.Items
            End If
            If Not items.Contains(ItemKey) Then items(ItemKey) = New ConfigurationContainer()
            Return CType(items(ItemKey), ConfigurationContainer)
        End Get
    End Property

End Class
