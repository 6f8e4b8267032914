''' <summary>
''' Gives each thread its own Hashtable, created on that thread's first read of Items, since
''' ThreadStatic fields start as Nothing per thread.
''' </summary>
Public Class ThreadContextStore
    <ThreadStatic()> Private Shared threadItems As System.Collections.Hashtable

    Public Shared ReadOnly Property Items() As System.Collections.Hashtable
        Get
            If threadItems Is Nothing Then
                threadItems = New Hashtable()
            End If
            Return threadItems
        End Get
    End Property
End Class
