' Stand-in for InovarMais.Core.ShareD2, the system's process-wide switches, with the one the
' library sets.
Namespace InovarMais.Core

    Public Class ShareD2
        ''' <summary>Whether the calls that follow are left out of the system's monitoring.</summary>
        Public Shared Property DoNotMonitor As Boolean
    End Class

End Namespace
