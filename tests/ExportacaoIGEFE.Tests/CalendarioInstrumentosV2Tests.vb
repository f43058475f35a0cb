Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The v2 calendar and assessment-instruments exports, through Exportacao_v2, on rows of their own.</summary>
Public Class CalendarioInstrumentosV2Tests

    ''' <summary>
    ''' School 10 ("401234") in 2023: regular classes 1 "A" and 2 "B" (year 11) and 3 "C" (year 12)
    ''' of basic level 4, all with subject 500 of option group 1, and professional class 50 "TP"
    ''' (year 15) with subject 600.
    ''' </summary>
    Private Shared Function Exportacao(semestres As Boolean) As Exportacao_v2
        ' Empties every table first, so each test sees only the rows below plus any it adds after
        ' this call.
        Db.Reset()
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 10, "401234")
        ' Only year 11 gets a name row, yet the assertions still expect ae 8 for class 3 (year 12)
        ' and ae 11 for class 50 (year 15).
        Db.Row("ident.D_NomeAnoEscolar", "PK_NomeAnoEscolar, Designacao", 11, "7")
        Db.Row("regular.C_Curso", "PK_Curso, FK_NivelEnsino", 100, 4)
        Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar", 1000, 100, 500, 1)
        ' Each tuple is class id, year and designation. The offer reuses the class id as its own
        ' id, and every class gets matrix row 1000 and ministry code D500.
        For Each t In {(1, 11, "A"), (2, 11, "B"), (3, 12, "C")}
            Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", t.Item1, 10, t.Item2, t.Item3, 2023)
            Db.Row("regular.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular", t.Item1, t.Item1, 1000)
            ' AppItem is 2 on the regular classes' rows and 1 on the professional class's row
            ' below. The cod_disciplina inside the Igefe JSON is what the instruments export shows
            ' as cod_dscpl.
            Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe, ExportarParaMISI", t.Item1, 1000, 2, "{""cod_disciplina"":""D500""}", 1)
        Next
        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, FK_EscolaAgrupamento, AnoLectivo", 50, 15, "TP", 10, 2023)
        ' The professional offer reaches its subject through matrix row 2000 and distribution
        ' 3000, instead of pointing at the matrix row directly as regular offers do.
        Db.Row("profissional.C_MatrizCurricular", "PK_MatrizCurricular, FK_Disciplina", 2000, 600)
        Db.Row("profissional.C_DistribuicaoCurricular", "PK_DistribuicaoCurricular, FK_MatrizCurricular", 3000, 2000)
        Db.Row("profissional.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_DistribuicaoCurricular", 60, 50, 3000)
        ' The professional class's ministry subject row is kept in the regular schema's table,
        ' keyed by class 50 and matrix row 2000.
        Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe, ExportarParaMISI", 50, 2000, 1, "{""cod_disciplina"":""D600""}", 1)
        ' The expected header values are ano_let "2324" for year 2023, uo "123456", dt_ext
        ' "15012024", sw_ver "1.0" and sw "SW". The semestres argument decides whether the
        ' calendar reads the organisations' periods (key 11) or the three periods (key 10).
        Return New Exportacao_v2(2023, "123456", New Date(2024, 1, 15), "1.0", True, False, False, "SW", Nothing, Nothing, Nothing, semestres, Nothing, "500100200")
    End Function

    ''' <summary>Stores a class's settings entry (key 10: three periods, 11: an organisation's periods).</summary>
    Private Shared Sub Config(bd As String, turma As Integer, chave As Integer, json As String)
        ' Single quotes become double quotes so the tests can write JSON inside VB strings. As a
        ' result, a value can never contain an apostrophe.
        Db.Row(bd & ".D_DadosExtraTurma", "FK_Turma, Chave, Valor", turma, chave, json.Replace("'", """"))
    End Sub

    ''' <summary>
    ''' Flattens every school's p_cal entries into
    ''' "esc|tp_org_esc|tp_cal|ae|mdl|dt_ini_cal|dt_fim_cal" and sorts them ordinally, so the
    ''' export's order doesn't matter. Ordinal order puts ae "11" before "7" because '1' sorts
    ''' before '7'.
    ''' </summary>
    Private Shared Function Calendarios(json As String) As String()
        Return JObject.Parse(json)("p_esc").SelectMany(Function(e) e("p_cal").Select(Function(c) String.Join("|", e("esc"), e("tp_org_esc"), c("tp_cal"), c("ae"), c("mdl"), c("dt_ini_cal"), c("dt_fim_cal")))).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub GetCalendario_JSON_DaUmaEntradaPorTipoAnoEModoDasOrganizacoesEmPeriodosESemestres()
        Dim exp = Exportacao(True)
        ' Organisation 1 (Tipo 0) is expected as PER and organisation 2 (Tipo 1) as SEM.
        Db.Row("ident.Organizacao", "Id, AnoLetivo, Tipo", 1, 2023, 0)
        Db.Row("ident.Organizacao", "Id, AnoLetivo, Tipo", 2, 2023, 1)
        ' Classes 1 and 2 in periods (an intercalar period left out), class 3 and class 50 in semesters.
        Const periodos = "{'IdOrganizacao':1,'Periodos':[{'PeriodoClassico':1,'Inicio':'2023-09-12','Fim':'2023-12-15'},{'PeriodoClassico':2,'Inicio':'2024-01-03','Fim':'2024-06-14'},{'Intercalar':true,'PeriodoClassico':1,'Inicio':'2023-09-01','Fim':'2024-07-01'}]}"
        Config("regular", 1, 11, periodos)
        ' Class 2 shares class 1's year and mode, so both merge into one entry per period. The
        ' first period starts 12092023 (class 1's earlier start) and the second ends 21062024
        ' (class 2's later end).
        Config("regular", 2, 11, periodos.Replace("2023-09-12", "2023-09-15").Replace("2024-06-14", "2024-06-21"))
        Const semestres = "{'IdOrganizacao':2,'Periodos':[{'PeriodoClassico':1,'Inicio':'2023-09-14','Fim':'2024-01-26'},{'PeriodoClassico':3,'Inicio':'2024-01-29','Fim':'2024-06-21'}]}"
        ' Class 3 (ae 8, BRG) and class 50 (ae 11, CP) share dates but give separate entries.
        ' PeriodoClassico 3 is expected as 2_SEM.
        Config("regular", 3, 11, semestres)
        Config("profissional", 50, 11, semestres)

        Dim json = exp.GetCalendario_JSON()
        Assert.Equal("15012024|SW|1.0|123456|2324", String.Join("|", {"dt_ext", "sw", "sw_ver", "uo", "ano_let"}.Select(Function(k) JObject.Parse(json)(k))))
        Assert.Equal({"401234|PER|1_PER|7|BRG|12092023|15122023", "401234|PER|2_PER|7|BRG|03012024|21062024",
                      "401234|SEM|1_SEM|11|CP|14092023|26012024", "401234|SEM|1_SEM|8|BRG|14092023|26012024",
                      "401234|SEM|2_SEM|11|CP|29012024|21062024", "401234|SEM|2_SEM|8|BRG|29012024|21062024"}, Calendarios(json))
    End Sub

    <Fact>
    Public Sub GetCalendario_SemSemestresDaTresPeriodosPorTurmaComOInicioMaisCedoEOFimMaisTarde()
        Dim exp = Exportacao(False)
        Const tres = "{'Inicio1P':'2023-09-12','Fim1P':'2023-12-15','Inicio2P':'2024-01-03','Fim2P':'2024-03-22','Inicio3P':'2024-04-08','Fim3P':'2024-06-14'}"
        Config("regular", 1, 10, tres)
        Config("regular", 2, 10, tres.Replace("2023-09-12", "2023-09-15").Replace("2024-06-14", "2024-06-21"))
        ' Class 50 gets the same dates and its own CP entries with ae 11.
        Config("profissional", 50, 10, tres)
        ' Class 3 has no settings and adds nothing; a settings entry of another key is not read.
        Config("regular", 3, 11, "{'IdOrganizacao':1}")

        ' Year 7's third period takes class 2's later end, 21062024, while class 50 keeps
        ' 14062024.
        Assert.Equal({"401234|PER|1_PER|11|CP|12092023|15122023", "401234|PER|1_PER|7|BRG|12092023|15122023",
                      "401234|PER|2_PER|11|CP|03012024|22032024", "401234|PER|2_PER|7|BRG|03012024|22032024",
                      "401234|PER|3_PER|11|CP|08042024|14062024", "401234|PER|3_PER|7|BRG|08042024|21062024"}, Calendarios(exp.GetCalendario_JSON()))
    End Sub

    <Fact>
    Public Sub GetInstrumentos_JSON_DaCadaTurmaUmaVezECadaDisciplinaEProfessorComOsSeusInstrumentos()
        Dim exp = Exportacao(False)
        ' Teacher 902, used below, has no row here, so no entry of theirs is expected.
        Db.Row("ident.D_Professor", "PK_Professor, NumeroContribuinte", 900, "123456789")
        Db.Row("ident.D_Professor", "PK_Professor, NumeroContribuinte", 901, "987654321")
        Db.Row("ident.D_CriteriosAvalV2Instrumentos", "Id, Instrumento", 1, "Teste")
        ' These two instruments are expected with tp_instr TES and APR. Instrument 99 has no row,
        ' so its criterion gives nothing.
        Db.Row("ident.D_CriteriosAvalV2Instrumentos", "Id, Instrumento", 2, "Apresentação Oral")
        ' Criteria of teacher 900 in class 1 (instrument 99 is unknown, so that row is dropped).
        For Each c In {(New Date(2023, 10, 10), 1), (New Date(2023, 11, 20), 2), (New Date(2023, 12, 1), 99)}
            Db.Row("ident.D_CriteriosAvalV2Avaliacao", "IdTurma, IdDisciplina, IdGrupo, IdProfessor, Data, IdInstrumento", 1, 500, 1, 900, c.Item1, c.Item2)
        Next
        ' Tests of teacher 901 in class 1, of teacher 902 (no tax number known) and in class 2,
        ' whose subject has no ministry code ("{}"), and a professional test in class 50.
        Const teste = "FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, AplicacaoOrigem, FK_Professor, Data, DescricaoInstrumento"
        Db.Row("regular.p_professorteste", teste, 1, 500, 1, 2, 901, New Date(2023, 10, 20), "QUESTIONARIO")
        Db.Row("regular.p_professorteste", teste, 1, 500, 1, 2, 901, New Date(2023, 11, 3), "Visita de estudo")
        Db.Row("regular.p_professorteste", teste, 1, 500, 1, 2, 902, New Date(2023, 11, 4), "Teste")
        ' This test is not expected in the output, because the next statement empties class 2's
        ' Igefe JSON before the export runs.
        Db.Row("regular.p_professorteste", teste, 2, 500, 1, 2, 900, New Date(2023, 11, 5), "Teste")
        Db.Run("update regular.D_DisciplinaTurmaMISI set Igefe = '{}' where FK_Turma = 2")
        Db.Row("regular.p_professorteste", teste, 50, 600, Nothing, 1, 901, New Date(2024, 2, 2), "Relatório")
        ' Gives class 1 the trm_cod_me ME1; class 50 has none.
        Db.Row("regular.D_TurmaIgefe", "IdTurma, AppItem, Codigo", 1, 2, "ME1")

        Dim json = JObject.Parse(exp.GetInstrumentos_JSON())
        Assert.Equal("15012024|SW|1.0|123456|2324", String.Join("|", {"dt_ext", "sw", "sw_ver", "uo", "ano_let"}.Select(Function(k) json(k))))
        Dim turmas = json("p_esc").Single()("p_trm")
        Assert.Equal("401234", json("p_esc")(0)("esc").ToString())
        ' A missing trm_cod_me gives Nothing through ?., which & turns into "", hence
        ' "PRO_50-11TP|". Class 1 appears once, though it has both criteria and tests.
        Assert.Equal({"PRO_50-11TP|", "REG_1-7A|ME1"}, turmas.Select(Function(t) t("trm_cod").ToString() & "|" & t("trm_cod_me")?.ToString()).OrderBy(Function(s) s, StringComparer.Ordinal))
        Dim disciplinas = turmas.SelectMany(Function(t) t("p_dscpl").Select(Function(d) String.Join("|", t("trm_cod"), d("cod_dscpl"), d("nif_doc")) & ":" &
            String.Join(";", d("p_instr").Select(Function(i) String.Join("|", i("tp_instr"), i("des_instr"), i("dt_instr"))).OrderBy(Function(s) s, StringComparer.Ordinal)))).OrderBy(Function(s) s, StringComparer.Ordinal)
        ' Class 1's entries are split by teacher NIF. "Visita de estudo" has an empty tp_instr,
        ' and "QST|…" sorts before "|Visita…" because 'Q' precedes '|' ordinally.
        Assert.Equal({"PRO_50-11TP|D600|987654321:REL|Relatório|02022024",
                      "REG_1-7A|D500|123456789:APR|Apresentação Oral|20112023;TES|Teste|10102023",
                      "REG_1-7A|D500|987654321:QST|QUESTIONARIO|20102023;|Visita de estudo|03112023"}, disciplinas)
    End Sub

End Class
