' The values follow declaration order, so None is 6, not 0.
Namespace Licensing
    Public Enum LicenseLevel
        Lite
        Standard
        ProUrl
        ProServer
        EnterpriseUrl
        EnterpriseServer
        None
        [Shared]
        Express
    End Enum
End Namespace
