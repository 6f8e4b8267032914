''' <summary>A crawl of this data folder started less than four hours ago is still running.</summary>
Public Class IndexInProgressException
    Inherits Exception
    Public Sub New()
        MyBase.New("The site is already being indexed.")
    End Sub
End Class

''' <summary>No index data could be read from the store.</summary>
Public Class DataRepositoryNotAvailableException
    Inherits Exception
    Public Sub New()
        MyBase.New("The index data is not available.")
    End Sub
End Class

''' <summary>The stored index holds no configuration table.</summary>
Public Class ConfigurationTableNotAvailableException
    Inherits Exception
    Public Sub New()
        MyBase.New("The index holds no configuration table.")
    End Sub
End Class

''' <summary>Holds the TableStore that StringTable.Store refers to.</summary>
Public Class TableStore
End Class

''' <summary>
''' The code's own hidden string table. Its members are declared for the build only; nothing
''' here gives them a value.
''' </summary>
Friend NotInheritable Class ᙵ
    Friend Shared ReadOnly rs, ru, uk, um, uo, uq, us, uu, uw, uy, va, vc, vd, vf As String
    Friend Shared ReadOnly ឮᙄ, ឰᙄ, ឲᙄ As String
    Friend Shared ReadOnly ᢊᙃ, ᢎᙃ, ᢒᙃ, ᢔᙃ, ᢘᙃ, ᢙᙃ, ᢚᙃ, ᢞᙃ, ᢠᙃ, ᢢᙃ, ᢤᙃ, ᢦᙃ, ᢨᙃ, ᢪᙃ, ᢰᙃ, ᢾᙃ As String
End Class
