Imports System.Data
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The secondary finalists (IGEFEAlunosService) and the service settings (IGEFEAlunosConfig).</summary>
Public Class FinalistasConfigTests

    ''' <summary>
    ''' Year-12 classes of school 10 (code 401234): regular Ana (concluded), Bruno (not) and Carla
    ''' (code cleared); professional Duarte (with an average) and Ana again (without one).
    ''' </summary>
    Private Shared Sub Carregar()
        Db.Reset()
        Db.Row("regular.D_SubSistema", "Codigo", "PROFISSIONAL")
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscola", 10, "401234")
        ' Each tuple is (identity key, ID_IGEFE), and NumeroProcesso is 1000 plus the key, so keys
        ' 1 to 4 become processes 1001 to 1004.
        For Each a In {(1, "A1"), (2, "A2"), (3, ""), (4, "A4")}
            Db.Row("ident.I_IdentAluno", "PK_IdentAluno, NumeroProcesso, ID_IGEFE", a.Item1, 1000 + a.Item1, a.Item2)
        Next
        ' Both schemas get curricular offer 1 and shift 1 on class 1, so every enrolment line
        ' below, regular or professional, reaches class 1 through shift 1.
        For Each esquema In {"regular", "profissional"}
            Db.Row(esquema & ".M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma", 1, 1)
            Db.Row(esquema & ".M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", 1, 1)
        Next
        ' The regular class points at the school through FK_Escola and the professional one
        ' through FK_EscolaAgrupamento; both use key 10 (code 401234) and year 2023.
        Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, AnoLectivo", 1, 10, 16, 2023)
        Db.Row("profissional.M_Turma", "PK_Turma, FK_EscolaAgrupamento, FK_Ano, AnoLectivo", 1, 10, 16, 2023)
        ' Tuples are (enrolment and pupil key, FK_AvaliacaoMatricula): keys 1 and 3 share value 3,
        ' and key 2 has 1.
        For Each m In {(1, 3), (2, 1), (3, 3)}
            Db.Row("regular.M_Matricula", "PK_Matricula, FK_Aluno", m.Item1, m.Item1)
            Db.Row("regular.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno", m.Item1, m.Item1, 1)
            Db.Row("regular.M_AvaliacaoMatriculaTurma", "FK_Turma, FK_Matricula, FK_AvaliacaoMatricula", 1, m.Item1, m.Item2)
        Next
        ' The typed Decimal? in the second tuple gives pupil 1's professional enrolment a null
        ' MediaCurso, while pupil 4 gets 14.5.
        For Each m In {(4, 14.5D), (1, CType(Nothing, Decimal?))}
            Db.Row("profissional.M_Matricula", "PK_Matricula, FK_Aluno", m.Item1, m.Item1)
            Db.Row("profissional.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno", m.Item1, m.Item1, 1)
            Db.Row("profissional.M_Habilitacao", "FK_Matricula, MediaCurso", m.Item1, m.Item2)
        Next
    End Sub

    ''' <summary>
    ''' Flattens p_esc into "school:code=concluiu;…" per school, with schools joined by commas in
    ''' document order; sorting pupils by cod_al_me keeps the string independent of export order.
    ''' </summary>
    Private Shared Function Alunos(esc As IEnumerable(Of JToken)) As String
        Return String.Join(",", esc.Select(Function(e) e("esc").ToString() & ":" & String.Join(";", e("p_alns").OrderBy(Function(a) a("cod_al_me").ToString()).Select(Function(a) a("cod_al_me").ToString() & "=" & a("concluiu").ToString()))))
    End Function

    <Fact>
    Public Sub GetFinalistasSecundario_DaCadaAlunoUmaVezComSeConcluiu()
        Carregar()
        ' Bruno, not concluded in the regular class (read first), concluded the professional course.
        Db.Row("profissional.M_Matricula", "PK_Matricula, FK_Aluno", 2, 2)
        Db.Row("profissional.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno", 2, 2, 1)
        Db.Row("profissional.M_Habilitacao", "FK_Matricula, MediaCurso", 2, 12D)
        Dim escolas = IGEFEAlunosService.GetFinalistasSecundario(2023)

        ' A1 stays True although Ana's professional enrolment has a null average, so one
        ' concluding row is enough; pupil 3's row is absent, and each pupil appears once.
        Assert.Equal({"401234:A1=True;A2=True;A4=True"}, escolas.Select(Function(e) e.esc & ":" & String.Join(";", e.p_alns.OrderBy(Function(a) a.cod_al_me).Select(Function(a) a.cod_al_me & "=" & a.concluiu))))
        ' No class is of 2024, so the result is an empty sequence rather than an error.
        Assert.Empty(IGEFEAlunosService.GetFinalistasSecundario(2024))
    End Sub

    <Fact>
    Public Sub EnviarFinalistasSecundario_GuardaOEnvioNoLog()
        Carregar()
        ' Two decoy log rows for school 10: a 2023 send already marked deleted and a live 2022
        ' send; the Single() below fails if either is returned for 2023.
        Db.Row("regular.ExportacaoFinalistasIGEFELog", "IdEscola, AnoLetivo, DeletedOn", 10, 2023, Now)
        Db.Row("regular.ExportacaoFinalistasIGEFELog", "IdEscola, AnoLetivo", 10, 2022)
        Dim r = ServicoV1Tests.ComServico(Function() IGEFEAlunosService.EnviarFinalistasSecundario(10, "401234", 2023, "SW", "1.0", "Ana", "ana", "1.2.3.4"))
        Assert.Equal((True, "Operação concluída com sucesso"), (r.IsValid, r.Message))

        ' The deleted send and the other year's are left out.
        Dim log = IGEFEAlunosService.GetLogEnvioFinalistasSecundario(10, 2023).Single()
        Assert.Equal("True|True|Ana|1.2.3.4|1.0", String.Join("|", log.Enviou, log.EnviouComSucesso, log.Utilizador, log.IP, log.VersaoSoftware))
        Assert.Contains("Dados enviados com 3 alunos.", log.RelatorioEnvioFicheiro)
        Assert.Contains("STATUS: OK - alunos_finalistas da UO 401234 recebido", log.RelatorioEnvioFicheiro)
        ' Dados holds the zip that was sent; Entradas unpacks it so the AlunosFinalistas.json
        ' entry can be parsed.
        Dim dados = JObject.Parse(ServicoV1Tests.Entradas(log.Dados)("AlunosFinalistas.json"))
        ' Year 2023 is sent as ano_let 2324, the last two digits of the start and end years.
        Assert.Equal("SW|1.0|401234|2324", String.Join("|", dados("sw"), dados("sw_ver"), dados("uo"), dados("ano_let")))
        ' Without the extra professional enrolment of the first test, Bruno stays False here.
        Assert.Equal("401234:A1=True;A2=False;A4=True", Alunos(dados("p_esc")))
        ' RelatorioEnvio holds the service reply as UTF-8 JSON bytes, whose Success flag must be
        ' true.
        Assert.True(JObject.Parse(Text.Encoding.UTF8.GetString(log.RelatorioEnvio))("Success").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub SetConfig_GuardaAPermissaoERegistaAMudanca()
        Db.Reset()
        ' After a reset, with no settings row yet, the permission reads as False.
        Assert.False(IGEFEAlunosConfig.GetConfig("ana", "1.2.3.4").PermEnvioFinalistas)
        IGEFEAlunosConfig.SetConfig(True, "ana", "1.2.3.4")
        IGEFEAlunosConfig.SetConfig(True, "ana", "1.2.3.4")

        ' The setting is not per user: a different user and IP read the True that ana saved.
        Assert.True(IGEFEAlunosConfig.GetConfig("rui", "1.2.3.5").PermEnvioFinalistas)
        ' Only the change is logged, once.
        Assert.Equal("ana|AUTORIZACAO ENVIO FINALISTAS SECUNDARIO AO IGEFE|Autorizou: True",
                     String.Join(";", SQL.Q(BdItem.Regular, "select Utilizador, Accao, Texto from D_Log").Rows.Cast(Of DataRow)().Select(Function(l) String.Join("|", l.ItemArray))))
    End Sub

End Class
