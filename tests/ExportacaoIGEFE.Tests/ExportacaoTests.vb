Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The v1 exports, through Exportacao, on the rows of Dados.</summary>
Public Class ExportacaoTests

    ''' <summary>The given fields of a JSON object, joined with "|".</summary>
    Friend Shared Function Texto(j As JToken, ParamArray chaves() As String) As String
        ' A missing field gives Nothing through ?., which String.Join writes as an empty part, as
        ' in Ana's "2001|TN|31072024||".
        Return String.Join("|", chaves.Select(Function(c) j(c)?.ToString()))
    End Function

    <Fact>
    Public Sub GetTurmaSala_JSON_ExportaCadaEscolaComAsSuasTurmas()
        Dim json = JObject.Parse(Dados.Exportacao().GetTurmaSala_JSON())

        Assert.Equal("15012024|1.0|123456|2324", Texto(json, "dt_ext", "sw_ver", "uo", "ano_let"))
        ' Flattens schools into their classes keyed by c_trm_sl, keeping the school code.
        ' ToDictionary throws on a repeated code, so each class must appear once.
        Dim turmas = json("p_esc").SelectMany(Function(e) e("p_trm_sl").Select(Function(t) (esc:=e("esc").ToString(), t:=t))).ToDictionary(Function(x) x.t("c_trm_sl").ToString())
        ' Class 2 is absent because it is grouped under class 1.
        Assert.Equal({"PRO_50-11TP", "REC_70-12R1", "REG_1-7A", "REG_3-10C", "REG_4-8D"}, turmas.Keys.OrderBy(Function(k) k))

        Dim reg1 = turmas("REG_1-7A")
        Assert.Equal("401234", reg1.esc)
        ' Class 1 gets 50 minutes from its settings row, and course 100 at level 4.
        Assert.Equal("7º A|B3|BRG|REG_CURSO_100|7|50", Texto(reg1.t, "des", "ccl", "mod", "cod_crs", "ano_esc", "drc_tl"))
        Assert.Equal({"2001", "2002"}, reg1.t("p_dscpls").Select(Function(d) d("cod_dscpl").ToString()).OrderBy(Function(c) c))
        Dim reg3 = turmas("REG_3-10C")
        Assert.Equal("405678", reg3.esc)
        ' Class 3 has no minutes entry and is expected with 45.
        Assert.Equal("S|RCH|10|45", Texto(reg3.t, "ccl", "mod", "ano_esc", "drc_tl"))
        Assert.Equal("3001|P1|FE", Texto(reg3.t("p_dscpls")(0), "cod_dscpl", "param_misi", "formacao"))
        Assert.Equal(("409999", "CP|60"), (turmas("PRO_50-11TP").esc, Texto(turmas("PRO_50-11TP").t, "mod", "drc_tl")))
        ' The recurrent class is expected under school 408888, with ESR, 45 minutes and subject
        ' code 5001.
        Assert.Equal(("408888", "ESR|45|5001"), (turmas("REC_70-12R1").esc, Texto(turmas("REC_70-12R1").t, "mod", "drc_tl") & "|" & turmas("REC_70-12R1").t("p_dscpls")(0)("cod_dscpl").ToString()))
    End Sub

    <Fact>
    Public Sub GetPlanoCurricular_JSON_DaOsCursosEDisciplinasDeCadaEscola()
        Dim exp = Dados.Exportacao()
        ' The professional class joins school 405678, which also has a regular secondary course.
        Db.Run("update profissional.M_Turma set FK_EscolaAgrupamento = 20")
        Dim escolas = JObject.Parse(exp.GetPlanoCurricular_JSON())("p_esc").ToDictionary(Function(e) e("esc").ToString())
        ' School 409999 no longer appears, since its only class moved to 405678.
        Assert.Equal({"401234", "405678", "408888"}, escolas.Keys.OrderBy(Function(k) k))

        Dim e1 = escolas("401234")
        ' Courses 100 and 102 share level 4, so one cycle entry lists both.
        Assert.Equal("B3|BRG", Texto(e1("p_ccl").Single(), "ccl", "mod"))
        Assert.Equal({"REG_CURSO_100", "REG_CURSO_102"}, e1("p_ccl")(0)("p_crs").Select(Function(c) c("cod_crs").ToString()))
        ' Discipline 500 is reached through two matrix rows, and listed once.
        Assert.Equal({"2001|Disciplina 500", "2002|Disciplina 501"}, e1("p_dscpls").Select(Function(d) Texto(d, "cod_dscpl", "des_dscpl")))
        Dim anos = e1("crs_dscpls").Select(Function(c) c("cod_crs").ToString() & ":" & String.Join(";", c("p_ae").Select(Function(a) a("ae").ToString() & "=" & String.Join(",", a("dscpls_p_crs").Select(Function(d) d("cod_dscpl"))))))
        ' Course 102 is taught only in class 4 (year 8), with the shared code 2001.
        Assert.Equal({"REG_CURSO_100:7=2001,2002", "REG_CURSO_102:8=2001"}, anos)

        Dim e2 = escolas("405678")
        Assert.Equal("3001|P1|FE", Texto(e2("p_dscpls")(0), "cod_dscpl", "param_misi", "formacao"))
        ' Each type of the same level lists its own courses.
        Assert.Equal({"S|RCH:REG_CURSO_101", "S|CP:PRO_CURSO_200"}, e2("p_ccl").Select(Function(c) Texto(c, "ccl", "mod") & ":" & String.Join(",", c("p_crs").Select(Function(r) r("cod_crs")))))
        ' Index 1 relies on the professional course coming after the regular one.
        Assert.Equal("S|CP|PRO_CURSO_200", Texto(e2("crs_dscpls")(1), "ccl", "mod", "cod_crs"))
        Assert.Equal("S|ESR|REC_CURSO_300", Texto(escolas("408888")("crs_dscpls").Single(), "ccl", "mod", "cod_crs"))
    End Sub

    <Fact>
    Public Sub GetProfessor_JSON_DaCadaProfessorComAsSuasTurmasUmaVez()
        Dim escolas = JObject.Parse(Dados.Exportacao().GetProfessor_JSON())("p_esc").ToDictionary(Function(e) e("esc").ToString())
        ' School 405678 is absent because class 3's offer has no teacher.
        Assert.Equal({"401234", "408888", "409999"}, escolas.Keys.OrderBy(Function(k) k))

        ' Classes 1 and 2 are one grouped class, so the lesson lists it once, beside class 4.
        Dim tl = escolas("401234")("p_prfs").Single(Function(p) p("nif").ToString() = "123456789")("p_tls").Single()
        ' Load 4 and dates 15092023 to 30062024 come from teacher 900's regular shifts.
        Assert.Equal("4|S|2001|15092023|30062024", Texto(tl, "n_tl", "let", "cod_dscpl", "dt_inicio", "dt_fim"))
        Assert.Equal({"REG_1-7A|B3|BRG|7", "REG_4-8D|B3|BRG|8"}, tl("p_trm_sl").Select(Function(t) Texto(t, "c_trm_sl", "trm_ccl", "trm_mdl", "trm_ae")))

        Dim pro = escolas("409999")("p_prfs").Single()
        Assert.Equal("987654321|100|PRO_50-11TP|CP", Texto(pro, "nif") & "|" & Texto(pro("p_tls").Single(), "n_tl") & "|" & Texto(pro("p_tls")(0)("p_trm_sl").Single(), "c_trm_sl", "trm_mdl"))
        Dim rec = escolas("408888")("p_prfs").Single()
        ' Teacher 900's recurrent lesson is listed under the recurrent school, apart from the
        ' regular one.
        Assert.Equal("123456789|REC_70-12R1|ESR", Texto(rec, "nif") & "|" & Texto(rec("p_tls").Single()("p_trm_sl").Single(), "c_trm_sl", "trm_mdl"))
    End Sub

    Private Shared Function ExportarAlunos() As Dictionary(Of String, (esc As String, a As JToken))
        Dim json = JObject.Parse(Dados.Exportacao().GetAluno_JSON())
        Assert.Equal("15012024|1.0|SW|123456|2324", Texto(json, "dt_ext", "sw_ver", "sw", "uo", "ano_let"))
        ' Keys students by name, each paired with its school code.
        Return json("p_esc").SelectMany(Function(e) e("p_alns").Select(Function(a) (esc:=e("esc").ToString(), a:=a))).ToDictionary(Function(x) x.a("nome").ToString())
    End Function

    Private Shared Function Documentos(a As JToken) As String
        Return String.Join(",", a("p_dis").Select(Function(d) Texto(d, "di", "n_di")))
    End Function

    Private Shared Function Disciplinas(a As JToken) As String
        ' Gives "class:subject;subject" per class, each subject as cod_dscpl, tp_avrb, dt_avrb,
        ' param_misi and formacao.
        Return String.Join(",", a("trm_p_alu").Select(Function(t) t("c_trm_sl").ToString() & ":" & String.Join(";", t("dscpls_trm").Select(Function(d) Texto(d, "cod_dscpl", "tp_avrb", "dt_avrb", "param_misi", "formacao")))))
    End Function

    <Fact>
    Public Sub GetAluno_JSON_DaOsAlunosDeCadaEscolaComTurmasEDisciplinas()
        Dim alunos = ExportarAlunos()
        Assert.Equal({"Ana", "Bruno", "Carla", "Duarte"}, alunos.Keys.OrderBy(Function(k) k))

        Dim ana = alunos("Ana")
        Assert.Equal("401234", ana.esc)
        ' Ana's NEE 1 is expected as "S" and her ASE "1A" as "A".
        Assert.Equal("IG1|1001|MA|04032012|F|PT|0123|045|S|A|M1|B3|BRG|REG|REG_CURSO_100|7", Texto(ana.a, "cod_al_me", "n_proc", "sit_esc", "dt_nasc", "gen", "nac", "cp4", "cp3", "nee", "ase", "n_mtrc", "ccl", "mdl", "tp_crs", "cod_crs", "ae"))
        Assert.Equal("NIF|234567890,PAS|X123", Documentos(ana.a))
        Assert.Equal("BII|12345678|912345678|mae@x.pt|198765432", Texto(ana.a, "di_ee", "n_di_ee", "contato_ee", "email_ee", "nif_ee"))
        Assert.Equal("REG_1-7A:2001|TN|31072024||;2002|TN|31072024||", Disciplinas(ana.a))

        Dim bruno = alunos("Bruno")
        Assert.Equal(("405678", "BR|0000|000|S|RCH|10"), (bruno.esc, Texto(bruno.a, "nac", "cp4", "cp3", "ccl", "mdl", "ae")))
        ' The per-student parameter replaces the class's P1.
        Assert.Equal("REG_3-10C:3001|CO|31072024|PARAM_ALUNO|FE", Disciplinas(bruno.a))

        Dim carla = alunos("Carla")
        Assert.Equal(("409999", "S|CP|CP|PRO_CURSO_200|11"), (carla.esc, Texto(carla.a, "ccl", "mdl", "tp_crs", "cod_crs", "ae")))
        Assert.Equal("PRO_50-11TP:4001|MA|10092023||FG", Disciplinas(carla.a))
    End Sub

    <Fact>
    Public Sub GetAluno_JSON_TurmaProfissionalAgrupadaLevaOParametroDoAluno()
        Dim exp = Dados.Exportacao()
        ' Carla's class 50 is grouped under class 51, and her subject has a parameter of her own.
        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 51, 15, "TQ", 2023)
        Db.Row("regular.D_TurmaAgrupadaParaMISI", "FK_TurmaAgrupada, FK_TurmaPrincipal, Profissional", 50, 51, 1)
        ' Explicit key 99 lets the student parameter row below refer to this row. FK_Matricula 10
        ' is Carla's professional enrolment.
        Db.Row("regular.D_DisciplinaTurmaMISI", "PK_DisciplinaTurmaMISI, FK_Turma, FK_MatrizCurricular, AppItem", 99, 50, 2000, 1)
        Db.Row("regular.D_DisciplinaTurmaMISIAluno", "FK_DisciplinaTurmaMISI, FK_Matricula, NomeParametro", 99, 10, "PARAM_PRO")

        Dim carla = JObject.Parse(exp.GetAluno_JSON())("p_esc").SelectMany(Function(e) e("p_alns")).Single(Function(a) a("nome").ToString() = "Carla")
        ' Carla's class is exported under the principal class 51's code, with her own parameter.
        Assert.Equal("PRO_51-11TQ:4001|MA|10092023|PARAM_PRO|FG", Disciplinas(carla))
    End Sub

    <Fact>
    Public Sub GetAluno_JSON_EscolheDocumentosESituacao()
        Dim alunos = ExportarAlunos()
        ' A birth certificate (CED) is sent only when there is no NIF; a document "0" is sent empty.
        Assert.Equal("CED|C55", Documentos(alunos("Bruno").a))
        Assert.Equal("NIF|255555555", Documentos(alunos("Duarte").a))
        ' Carla's NIF comes first, then her empty BII.
        Assert.Equal("NIF|245678901,BII|", Documentos(alunos("Carla").a))
        ' A guardian document that is not a citizen card is sent as CAC; the landline stands in for a bad mobile.
        Assert.Equal("CAC|AB12CD|221234567", Texto(alunos("Carla").a, "di_ee", "n_di_ee", "contato_ee"))
        ' A dropped-out enrolment is exported as AB on its own date, and keeps it at the year's end.
        Assert.Equal("AB", Texto(alunos("Duarte").a, "sit_esc"))
        Assert.Equal("REG_1-7A:2001|AB|01022024||", Disciplinas(alunos("Duarte").a))
    End Sub

End Class
