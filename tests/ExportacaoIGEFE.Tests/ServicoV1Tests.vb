Imports System.Data
Imports System.IO
Imports System.IO.Compression
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The v1 service (IGEFEAlunosService): export records and logs, zip, sending, code clearing.</summary>
Public Class ServicoV1Tests

    ''' <summary>The rows of Dados, with the professional and recurrent subsystems running.</summary>
    Friend Shared Function Exportacao() As Exportacao
        Dim exp = Dados.Exportacao()
        Db.Row("regular.D_SubSistema", "Codigo", "PROFISSIONAL")
        Db.Row("regular.D_SubSistema", "Codigo", "RECORRENTE")
        Return exp
    End Function

    ''' <summary>
    ''' Unpacks an in-memory zip into entry name → full text; ZipArchiveEntry.Name drops any folder
    ''' path, and ToDictionary throws if two entries end in the same name.
    ''' </summary>
    Friend Shared Function Entradas(zip As Byte()) As Dictionary(Of String, String)
        Using a As New ZipArchive(New MemoryStream(zip))
            Return a.Entries.ToDictionary(Function(e) e.Name, Function(e) New StreamReader(e.Open()).ReadToEnd())
        End Using
    End Function

    ''' <summary>The call's result, made with IGEFE_URL pointing at the service stand-in on a free port.</summary>
    Friend Shared Function ComServico(Of T)(chamada As Func(Of T)) As T
        ' The Finally clears IGEFE_URL before the Using disposes the service, even when the call
        ' throws, so later tests never see the address of a stopped service.
        Using servico = IgefeService.Start()
            Environment.SetEnvironmentVariable("IGEFE_URL", servico.Url)
            Try
                Return chamada()
            Finally
                Environment.SetEnvironmentVariable("IGEFE_URL", Nothing)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Lists every identity row as NumeroProcesso=ID_IGEFE, ordered by process; a null code becomes
    ''' empty through ToString, giving e.g. "1003=".
    ''' </summary>
    Friend Shared Function IdIgefe() As String
        Return String.Join(",", SQL.Q(BdItem.Ident, "select NumeroProcesso, ID_IGEFE from I_IdentAluno order by 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "=" & r(1).ToString()))
    End Function

    ''' <summary>
    ''' Removing dt_ext lets two exports built at different moments compare equal on everything
    ''' else.
    ''' </summary>
    Private Shared Function SemData(json As String) As String
        Dim j = JObject.Parse(json)
        j.Remove("dt_ext")
        Return j.ToString()
    End Function

    <Fact>
    Public Sub GravaExportacaoELog_LeAsExportacoesEOsFicheirosGuardados()
        Db.Reset()
        Db.Row("ident.D_Escola", "PK_Escola, Nif, CodigoEscola", 10, 600000001, "409000")
        ' Saving twice for the same school and year returns the same id: the second save updates
        ' that record, and its code 401234 is what is read back.
        Dim id = IGEFEAlunosService.GravaExportacaoIGEFE(10, 2023, "0", "ana (1.2.3.4)")
        Assert.Equal(id, IGEFEAlunosService.GravaExportacaoIGEFE(10, 2023, "401234", "rui (1.2.3.5)"))
        Dim zip = {CByte(1), CByte(2)}, pdf = {CByte(3)}
        ' The fourth argument comes back as EnvioComSucesso (False here, True for the second log);
        ' TemFicheiro and TemRelatorioErros are True only for this log, which passes both byte
        ' arrays.
        Dim primeiro = IGEFEAlunosService.GravaExportacaoIGEFELOG(id, "1.0", True, False, pdf, "falhou", zip, "a.zip", "1.2.3.4", "ana", "ana (1.2.3.4)")
        ' The pause gives the two logs distinct times, so the newest-first order asserted below is
        ' decided.
        Threading.Thread.Sleep(20)
        Dim segundo = IGEFEAlunosService.GravaExportacaoIGEFELOG(id, "1.1", True, True, Nothing, "STATUS: OK", Nothing, "b.zip", "1.2.3.5", "rui", "rui (1.2.3.5)")

        Dim dados = IGEFEAlunosService.DaDadosExportacaoIGEFE(10, 2023)
        ' Year 2023 comes back as AnoLetivo "2023-24".
        Assert.Equal((id, "401234", "2023-24"), (dados.IdExportacao, dados.CodEscola, dados.AnoLetivo))
        ' The newest send comes first; only the first stored a zip and an error report.
        Assert.Equal({$"{segundo}|1.1|b.zip|rui|True|False|False|STATUS: OK", $"{primeiro}|1.0|a.zip|ana|False|True|True|falhou"},
                     dados.Logs.Select(Function(l) String.Join("|", l.Id, l.VersaoSoftware, l.NomeFicheiro, l.Utilizador, l.EnvioComSucesso, l.TemFicheiro, l.TemRelatorioErros, l.RelatorioEnvioFicheiro)))
        Assert.Equal(zip, IGEFEAlunosService.GetFicheiroLog(primeiro))
        Assert.Equal(pdf, IGEFEAlunosService.GetFicheiroLogErros(primeiro))
        ' A log saved with Nothing for the zip returns Nothing, not an empty array.
        Assert.Null(IGEFEAlunosService.GetFicheiroLog(segundo))
        ' With no code of its own stored, the school's code is used.
        IGEFEAlunosService.GravaExportacaoIGEFE(10, 2023, "0", "ana (1.2.3.4)")
        ' 409000 is the CodigoEscola of school 10's D_Escola row, so saving "0" again replaced the
        ' stored 401234.
        Assert.Equal("409000", IGEFEAlunosService.DaDadosExportacaoIGEFE(10, 2023).CodEscola)
    End Sub

    <Fact>
    Public Sub GerarZip_TemUmaEntradaPorFicheiroEscolhido()
        Dim exp = Exportacao()
        ' The boolean flags choose the files; compared with EnviarFicheiros below, only the fifth
        ' flag adds AlunosFinalistas.json.
        Dim zip = Entradas(IGEFEAlunosService.GerarZip(10, Now, "1.0", 123456, 2023, "2023-24", True, False, True, False, True, "ana", "SW"))

        Assert.Equal({"Alunos.json", "AlunosFinalistas.json", "TurmaSala.json"}, zip.Keys.OrderBy(Function(k) k))
        Assert.Equal(SemData(exp.GetAluno_JSON()), SemData(zip("Alunos.json")))
        Assert.Equal(SemData(exp.GetTurmaSala_JSON()), SemData(zip("TurmaSala.json")))
        Assert.Equal("SW|1.0", ExportacaoTests.Texto(JObject.Parse(zip("AlunosFinalistas.json")), "sw", "sw_ver"))
        ' An empty string means the validation found nothing to report for school 123456 in 2023.
        Assert.Equal("", IGEFEAlunosService.ValidaEscolasAExportar(123456, 2023))
    End Sub

    <Fact>
    Public Sub EnviarFicheiros_RegistaOsAlunosEEnviaCadaFicheiro()
        Exportacao()
        Db.Run("update ident.I_IdentAluno set NOME = null where NumeroProcesso = 1004")
        Dim r = ComServico(Function() IGEFEAlunosService.EnviarFicheiros(10, Now, "1.0", 123456, 2023, "2023-24", True, True, True, True, False, "f.zip", "ana", "SW"))

        ' Carla gets a new code; Ana and Bruno keep theirs; Duarte, with no name, is refused and not sent.
        Assert.Matches("^1001=IG1,1002=IG2,1003=ME\d{8},1004=$", IdIgefe())
        Assert.Contains("1004 - : Campos obrigatórios em falta: nome", r.Item1)
        Assert.Contains("Ficheiro gerado com 3 alunos.", r.Item1)
        ' Each of the four chosen files gets its own OK status line from the service, under its
        ' IGEFE file name.
        For Each f In {"alunos", "planos_curriculares", "professores", "turmas_salas"}
            Assert.Contains($"STATUS: OK - {f} da UO 123456 recebido", r.Item1)
        Next
        ' Item2 is True although one pupil was refused, so a refused registration alone does not
        ' mark the send as failed.
        Assert.True(r.Item2)
        Dim zip = Entradas(r.Item3)
        Assert.Equal({"Alunos.json", "PlanoCurricular.json", "Professor.json", "TurmaSala.json"}, zip.Keys.OrderBy(Function(k) k))
        ' Only processes 1001 to 1003 are in the Alunos.json that was sent; the refused 1004 is
        ' left out.
        Assert.Equal({"1001", "1002", "1003"}, JObject.Parse(zip("Alunos.json"))("p_esc").SelectMany(Function(e) e("p_alns")).Select(Function(a) a("n_proc").ToString()).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub SendNewStudents_RegistaSoOsAlunosDados()
        Dim alunos = Exportacao().GetAluno()
        ' Only Duarte (regular, no code yet) is given; Carla, professional and without a code, is not.
        alunos.p_esc.ForEach(Sub(e) e.p_alns.RemoveAll(Function(a) a.n_proc <> "1004"))
        ' SendNewStudents returns the pupils it handled; the result keeps only 1004, the one pupil
        ' passed in.
        Dim r = ComServico(Function() EXP_Aluno_IGEFE_Preparacao.PreExportacao.SendNewStudents(alunos))

        ' Carla (1003) keeps no code only because she was filtered out of the input; 1001 and 1002
        ' keep IG1 and IG2.
        Assert.Matches("^1001=IG1,1002=IG2,1003=,1004=ME\d{8}$", IdIgefe())
        Assert.Equal({"1004"}, r.alunos.p_esc.SelectMany(Function(e) e.p_alns).Select(Function(a) a.n_proc))
    End Sub

    <Fact>
    Public Sub DeleteIDIGEFE_LimpaOsCodigosDosProcessosDados()
        Exportacao()
        ' Codes are cleared by process number: 1001 and 1003 lose theirs, and 1002 keeps IG2.
        IGEFEAlunosService.DeleteIDIGEFE(New List(Of Integer) From {1001, 1003}, 7, "ana", "1.2.3.4")
        ' An empty list clears no code and writes no log line: only the entry for log 7 appears
        ' below.
        IGEFEAlunosService.DeleteIDIGEFE(New List(Of Integer), 8, "ana", "1.2.3.4")

        Assert.Equal("1001=,1002=IG2,1003=,1004=", IdIgefe())
        ' string_agg joins every log text with ';', so a result with no ';' means exactly one log
        ' row was written.
        Assert.Equal("Apagou PKExportacaoIGEFELog: 7", SQL.Q(BdItem.Regular, "select string_agg(Texto, ';') from D_Log").Rows(0)(0).ToString())
    End Sub

End Class
