Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The v2 students and enrolments export, through Exportacao_v2, on rows of school year 2023.</summary>
Public Class AlunoV2Tests

    Private Shared ReadOnly Fim1P As New Date(2023, 12, 15), Fim2P As New Date(2024, 3, 22), Fim3P As New Date(2024, 6, 14)

    Private Shared Function Exportacao(Optional semestres As Boolean = False) As Exportacao_v2
        Dim momentos = InovarDal.DataAcessFactorys.OrganizacaoFactory.GetAllPeriodosOrganizacoesDisponiveis(2023)
        momentos.RemoveAll(Function(m) m.Intercalar)
        Return New Exportacao_v2(2023, "123456", New Date(2024, 1, 15), "2.0", True, False, False, "SW", Fim1P, Fim2P, Fim3P, semestres, momentos, "500100200")
    End Function

    ''' <summary>Each subject (by code) of each class: class code and ministry code, then subject, state, date and grades.</summary>
    Private Shared Function Turmas(a As JToken) As String
        Return String.Join(" ", a("trm_p_alu").Select(Function(t) ExportacaoTests.Texto(t, "trm_cod", "trm_cod_me", "dt_ini_trm", "dt_fim_trm") & ":" &
            String.Join(";", t("dscpls_trm").OrderBy(Function(d) d("cod_dscpl").ToString()).Select(Function(d) ExportacaoTests.Texto(d, "cod_dscpl", "tp_avrb", "dt_avrb", "formacao") & "=" &
                String.Join(",", If(d("dscpls_trm_avl"), New JArray()).Select(Function(v) ExportacaoTests.Texto(v, "val_avl", "tp_avl", "dt_avl")))))))
    End Function

    Friend Shared Sub Carregar()
        Db.Reset()
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 10, "401234")
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 20, "405678")
        For Each a In {(11, "7"), (12, "8"), (14, "10"), (15, "11")}
            Db.Row("ident.D_NomeAnoEscolar", "PK_NomeAnoEscolar, Designacao", a.Item1, a.Item2)
        Next
        Db.Row("ident.D_AnoLectivo", "FK_Escola, Ano, P3DataFim", 1, 2023, Fim3P)
        For Each p In {(1, 0, 1, New Date(2023, 9, 12), New Date(2024, 1, 26)), (2, 1, 0, New Date(2023, 11, 6), New Date(2023, 11, 10)), (3, 0, 3, New Date(2024, 1, 29), Fim3P)}
            Db.Row("ident.D_OrganizacaoPeriodo", "Id, IdOrganizacao, Intercalar, PeriodoClassico, Inicio, Fim", p.Item1, 1, CShort(p.Item2), p.Item3, p.Item4, p.Item5)
        Next
        Db.Row("ident.Organizacao", "Id, AnoLetivo, Tipo", 1, 2023, 1)
        Db.Row("misi.Nacionalidade_Misi", "PK_NacionalidadeMISI, Sigla", 5, "PT ")
        Db.Row("misi.Nacionalidade_Misi", "PK_NacionalidadeMISI, Sigla", 6, "BR")
        Db.Row("misi.T_Codigos_Postais", "Id, Codigo, CP3, Localidade", 7, "1000", "1", "Lisboa")
        Db.Row("misi.Disciplinas_Igefe", "cod_disciplina, des_disciplina", "5349", "UFCD0349 Ambiente e segurança")

        ' Regular: class 1 (7th year, school 10) with two subjects, class 3 (10th year, school 20) with one.
        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", 1, 10, 11, "A", 2023)
        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", 3, 20, 14, "C", 2023)
        Db.Row("regular.C_Curso", "PK_Curso, FK_NivelEnsino, Codigo_Interno", 100, 4, "1")
        Db.Row("regular.C_Curso", "PK_Curso, FK_NivelEnsino, Codigo_Interno", 101, 5, "200")
        Db.Row("regular.C_TipoDisciplinaSecundario", "Pk_TipoDisciplina, Designacao", 1, "Formação Específica")
        Db.Row("regular.C_CorrespondenciaTipoDisciplinasSecundario", "Fk_MatrizCurricular, Fk_TipoDisciplina", 1002, 1)
        ' Offer/shift and matrix row, class, course, subject, IGEFE subject.
        For Each o In {(1, 1, 100, 500, "91"), (2, 1, 100, 501, "92"), (3, 3, 101, 502, "93")}
            Dim matriz = 1000 + o.Item1 - 1
            Db.Row("regular.C_Disciplina", "PK_Disciplina", o.Item4)
            Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar", matriz, o.Item3, o.Item4, 0)
            Db.Row("regular.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular", o.Item1, o.Item2, matriz)
            Db.Row("regular.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", o.Item1, o.Item1)
            Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe, ExportarParaMISI", o.Item2, matriz, 2,
                   "{""cod_disciplina"":""" & o.Item5 & """,""des_disciplina"":""D" & o.Item4 & """}", 1)
        Next
        Db.Row("regular.D_TurmaIgefe", "IdTurma, AppItem, Codigo", 1, 2, "DGE1")

        ' Students: Ana (7th year, citizen card with its series, guardian, consent, contacts, period
        ' grades), Bruno (10th year, passport, no guardian, final grade), Duarte (7th year, dropped
        ' out), Eva (identity card only, which is not sent) and Carla (professional, module grades).
        Const aluno = "PK_IdentAluno, NumeroProcesso, NOME, SEXO, ID_Nacionalidade, ID_NaturalidadePais, ID_Codigo_Postal, ID_TipoDocIdent, OutroDocIdent, Nascimento, NFiscal, ID_IGEFE"
        Db.Row("ident.I_IdentAluno", aluno, 1, 1001, "Ana", "F", 5, 6, 7, 5, "11111111 1ZZ2", New Date(2012, 3, 4), 234567890, "IG1")
        Db.Run("update ident.I_IdentAluno set ValidadeDocIdent = @p0, N_BENEF = 'SNS1', SubsidioNumero = 'SS1', TELEFONE1 = '213000000', EMAIL = 'ana@x.pt', RESIDENCIA = 'Rua A' where PK_IdentAluno = 1", New Date(2030, 1, 1))
        Db.Row("ident.I_IdentAluno", aluno, 2, 1002, "Bruno", "M", 6, 6, 0, 3, "P123", New Date(2008, 5, 6), Nothing, "IG2")
        Db.Row("ident.I_IdentAluno", aluno, 4, 1004, "Duarte", "M", 5, 5, 0, 55, "C55", New Date(2012, 1, 2), Nothing, "IG4")
        Db.Row("ident.I_IdentAluno", aluno, 5, 1005, "Eva", "F", 5, 5, 0, 1, "12345678", New Date(2012, 1, 2), 255555555, "IG5")
        Db.Row("ident.I_IdentAluno", aluno, 3, 1003, "Carla", "F", 5, 5, 0, 4, "R99", New Date(2006, 7, 8), Nothing, "IG3")
        Db.Row("ident.D_EncarregadoEducacao", "PK_EncarregadoEducacao, Nome, Sexo, DataNascimento, Residencia, Fk_CodigoPostal, Fk_Naturalidade, Fk_Nacionalidade, Telemovel, Telefone, Email, IdTipoDoc, DocIdent, NIF, Tipo",
               1, "Maria", "F", New Date(1980, 5, 6), "Rua A", 7, 6, 5, "912345678", "212345678", "mae@x.pt", 5, "22222222 3XY4", 198765432, 2)
        Db.Row("ident.D_ConsentimentoEE", "IdEE, AppItem, CodigoConsentimento", 1, 2, "IMG")
        Const matricula = "PK_Matricula, FK_Aluno, FK_EncarregadoEducacao, FK_Nivel, FK_SituacaoDaMatricula, DataMatricula, DataSituacaoDaMatricula, EscalaoAse, TransitaExtenso"
        Db.Row("regular.M_Matricula", matricula, 1, 1, 1, 11, 1, New Date(2023, 9, 1), Nothing, "A", "Transita")
        Db.Row("regular.M_Matricula", matricula, 2, 2, Nothing, 14, 1, New Date(2023, 9, 14), Nothing, Nothing, Nothing)
        Db.Row("regular.M_Matricula", matricula, 4, 4, Nothing, 11, 4, New Date(2023, 9, 1), New Date(2024, 2, 1), Nothing, Nothing)
        Db.Row("regular.M_Matricula", matricula, 5, 5, Nothing, 11, 1, New Date(2023, 9, 1), Nothing, Nothing, "Transita")
        ' Enrolment line, enrolment, shift.
        For Each l In {(1, 1, 1), (2, 1, 2), (3, 2, 3), (4, 4, 1), (5, 5, 1)}
            Db.Row("regular.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", l.Item1, l.Item2, l.Item3, 1)
        Next
        ' Ana: three period grades in subject 500 and a negative final exam grade in subject 501; Bruno: internal and subject final grades.
        Db.Row("regular.M_LinhaMatriculaNotas", "PK_LinhaMatriculaNota, FK_LinhaMatricula, Nota1P, Nota2P, Nota3P", 1, 1, "3", "Sat", "4")
        Db.Row("regular.M_Exame", "FK_Matricula, FK_Disciplina, NotaFinal", 1, 501, "2")
        Db.Row("regular.M_LinhaMatriculaNotas", "PK_LinhaMatriculaNota, FK_LinhaMatricula, Nota1P, NotaCF", 3, 3, "14", "16")
        Db.Row("regular.M_LinhaMatriculaNotasSecundario", "Fk_LinhaMatriculaNotas, FK_Avaliacao, Nota_CFD", 3, 1, "17")
        ' Ana's grades by semester moment (read when the school uses semesters).
        For Each n In {(1, 1, "2"), (2, 3, "5")}
            Db.Row("regular.Avaliacao", "NotaId, Disciplina, Turma, Momento, Actividade, AnoLectivo, AplicacaoOrigem", n.Item1, "{""IdDisciplina"":500,""IdGrupo"":0,""IdTipo"":0}", "1", n.Item2, "Avaliacao", 2023, 2)
            Db.Row("regular.AvaliacaoNotas", "Id, Aluno, Valor", n.Item1, "1", n.Item3)
        Next

        ' Professional: class 50 (11th year) with no school group, so it takes the school's own code.
        Db.Row("misi.Escolas_MISI", "PK_EscolaMISI", 1)
        Db.Row("profissional.D_Escola", "Cod_Escola, FK_EscolaMISI", 409999, 1)
        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 50, 15, "TP", 2023)
        Db.Row("profissional.C_Curso", "PK_Curso, FK_NivelEnsino", 200, 5)
        Db.Row("profissional.C_Disciplina", "PK_Disciplina", 600)
        Db.Row("profissional.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_ComponenteFormacao", 2000, 200, 600, 9)
        Db.Row("profissional.C_DistribuicaoCurricular", "PK_DistribuicaoCurricular, FK_MatrizCurricular", 3000, 2000)
        Db.Row("profissional.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_DistribuicaoCurricular", 60, 50, 3000)
        Db.Row("profissional.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", 60, 60)
        Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe", 50, 2000, 1, "{""cod_disciplina"":""--""}")
        Db.Row("profissional.D_EncarregadoEducacao", "PK_EncarregadoEducacao, Nome, TipoDocumentoIdentificacao, DocIdent, Telefone, Tipo", 5, "Pai", 3, "PX1", "221234567", 1)
        Db.Row("ident.D_ConsentimentoEE", "IdEE, AppItem, CodigoConsentimento", 5, 1, "SMS")
        Db.Row("profissional.M_Matricula", "PK_Matricula, FK_Aluno, EncarregadoEducacao, DataMatricula", 10, 3, 5, New Date(2023, 9, 10))
        Db.Row("profissional.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula, ClassificacaoFinal", 10, 10, 60, 1, 14)
        Db.Row("profissional.C_ModuloCurricular", "PK_ModuloCurricular, Codigo", 70, "0349")
        Db.Row("profissional.M_DistribuicaoModulo", "PK_DistribuicaoModulo, FK_ModuloCurricular, CargaHoraria", 80, 70, 25)
        Db.Row("profissional.M_LinhaMatriculaModulo", "FK_LinhaMatricula, FK_DistribuicaoModulo, Nota, DataNota", 10, 80, "15", New Date(2024, 1, 20))
    End Sub

    <Fact>
    Public Sub GetAlunoEGetMatricula_JSON_DaoOsAlunosEAsMatriculasDeCadaEscola()
        Carregar()
        Dim exp = Exportacao()
        Dim alunos = JObject.Parse(exp.GetAluno_JSON())
        Assert.Equal("15012024|SW|2.0|123456|2324", ExportacaoTests.Texto(alunos, "dt_ext", "sw", "sw_ver", "uo", "ano_let"))
        Dim porNome = alunos("p_alns").ToDictionary(Function(a) a("nome").ToString())
        Assert.Equal({"Ana", "Bruno", "Carla", "Duarte"}, porNome.Keys.OrderBy(Function(k) k))

        Dim ana = porNome("Ana")
        Assert.Equal("IG1|1001|04032012|F|BR|PT|N", ExportacaoTests.Texto(ana, "cod_al_me", "num_al_ext", "dt_nasc", "sexo", "pais_nasc", "nac", "anonimizacao"))
        Assert.Equal("CAC|11111111|1ZZ2|234567890|SS1|SNS1|01012030|PT", ExportacaoTests.Texto(ana("p_dis").Single(), "tp_di", "n_di", "n_di_cd", "nif", "niss", "sns", "dt_val_di", "pais_emi_di"))
        Assert.Equal("1|PT|Rua A|1000|001|Lisboa", ExportacaoTests.Texto(ana("p_mor").Single(), "tp_mor", "pais_mor", "morada", "cp4", "cp3", "local_mor"))
        Assert.Equal({"TLF_RES|213000000", "EML|ana@x.pt"}, ana("p_con").Select(Function(c) ExportacaoTests.Texto(c, "tp_con", "val_con")))
        Dim mae = ana("p_ee").Single()
        Assert.Equal("Maria|06051980|F|BR|PT|01092023|31082024|MAE", ExportacaoTests.Texto(mae, "nome_ee", "dt_nasc_ee", "sexo_ee", "pais_nasc_ee", "nac_ee", "dt_ini_ee", "dt_fim_ee", "tp_rel_ee"))
        Assert.Equal("CAC|22222222|3XY4|198765432", ExportacaoTests.Texto(mae("p_dis_ee").Single(), "tp_di_ee", "n_di_ee", "n_di_ee_cd", "nif_ee"))
        Assert.Equal("Rua A|1000|001|Lisboa", ExportacaoTests.Texto(mae("p_mor_ee").Single(), "morada_ee", "cp4_ee", "cp3_ee", "local_mor_ee"))
        ' The mobile stands in for the landline; the consent is on the default platform from the enrolment to the year's end.
        Assert.Equal("TLM|912345678", ExportacaoTests.Texto(mae("p_con_ee").Single(), "tp_con_ee", "val_con_ee"))
        Assert.Equal("INOVARALUNOS|IMG|01092023|31082024", ExportacaoTests.Texto(mae("p_cns_ee").Single(), "plf_cns", "tp_cns", "dt_ini_cns", "dt_fim_cns"))
        Dim pai = porNome("Carla")("p_ee").Single()
        Assert.Equal("Pai|PAI|PAS|PX1|TLF_RES|221234567|SMS", ExportacaoTests.Texto(pai, "nome_ee", "tp_rel_ee") & "|" & ExportacaoTests.Texto(pai("p_dis_ee").Single(), "tp_di_ee", "n_di_ee") & "|" &
                     ExportacaoTests.Texto(pai("p_con_ee").Single(), "tp_con_ee", "val_con_ee") & "|" & pai("p_cns_ee").Single()("tp_cns").ToString())

        Dim matriculas = JObject.Parse(exp.GetMatricula_JSON())
        Assert.Equal("15012024|SW|2.0|123456|2324", ExportacaoTests.Texto(matriculas, "dt_ext", "sw", "sw_ver", "uo", "ano_let"))
        Dim escolas = matriculas("p_esc").ToDictionary(Function(e) e("esc").ToString(), Function(e) e("p_alns").ToDictionary(Function(a) a("cod_al_me").ToString()))
        Assert.Equal({"401234", "405678", "409999"}, escolas.Keys.OrderBy(Function(k) k))
        Assert.Equal({"IG1", "IG4"}, escolas("401234").Keys.OrderBy(Function(k) k))

        Dim mAna = escolas("401234")("IG1")
        Assert.Equal("MA|01092023|31082024|B3|7|BRG|REG|ASE|ASE_A", ExportacaoTests.Texto(mAna, "sit_esc", "dt_ini_al_esc", "dt_fim_al_esc", "ccl", "ae", "mdl", "cod_crs") & "|" & ExportacaoTests.Texto(mAna("prf_p_alu").Single(), "tp_prf_alu", "val_prl_alu"))
        Assert.Equal("B3|7|BRG|REG|REG_CURSO_100", ExportacaoTests.Texto(mAna("trm_p_alu")(0)("trm_p_crs").Single(), "trm_ccl", "trm_ae", "trm_mdl", "trm_tp_crs", "trm_cod_crs"))
        ' Period grades on each period's end, the year's end as a transition; a negative exam grade fails the subject.
        Assert.Equal("REG_1-7A|DGE1|01092023|31082024:91|CO|31072024|=3|QTA|15122023,Sat|QLA|22032024,4|QTA|14062024;92|NC|31072024|=2|QTA|15062024", Turmas(mAna))
        ' Duarte dropped out: his enrolment's state and date reach the class and its subjects.
        Assert.Equal("EF|REG_1-7A|DGE1|01092023|01022024:91|EF|01022024|=", ExportacaoTests.Texto(escolas("401234")("IG4"), "sit_esc") & "|" & Turmas(escolas("401234")("IG4")))
        Dim mBruno = escolas("405678")("IG2")
        Assert.Equal("S|10|RCH|CT", ExportacaoTests.Texto(mBruno, "ccl", "ae", "mdl", "area_rch"))
        Assert.Equal("REG_3-10C||14092023|31082024:93|CO|31072024|FE=14|QTA|15122023,17|QTA|14062024", Turmas(mBruno))
        ' The professional class has no school group, so it takes the school's own code; its module grades go to the module's IGEFE subject.
        Dim mCarla = escolas("409999")("IG3")
        Assert.Equal("S|11|CP|CP|PRO_CURSO_200", ExportacaoTests.Texto(mCarla, "ccl", "ae", "mdl", "cod_crs") & "|" & mCarla("trm_p_alu")(0)("trm_p_crs")(0)("trm_cod_crs").ToString())
        Assert.Equal("PRO_50-11TP||10092023|31082024:5349|MA|10092023|FG=15|QTA|20012024,14|QTA|14062024", Turmas(mCarla))
    End Sub

    <Fact>
    Public Sub GetAlunoEMatriculas_SeguemSituacaoMomentosEDocumentos()
        Carregar()
        ' Bruno moves out, Ana's second subject is annulled, and the school uses semesters.
        Db.Run("update regular.M_Matricula set FK_SituacaoDaMatricula = 3 where PK_Matricula = 2")
        ' Bruno's secondary course has a text internal code, which names no area.
        Db.Run("update regular.C_Curso set Codigo_Interno = 'CSE' where PK_Curso = 101")
        Db.Run("update regular.M_LinhaMatricula set FK_SituacaoMatricula = 2, DataSituacao = @p0 where PK_LinhaMatricula = 2", New Date(2024, 1, 10))
        ' Ana also takes a subject taught by training units (UFCD), graded per module.
        Db.Row("regular.C_Disciplina", "PK_Disciplina", 503)
        Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar", 1003, 100, 503, 0)
        Db.Row("regular.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular", 4, 1, 1003)
        Db.Row("regular.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", 4, 4)
        Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, Igefe, ExportarParaMISI", 1, 1003, 2, "{""cod_disciplina"":""--""}", 1)
        Db.Row("regular.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", 6, 1, 4, 1)
        Db.Row("regular.C_MatrizModuloVocacional", "PK_MatrizModuloVocacional, FK_MatrizCurricular, Cod", 900, 1003, "0349")
        Db.Row("regular.V_LinhaMatriculaModuloVocacional", "FK_LinhaMatricula, FK_MatrizModuloVocacional", 6, 900)
        Db.Row("regular.Avaliacao", "NotaId, Disciplina, Modulo, Data, Actividade, AnoLectivo, AplicacaoOrigem", 3, "1003", "900", New Date(2024, 2, 2), "Modulo", 2023, 2)
        Db.Row("regular.AvaliacaoNotas", "Id, Aluno, Valor", 3, "1", "12")
        ' Carla's class 50 is grouped under class 51, and her subject has a parameter of her own.
        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 51, 15, "TQ", 2023)
        Db.Row("regular.D_TurmaAgrupadaParaMISI", "FK_TurmaAgrupada, FK_TurmaPrincipal, Profissional", 50, 51, 1)
        Db.Run("insert into regular.D_DisciplinaTurmaMISIAluno (FK_DisciplinaTurmaMISI, FK_Matricula, NomeParametro) " &
               "select PK_DisciplinaTurmaMISI, 10, 'PARAM_PRO' from regular.D_DisciplinaTurmaMISI where FK_Turma = 50")
        Dim r = Exportacao(semestres:=True).GetAlunoEMatriculas()

        ' A student with no document the ministry takes (an identity card) is left out of both files.
        Assert.DoesNotContain(r.Item1.p_alns, Function(a) a.nome = "Eva")
        Assert.DoesNotContain(r.Item2.p_esc.SelectMany(Function(e) e.p_alns), Function(a) a.cod_al_me = "IG5")
        Dim matriculas = JObject.Parse(Global.ServiceStack.Text.StringExtensions.ToJson(r.Item2))("p_esc").SelectMany(Function(e) e("p_alns")).ToDictionary(Function(a) a("cod_al_me").ToString())
        ' Semester grades on each moment's end (the interim one left out), the last on the year's end; the annulled subject on its own date.
        ' The subject by training units is sent as each unit's IGEFE subject, with its module grade.
        Assert.Equal("REG_1-7A|DGE1|01092023|31082024:5349|CO|31072024|=12|QTA|02022024;91|CO|31072024|=2|QTA|26012024,5|QTA|14062024;92|AM|10012024|=", Turmas(matriculas("IG1")))
        ' A transferred student is sent with no classes, and with no area.
        Assert.Equal("TR||", ExportacaoTests.Texto(matriculas("IG2"), "sit_esc", "trm_p_alu", "area_rch"))
        Dim carla = matriculas("IG3")("trm_p_alu").Single()
        Assert.Equal("PRO_51-11TQ|PARAM_PRO", carla("trm_cod").ToString() & "|" & carla("dscpls_trm").Single()("param_dscpl").ToString())
    End Sub

    <Fact>
    Public Sub GetMatricula_JSON_SituacaoGlobalNaDataDaMatricula()
        Carregar()
        ' Bruno's enrolment ends on 1 March; his subject line keeps an earlier date of its own.
        Db.Run("update regular.M_Matricula set FK_SituacaoDaMatricula = 4, DataSituacaoDaMatricula = @p0 where PK_Matricula = 2", New Date(2024, 3, 1))
        Db.Run("update regular.M_LinhaMatricula set DataSituacao = @p0 where PK_LinhaMatricula = 3", New Date(2024, 1, 10))
        Dim bruno = JObject.Parse(Exportacao().GetMatricula_JSON())("p_esc").SelectMany(Function(e) e("p_alns")).Single(Function(a) a("cod_al_me").ToString() = "IG2")

        Assert.Equal("EF|01032024", bruno("sit_esc").ToString() & "|" & bruno("trm_p_alu").Single()("dt_fim_trm").ToString())
    End Sub

End Class
