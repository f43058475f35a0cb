' Stand-in for InovarServices.SubSistema: which teaching subsystems the school group runs, as set
' in D_SubSistema of the regular database (one row per subsystem, Activo = 1 when it runs).
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Public Class SubSistema

        Public Shared Function TemProfissional(cache As Boolean) As Boolean
            Return Activo("PROFISSIONAL")
        End Function

        Public Shared Function TemRecorrente() As Boolean
            Return Activo("RECORRENTE")
        End Function

        Public Shared Function TemEfa() As Boolean
            Return Activo("EFA")
        End Function

        Private Shared Function Activo(codigo As String) As Boolean
            Return SQL.Q(BdItem.Regular, "select Activo from D_SubSistema where Codigo = @codigo", SQL.Parameter("codigo", codigo)).FirstCell(0) = 1
        End Function

    End Class

End Namespace
