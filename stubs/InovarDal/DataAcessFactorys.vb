' Stand-in for the factories of InovarDal.DataAcessFactorys that the students export calls: the
' ministry (DGEstE) code of each class, the guardians' consents and the school year's assessment
' periods, read from the stand-in database.
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarDal.DataAcessFactorys

    ''' <summary>The ministry code of a class.</summary>
    Public Class TurmaIgefe
        Public Property IdTurma As Integer
        Public Property Codigo As String
    End Class

    ''' <summary>The ministry (DGEstE) codes given to the classes of each application (D_TurmaIgefe).</summary>
    Public Class TurmasIgefeFactory

        Public Shared Function GetCodigosDGEstE(ids As List(Of Int32), app As AppItem) As IEnumerable(Of TurmaIgefe)
            Return SQL.Q(BdItem.Regular, "select IdTurma, Codigo from D_TurmaIgefe where AppItem = @app and IdTurma = any(@ids)",
                         SQL.Parameter("app", CInt(app)), SQL.Parameter("ids", ids.ToArray())).ToTypedList(Of TurmaIgefe)()
        End Function

        ''' <summary>The class's code; Nothing when it has none.</summary>
        Public Shared Function GetCodigoDGEstE(idTurma As Integer, app As Integer) As String
            Return GetCodigosDGEstE({idTurma}.ToList(), CType(app, AppItem)).Select(Function(t) t.Codigo).FirstOrDefault()
        End Function

    End Class

    ''' <summary>A consent a guardian gave.</summary>
    Public Class ConsentimentoEE
        Public Property IdEE As Integer
        Public Property CodigoConsentimento As String
    End Class

    ''' <summary>The consents guardians of each application gave (D_ConsentimentoEE).</summary>
    Public Class ConsentimentoFactory

        Public Shared Function GetByEEs(ids As List(Of Integer), app As Integer) As IEnumerable(Of ConsentimentoEE)
            Return SQL.Q(BdItem.Ident, "select IdEE, CodigoConsentimento from D_ConsentimentoEE where AppItem = @app and IdEE = any(@ids)",
                         SQL.Parameter("app", app), SQL.Parameter("ids", ids.ToArray())).ToTypedList(Of ConsentimentoEE)()
        End Function

    End Class

    ''' <summary>The periods (D_OrganizacaoPeriodo) of each school year's organisations (Organizacao).</summary>
    Public Class OrganizacaoFactory

        ''' <summary>Every period of the year's organisations, in date order.</summary>
        Public Shared Function GetAllPeriodosOrganizacoesDisponiveis(anoLetivo As Integer) As List(Of OrganizacaoPeriodo)
            Return SQL.Q(BdItem.Ident, "select p.Id, Intercalar, PeriodoClassico, Inicio, Fim from D_OrganizacaoPeriodo p join Organizacao o on o.Id = p.IdOrganizacao " &
                         "where o.AnoLetivo = @ano order by Inicio, p.Id",
                         SQL.Parameter("ano", anoLetivo)).ToTypedList(Of OrganizacaoPeriodo)()
        End Function

    End Class

End Namespace
