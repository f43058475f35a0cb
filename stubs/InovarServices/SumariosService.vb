' Stand-in for InovarServices.GLOBAL_.SumariosService: the lessons of a period that are still
' missing their summary or their attendance. The scheduled lessons are the dated slots of M_Horario
' (shift, teacher, day, start and end time) in the regular and professional databases; a slot is
' covered by a p_professorsumario row of the same shift, day and start time, and its attendance by
' that summary's PresencasRegistadas flag.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices.GLOBAL_.SumariosService

    Public Enum EstadoEventoEmFalta
        ''' <summary>The lesson has not ended yet, so nothing can be missing so far.</summary>
        PorAvaliar
        SemSumario
        SemPresencas
    End Enum

    ''' <summary>One teacher's scheduled lesson on one day that lacks its summary or attendance.</summary>
    Public Class EventoEmFalta
        Public Property Estado As EstadoEventoEmFalta
        Public Property AppItem As AppItem
        Public Property CodigoEscolaMISI As String
        Public Property ProfessorNIF As String
        Public Property Professor As String
        Public Property MatrizCurricularId As Integer
        Public Property TurmaId As Integer
        Public Property AnoId As Integer
        Public Property DisciplinaId As Integer
        Public Property GrupoOpcaoId As Integer
        Public Property TipoDisciplinaId As Integer
        Public Property Turno As String
        Public Property Dia As Date
        Public Property HoraInicio As String
        Public Property DataInicio As Date
        Public Property DataTermo As Date
    End Class

    Public Class SumariosService

        ''' <summary>
        ''' The year's scheduled lessons from inicio to fim (days) with no summary, or, when
        ''' verificaPresencas, whose summaries have no attendance; idProfessor 0 means every teacher,
        ''' turmas Nothing every class.
        ''' </summary>
        Public Function GetEventosEmFalta(inicio As Date, fim As Date, anoLetivo As Integer, idProfessor As Integer, verificaPresencas As Boolean, turmas As List(Of Integer)) As List(Of EventoEmFalta)
            Dim eventos As New List(Of EventoEmFalta)
            eventos.AddRange(GetEventos(AppItem.Regular, "oc.FK_MatrizCurricular", "t.FK_Escola",
                "(select min(ts.Fk_TipoDisciplina) from C_CorrespondenciaTipoDisciplinasSecundario ts where ts.Fk_MatrizCurricular = mc.PK_MatrizCurricular)", "",
                inicio, fim, anoLetivo, idProfessor, verificaPresencas))
            eventos.AddRange(GetEventos(AppItem.Profissional, "dc.FK_MatrizCurricular", "t.FK_EscolaAgrupamento", "0",
                "join C_DistribuicaoCurricular dc on dc.PK_DistribuicaoCurricular = oc.FK_DistribuicaoCurricular",
                inicio, fim, anoLetivo, idProfessor, verificaPresencas))
            If turmas IsNot Nothing Then eventos.RemoveAll(Function(e) Not turmas.Contains(e.TurmaId))
            Return eventos
        End Function

        Private Function GetEventos(app As AppItem, matriz As String, escola As String, tipo As String, joinCurricular As String,
                                    inicio As Date, fim As Date, anoLetivo As Integer, idProfessor As Integer, verificaPresencas As Boolean) As List(Of EventoEmFalta)
            Dim ident = SQL.GetBdName(BdItem.Ident)
            Dim dt = SQL.Q(CType(app, BdItem),
                "select e.CodigoEscolaMISI, p.NumeroContribuinte ProfessorNIF, p.Nome Professor, mc.PK_MatrizCurricular MatrizCurricularId, " &
                $"t.PK_Turma TurmaId, t.FK_Ano AnoId, mc.FK_Disciplina DisciplinaId, mc.FK_GrupoOpcaoDisciplinar GrupoOpcaoId, {tipo} TipoDisciplinaId, " &
                "h.FK_OfertaTurno Turno, h.Dia, h.HoraInicio, h.Dia + cast(h.HoraInicio as time) DataInicio, h.Dia + cast(h.HoraTermo as time) DataTermo, s.Presencas " &
                "from M_Horario h join M_OfertaTurno ot on ot.PK_OfertaTurno = h.FK_OfertaTurno " &
                "join M_OfertaCurricular oc on oc.PK_OfertaCurricular = ot.FK_OfertaCurricular join M_Turma t on t.PK_Turma = oc.FK_Turma " &
                $"{joinCurricular} join C_MatrizCurricular mc on mc.PK_MatrizCurricular = {matriz} " &
                $"left join {ident}.dbo.D_EscolasAgrupamento e on e.PK_EscolaAgrupamento = {escola} " &
                $"left join {ident}.dbo.D_Professor p on p.PK_Professor = h.FK_Professor " &
                "left join lateral (select max(s.PresencasRegistadas) Presencas from p_professorsumario s " &
                "  where s.FK_OfertaTurno = h.FK_OfertaTurno and s.DataSumario = h.Dia and s.HoraInicio = h.HoraInicio) s on true " &
                "where t.AnoLectivo = @ano and h.Dia between @inicio and @fim and (@professor = 0 or h.FK_Professor = @professor) " &
                "and (s.Presencas is null or @presencas and s.Presencas = 0) order by h.Dia, h.HoraInicio, h.FK_Professor",
                SQL.Parameter("ano", anoLetivo), SQL.Parameter("inicio", inicio), SQL.Parameter("fim", fim),
                SQL.Parameter("professor", idProfessor), SQL.Parameter("presencas", verificaPresencas))
            Dim eventos = dt.ToTypedList(Of EventoEmFalta)()
            For i = 0 To eventos.Count - 1
                Dim e = eventos(i), presencas = dt.Rows(i).Try("Presencas", -1)
                e.AppItem = app
                e.Estado = If(e.DataTermo > Now, EstadoEventoEmFalta.PorAvaliar, If(presencas = -1, EstadoEventoEmFalta.SemSumario, EstadoEventoEmFalta.SemPresencas))
            Next
            Return eventos
        End Function

    End Class

End Namespace
