' Stand-in for InovarServices.PeriodosConfiguraveis: the organisations of a school year's periods
' (Tipo 0 in periods, 1 in semesters), from the ident database's Organizacao table.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices.PeriodosConfiguraveis

    ''' <summary>One organisation of a school year's periods.</summary>
    Public Class PeriodoLetivoConfiguravel
        Public Property Id As Integer
        Public Property Tipo As Integer
    End Class

    Public Class PeriodosLetivosConfiguraveisService
        ''' <summary>The period organisations of a school year.</summary>
        Public Shared Function GetByAnoLetivo(anoLetivo As Integer) As List(Of PeriodoLetivoConfiguravel)
            Return SQL.Q(BdItem.Ident, "select Id, Tipo from Organizacao where AnoLetivo = @anoLetivo",
                         SQL.Parameter("anoLetivo", anoLetivo)).ToTypedList(Of PeriodoLetivoConfiguravel)()
        End Function
    End Class

End Namespace
