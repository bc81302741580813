' Plain stand-ins, so the site's code runs without the server they belong to: the licence check
' (it always refuses), the server's monitoring service and the localisation library.

Namespace MailEnable.Administration

    Public Class Licensing
        Public Enum ProductEdition
            Unknown
        End Enum

        ' No licence can be checked here: every edition is Unknown.
        Public Shared Function GetEdition(ByVal sReserved As String) As ProductEdition
            Return ProductEdition.Unknown
        End Function
    End Class

End Namespace

Namespace MailEnable

    Public Class SystemMonitorService
        Public Sub New(ByVal iInterval As Integer, ByVal sReserved As String)
        End Sub

        Public Sub StartMonitoring()
        End Sub

        Public Sub StopMonitoring()
        End Sub
    End Class

End Namespace

Namespace MailEnable.Localization

    Public Class LanguageTokens
        Public Shared Sub Initialize(ByVal sApplication As String)
        End Sub
    End Class

End Namespace
