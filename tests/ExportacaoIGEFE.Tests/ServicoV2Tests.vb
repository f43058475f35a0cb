Imports System.Data
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports Xunit

''' <summary>The v2 service (IGEFEAlunosService_v2): the zip of the export files and their sending.</summary>
Public Class ServicoV2Tests

    ''' <summary>
    ''' The rows of the v2 students test, with the school and its year, the professional subsystem
    ''' running, and in class 1 a summary of a lesson, the class's periods and an assessment test.
    ''' </summary>
    Private Shared Sub Carregar()
        AlunoV2Tests.Carregar()
        Db.Row("regular.D_SubSistema", "Codigo", "PROFISSIONAL")
        Db.Row("ident.D_Escola", "PK_Escola, Nif, CodigoEscola", 1, 500100200, "123456")
        Db.Run("update ident.D_AnoLectivo set P1DataFim = @p0, P2DataFim = @p1", New Date(2023, 12, 15), New Date(2024, 3, 22))
        Db.Row("ident.D_Professor", "PK_Professor, NumeroContribuinte, Nome", 7, "123456789", "Rita")
        Db.Row("regular.p_professorsumario", "pk_professorsumario, FK_Professor, FK_OfertaTurno, DataSumario, HoraInicio, HoraTermo, DescricaoSumario, DataGravacao",
               1, 7, 1, New Date(2024, 1, 10), "10:00", "10:50", "Frações", New Date(2024, 1, 10, 11, 0, 0))
        Db.Row("regular.D_DadosExtraTurma", "FK_Turma, Chave, Valor", 1, 10,
               "{""Inicio1P"":""2023-09-12"",""Fim1P"":""2023-12-15"",""Inicio2P"":""2024-01-03"",""Fim2P"":""2024-03-22"",""Inicio3P"":""2024-04-08"",""Fim3P"":""2024-06-14""}")
        Db.Row("regular.p_professorteste", "FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, AplicacaoOrigem, FK_Professor, Data, DescricaoInstrumento",
               1, 500, 0, 2, 7, New Date(2024, 2, 5), "Teste")
    End Sub

    ''' <summary>The five files as Exportacao_v2 gives them on the rows, by their names in the zip.</summary>
    Private Shared Function Ficheiros() As Dictionary(Of String, String)
        Dim momentos = InovarDal.DataAcessFactorys.OrganizacaoFactory.GetAllPeriodosOrganizacoesDisponiveis(2023)
        momentos.RemoveAll(Function(m) m.Intercalar)
        Dim exp As New Exportacao_v2(2023, "123456", Now, "2.0", True, False, False, "SW", New Date(2023, 12, 15), New Date(2024, 3, 22), New Date(2024, 6, 14), False, momentos, "500100200")
        Return New Dictionary(Of String, String) From {{"AlunosV25.json", exp.GetAluno_JSON()}, {"MatriculasV25.json", exp.GetMatricula_JSON()},
            {"SumariosV25.json", exp.GetSumarios_JSON(New Date(2024, 1, 15))}, {"CalendariosV25.json", exp.GetCalendario_JSON()}, {"InstrumentosV25.json", exp.GetInstrumentos_JSON()}}
    End Function

    <Fact>
    Public Sub GerarZip_CadaEntradaEOFicheiroDaExportacao()
        Carregar()
        Dim zip = ServicoV1Tests.Entradas(IGEFEAlunosService_v2.GerarZip(1, Now, "2.0", 123456, 2023, "2023-24", True, True, True, True, True, New Date(2024, 1, 15), "ana", "SW"))

        Assert.Equal(Ficheiros(), zip)
        ' Each file holds the rows: the students, and school 401234's enrolments, lesson, periods and test.
        Assert.Contains("""nome"":""Ana""", zip("AlunosV25.json"))
        Assert.All(zip.Keys.Skip(1), Sub(k) Assert.Contains("""esc"":""401234""", zip(k)))
    End Sub

    <Fact>
    Public Sub GerarZip_SoOsFicheirosEscolhidos()
        Carregar()
        Dim zip = ServicoV1Tests.Entradas(IGEFEAlunosService_v2.GerarZip(1, Now, "2.0", 123456, 2023, "2023-24", False, True, False, True, False, New Date(2024, 1, 15), "ana", "SW"))
        Assert.Equal({"CalendariosV25.json", "MatriculasV25.json"}, zip.Keys.OrderBy(Function(k) k))
    End Sub

    ''' <summary>Sends every file to the service stand-in, on a free port.</summary>
    Private Shared Function Enviar() As Tuple(Of String, Boolean, Byte())
        Return ServicoV1Tests.ComServico(Function() IGEFEAlunosService_v2.EnviarFicheiros(1, Now, "2.0", 123456, 2023, "2023-24", True, True, True, True, True, New Date(2024, 1, 15), "f.zip", "ana", "SW"))
    End Function

    <Fact>
    Public Sub EnviarFicheiros_RegistaOsAlunosSemCodigoEEnviaCadaFicheiro()
        Carregar()
        Db.Run("update ident.I_IdentAluno set ID_IGEFE = null where NumeroProcesso in (1001, 1003)")
        Dim r = Enviar()

        ' Ana and Carla get a code, stored with their identity; Eva (identity card only) is not sent.
        Assert.Matches("^1001=ME\d{8},1002=IG2,1003=ME\d{8},1004=IG4,1005=IG5$", ServicoV1Tests.IdIgefe())
        For Each linha In {"calendário gerado.", "alunos gerado com 4 registos.", "matriculas gerado com 4 registos.", "sumários gerado com 1 registos de aula.", "instrumentos de avaliação gerado."}
            Assert.Contains("Ficheiro de " & linha, r.Item1)
        Next
        Assert.True(r.Item2)
        ' What was sent, with the new codes, is each file as the export now gives it.
        Assert.Equal(Ficheiros(), ServicoV1Tests.Entradas(r.Item3))
    End Sub

    <Fact>
    Public Sub EnviarFicheiros_AlunoRecusadoFicaDeFora()
        Carregar()
        Db.Run("update ident.I_IdentAluno set ID_IGEFE = null, SEXO = null where NumeroProcesso = 1003")
        Dim r = Enviar()

        Assert.Contains(String.Join(Environment.NewLine, "Erros de preparação de envio de alunos:", "1003 - Carla", "Campos obrigatórios em falta: sexo"), r.Item1)
        Assert.False(r.Item2)
        ' Carla, still with no code, is left out of the students and enrolments sent.
        Assert.Equal("1003=", ServicoV1Tests.IdIgefe().Split(","c)(2))
        Assert.Contains("Ficheiro de alunos gerado com 3 registos.", r.Item1)
        Assert.Contains("Ficheiro de matriculas gerado com 3 registos.", r.Item1)
        Dim zip = ServicoV1Tests.Entradas(r.Item3)
        Assert.DoesNotContain("Carla", zip("AlunosV25.json"))
        Assert.DoesNotContain("""cod_al_me"":""""", zip("MatriculasV25.json"))
    End Sub

End Class
