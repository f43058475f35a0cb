' Stand-in for InovarServices.EXP_Pessoal_IGEFE.FicheiroIGEFEService, the staff-file service of the
' IGEFE exports; the library only creates it.
Namespace InovarServices.EXP_Pessoal_IGEFE

    Public Class FicheiroIGEFEService
    End Class

End Namespace
