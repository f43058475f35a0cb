Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class TurmaSalaTests

    ''' <summary>Regular classes (one grouped under another), a professional and a recurrent class.</summary>
    Private Shared Sub Dados()
        Db.Reset()
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 10, "401234")
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 20, "405678")
        Db.Row("ident.D_NomeAnoEscolar", "PK_NomeAnoEscolar, Designacao, NomeAbreviadoParaTurma", 11, "7", "7ºano")
        Db.Row("ident.D_NomeAnoEscolar", "PK_NomeAnoEscolar, Designacao, NomeAbreviadoParaTurma", 14, "10", "10ºano")

        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", 1, 10, 11, "A", 2023)
        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", 2, 10, 11, "B", 2023)
        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", 3, 20, 14, "C", 2023)
        Db.Row("regular.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", 100, 4, "Básico")
        Db.Row("regular.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", 101, 5, "Ciências")
        For Each d In {500, 501, 502}
            Db.Row("regular.C_Disciplina", "PK_Disciplina, NomeExtenso", d, "Disciplina " & d)
        Next
        Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", 1000, 100, 500)
        Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", 1001, 100, 501)
        Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", 1002, 101, 502)
        Dim ofertas = {(1, 1, 1000, 2001), (2, 1, 1001, 2002), (3, 2, 1000, 2001), (4, 3, 1002, 3001)}
        For Each o In ofertas
            Db.Row("regular.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular", o.Item1, o.Item2, o.Item3)
            Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, CodigoMISI, ParametroDisciplinaMISI, ExportarParaMISI",
                   o.Item2, o.Item3, 2, o.Item4, If(o.Item4 = 3001, "P1", Nothing), 1)
        Next
        Db.Row("regular.C_TipoDisciplinaSecundario", "Pk_TipoDisciplina, Designacao", 1, "Formação Específica")
        Db.Row("regular.C_CorrespondenciaTipoDisciplinasSecundario", "Fk_MatrizCurricular, Fk_TipoDisciplina", 1002, 1)
        Db.Row("regular.D_TurmaAgrupadaParaMISI", "FK_TurmaAgrupada, FK_TurmaPrincipal, Regular", 2, 1, 1)
        Db.Row("regular.D_DadosExtraTurma", "FK_Turma, Chave, Valor", 1, 9, "{""NumMinutos"":50}")

        Db.Row("misi.Escolas_MISI", "PK_EscolaMISI", 1)
        Db.Row("profissional.D_Escola", "Cod_Escola, FK_EscolaMISI", 409999, 1)
        Db.Row("profissional.D_AnoLectivo", "Ano, NumMinutosTempoLetivo", 2023, 60D)
        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 50, 15, "TP", 2023)
        Db.Row("profissional.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", 200, 5, "Informática")
        Db.Row("profissional.C_Disciplina", "PK_Disciplina, Cod_MISI, NomeExtenso", 600, 4001, "Programação")
        Db.Row("profissional.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", 2000, 200, 600)
        Db.Row("profissional.C_DistribuicaoCurricular", "PK_DistribuicaoCurricular, FK_MatrizCurricular", 3000, 2000)
        Db.Row("profissional.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_DistribuicaoCurricular, CargaHoraria", 60, 50, 3000, 100)

        Db.Row("recorrente.D_Escola", "CodigoEscola", 408888)
        Db.Row("recorrente.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 70, 16, "R1", 2023)
        Db.Row("recorrente.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", 300, 5, "Recorrente")
        Db.Row("recorrente.C_Disciplina", "PK_Disciplina, Cod_MISI, NomeExtenso", 700, 5001, "Filosofia")
        Db.Row("recorrente.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", 4000, 300, 700)
        Db.Row("recorrente.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular, CargaHoraria", 80, 70, 4000, 3)
    End Sub

    <Fact>
    Public Sub GetTurmaSala_JSON_ExportaCadaEscolaComAsSuasTurmas()
        Dados()
        Dim json = JObject.Parse(New Exportacao(2023, "123456", New Date(2024, 1, 15), "1.0", True, True, False, "SW").GetTurmaSala_JSON())

        Assert.Equal("15012024", json("dt_ext").ToString())
        Assert.Equal("2324", json("ano_let").ToString())
        Dim turmas = json("p_esc").SelectMany(Function(e) e("p_trm_sl").Select(Function(t) (esc:=e("esc").ToString(), t:=t))).ToDictionary(Function(x) x.t("c_trm_sl").ToString())
        Assert.Equal({"PRO_50-11TP", "REC_70-12R1", "REG_1-7A", "REG_3-10C"}, turmas.Keys.OrderBy(Function(k) k))

        Dim reg1 = turmas("REG_1-7A")
        Assert.Equal("401234", reg1.esc)
        Assert.Equal("7º A", reg1.t("des").ToString())
        Assert.Equal(("B3", "BRG", "REG_CURSO_100", 7, 50), (reg1.t("ccl").ToString(), reg1.t("mod").ToString(), reg1.t("cod_crs").ToString(), CInt(reg1.t("ano_esc")), CInt(reg1.t("drc_tl"))))
        Assert.Equal({"2001", "2002"}, reg1.t("p_dscpls").Select(Function(d) d("cod_dscpl").ToString()).OrderBy(Function(c) c))

        Dim reg3 = turmas("REG_3-10C")
        Assert.Equal("405678", reg3.esc)
        Assert.Equal(("S", "RCH", 10, 45), (reg3.t("ccl").ToString(), reg3.t("mod").ToString(), CInt(reg3.t("ano_esc")), CInt(reg3.t("drc_tl"))))
        Assert.Equal(("3001", "P1", "FE"), (reg3.t("p_dscpls")(0)("cod_dscpl").ToString(), reg3.t("p_dscpls")(0)("param_misi").ToString(), reg3.t("p_dscpls")(0)("formacao").ToString()))

        Dim pro = turmas("PRO_50-11TP")
        Assert.Equal(("409999", "CP", 60), (pro.esc, pro.t("mod").ToString(), CInt(pro.t("drc_tl"))))
        Dim rec = turmas("REC_70-12R1")
        Assert.Equal(("408888", "ESR", 45, "5001"), (rec.esc, rec.t("mod").ToString(), CInt(rec.t("drc_tl")), rec.t("p_dscpls")(0)("cod_dscpl").ToString()))
    End Sub

End Class
