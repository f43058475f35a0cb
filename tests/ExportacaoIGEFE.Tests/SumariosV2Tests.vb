Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The v2 lessons export, through Exportacao_v2, on one month's rows (March 2024).</summary>
Public Class SumariosV2Tests

    Private Shared Function Lista(j As JToken, ParamArray chaves() As String) As String
        Return If(j Is Nothing, "-", String.Join(",", j.Select(Function(x) String.Join(":", chaves.Select(Function(c) x(c)?.ToString()))).OrderBy(Function(s) s)))
    End Function

    <Fact>
    Public Sub GetSumarios_JSON_DaAsAulasDoMesComPresencasEAsAulasSemSumario()
        Carregar()
        Dim exp As New Exportacao_v2(2023, "123456", New Date(2024, 4, 2), "1.0", True, False, False, "SW", Nothing, Nothing, Nothing, False, Nothing, "600000000")
        Dim json = JObject.Parse(exp.GetSumarios_JSON(New Date(2024, 3, 15)))
        Assert.Equal("02042024|SW|123456|2324|3", ExportacaoTests.Texto(json, "dt_ext", "sw", "uo", "ano_let", "mes"))
        Dim aulas = json("p_esc").Single(Function(e) e("esc").ToString() = "401234")("p_aula").
            Select(Function(a) ExportacaoTests.Texto(a, "dt_aula", "cod_dscpl", "param_dscpl", "formacao", "dur_aula", "doc_atrib") & " " & Lista(a("p_trm"), "trm_cod", "trm_cod_me") & " " &
                               Lista(a("p_doc"), "nif_doc", "nome_doc", "min_doc") & " " & Lista(a("p_alns"), "cod_al_me", "alu_pres", "tp_falta", "just_falta") & " " & Lista(a("p_sum"), "desc_sum")).
            OrderBy(Function(s) s).ToList()

        ' The 5th has no summary: sent without pupils or summary, and its second teacher, the school
        ' itself (600000000), is not listed. The 6th's summary is the school's own: no teacher, "N". The 8th's
        ' teacher has a blank NIF, sent as 0.
        Assert.Equal({
            "04032024 10:00|2001|P1|FG|50|S REG_1-7A:DGE1 123456789:Professora A:50 AL1:S::,AL2:N:2:14 Frações",
            "05032024 11:00|2002||FE|90|S REG_1-7A:DGE1 987654321:Professor B:90 - -",
            "06032024 10:00|2001|P1|FG|50|N REG_1-7A:DGE1 :: AL1:S::,AL2:S:: Revisões",
            "07032024 14:00|9123||FG|100|S PRO_50-11TP:DGE50 987654321:Professor B:100 AL3:N:1: Redes locais",
            "08032024 10:00|2001|P1|FG|50|S REG_1-7A:DGE1 0:Professor C:50 AL1:S::,AL2:S:: Sem NIF"}, aulas)
    End Sub

    ''' <summary>
    ''' Regular class 1 (school 10) with subjects 2001 (shift 1) and 2002 (shift 2), pupils AL1 and
    ''' AL2 (absent on the 4th); professional class 50 with a module lesson of pupil AL3 (absent). The
    ''' school's own NIF is 600000000 (teacher 902).
    ''' </summary>
    Private Shared Sub Carregar()
        Db.Reset()
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 10, "401234")
        Db.Row("regular.D_SubSistema", "Codigo, Activo", "PROFISSIONAL", 1)
        Db.Row("misi.Disciplinas_Igefe", "cod_disciplina, des_disciplina", "9123", "UFCD0123 Redes")
        Db.Row("regular.D_TurmaIgefe", "IdTurma, AppItem, Codigo", 1, 2, "DGE1")
        Db.Row("regular.D_TurmaIgefe", "IdTurma, AppItem, Codigo", 50, 1, "DGE50")
        Db.Row("ident.D_NomeAnoEscolar", "PK_NomeAnoEscolar, Designacao, NomeAbreviadoParaTurma", 11, "7", "7ºano")
        For Each p In {(900, "123456789", "Professora A"), (901, "987654321", "Professor B"), (902, "600000000", "Escola"), (903, "", "Professor C")}
            Db.Row("ident.D_Professor", "PK_Professor, NumeroContribuinte, Nome", p.Item1, p.Item2, p.Item3)
        Next
        For Each a In {1, 2, 3}
            Db.Row("ident.I_IdentAluno", "PK_IdentAluno, ID_IGEFE", a, "AL" & a)
        Next

        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", 1, 10, 11, "A", 2023)
        For Each o In {(1, 1000, 2001, "P1"), (2, 1001, 2002, Nothing)}
            Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Disciplina", o.Item2, o.Item3)
            Db.Row("regular.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular", o.Item1, 1, o.Item2)
            Db.Row("regular.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", o.Item1, o.Item1)
            Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe, CodigoMISI, ParametroDisciplinaMISI, ExportarParaMISI",
                   1, o.Item2, 2, $"{{""cod_disciplina"":""{o.Item3}""}}", o.Item3, o.Item4, 1)
        Next
        Db.Row("regular.C_TipoDisciplinaSecundario", "Pk_TipoDisciplina, Designacao", 1, "Formação Específica")
        Db.Row("regular.C_CorrespondenciaTipoDisciplinasSecundario", "Fk_MatrizCurricular, Fk_TipoDisciplina", 1001, 1)
        ' Matrix row 1000 is listed twice with a type that has no name: its pupils' rows come twice, and are sent once.
        For Each i In {1, 2}
            Db.Row("regular.C_CorrespondenciaTipoDisciplinasSecundario", "Fk_MatrizCurricular, Fk_TipoDisciplina", 1000, 2)
        Next
        For Each m In {1, 2}
            Db.Row("regular.M_Matricula", "PK_Matricula, FK_Aluno, FK_SituacaoDaMatricula", m, m, 1)
            Db.Row("regular.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", 10 + m, m, 1, 1)
        Next
        ' Summary 1 covers its timetable slot; summary 2 is the school's own; shift 2's slot has none.
        Dim sumario = "pk_professorsumario, FK_Professor, FK_OfertaTurno, DataSumario, HoraInicio, HoraTermo, DescricaoSumario, DataGravacao, PresencasRegistadas"
        Db.Row("regular.p_professorsumario", sumario, 1, 900, 1, New Date(2024, 3, 4), "10:00", "10:50", "Frações", New Date(2024, 3, 4, 12, 0, 0), 1)
        Db.Row("regular.p_professorsumario", sumario, 2, 902, 1, New Date(2024, 3, 6), "10:00", "10:50", "Revisões", New Date(2024, 3, 6, 12, 0, 0), 1)
        ' Summary 3's teacher has a blank NIF: the lesson is still exported.
        Db.Row("regular.p_professorsumario", sumario, 3, 903, 1, New Date(2024, 3, 8), "10:00", "10:50", "Sem NIF", New Date(2024, 3, 8, 12, 0, 0), 1)
        Db.Row("regular.M_MatriculaFalta", "fk_linhamatricula, fk_tipofalta, datafalta, horainicio, HoraTermo", 12, 4, New Date(2024, 3, 4), "10:00", "10:50")
        For Each h In {(1, 900, 4, "10:00", "10:50"), (2, 901, 5, "11:00", "12:30"), (2, 902, 5, "11:00", "12:30")}
            Db.Row("regular.M_Horario", "FK_OfertaTurno, FK_Professor, Dia, HoraInicio, HoraTermo", h.Item1, h.Item2, New Date(2024, 3, h.Item3), h.Item4, h.Item5)
        Next

        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, FK_EscolaAgrupamento, AnoLectivo", 50, 15, "TP", 10, 2023)
        Db.Row("profissional.C_MatrizCurricular", "PK_MatrizCurricular, FK_Disciplina", 2000, 600)
        Db.Row("profissional.C_DistribuicaoCurricular", "PK_DistribuicaoCurricular, FK_MatrizCurricular", 3000, 2000)
        Db.Row("profissional.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_DistribuicaoCurricular", 50, 50, 3000)
        Db.Row("profissional.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", 50, 50)
        Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe, ExportarParaMISI", 50, 2000, 1, "{""cod_disciplina"":""4001""}", 1)
        Db.Row("profissional.C_ModuloCurricular", "PK_ModuloCurricular, Codigo, Designacao", 7000, "0123", "Redes")
        Db.Row("profissional.M_DistribuicaoModulo", "PK_DistribuicaoModulo, FK_ModuloCurricular", 7100, 7000)
        Db.Row("profissional.M_Matricula", "PK_Matricula, FK_Aluno", 3, 3)
        Db.Row("profissional.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", 31, 3, 50, 1)
        ' Same summary id as the regular one: the two databases are kept apart.
        Db.Row("profissional.p_professorsumario", "pk_professorsumario, FK_Professor, FK_OfertaTurno, FK_DistribuicaoModulo, DataSumario, HoraInicio, HoraFim, DescricaoSumario, DataGravacao, PresencasRegistadas",
               1, 901, 50, 7100, New Date(2024, 3, 7), "14:00", "15:40", "Redes locais", New Date(2024, 3, 7, 16, 0, 0), 1)
        ' AL3's absence (id 7) of line 31, with its lesson time and type.
        Db.Row("profissional.M_LinhaMatriculaFalta", "PK_LinhaMatriculaFalta, FK_LinhaMatricula, DataFalta", 7, 31, New Date(2024, 3, 7))
        Db.Row("profissional.m_tempotipofalta", "FK_LinhaMatriculaFalta, FK_tipofalta, HoraInicio, HoraTermo", 7, 1, "14:00", "15:40")
        Db.Row("profissional.M_Horario", "FK_OfertaTurno, FK_Professor, Dia, HoraInicio, HoraTermo", 50, 901, New Date(2024, 3, 7), "14:00", "15:40")
    End Sub

End Class
