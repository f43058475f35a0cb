' Builds a ZIP archive in memory holding up to five JSON exports for one school year: students,
' enrolments, lesson summaries, school calendar and assessment instruments. GerarZip only
' serializes each selected export and archives it. EnviarFicheiros also validates the students,
' submits each export through AlunosManager, archives the exact JSON that was sent, and returns a
' log text with an overall success flag. Both methods set up Exportacao_v2 the same way, from the
' school record, the year, the semester rule and the non-intercalary evaluation periods.
' AddAsJsonToZip encodes the text as UTF-8, and AddFileToZip writes one entry; all entries must be
' written before Finish is called.
Imports ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Aulas_v2
Imports InovarServices.EXP_Pessoal_IGEFE
Imports IgefeLIB
Imports IgefeLIB.Services
Imports ICSharpCode.SharpZipLib.Zip
Imports InovarDal.DALIDENT
Public Class IGEFEAlunosService_v2
    ''' <summary>
    ''' Shared placeholder discipline built once. Every read returns the same instance, so a change
    ''' made by one caller is seen by all callers.
    ''' </summary>
    Public Shared Property DisciplinaPorModulos As Models.Disciplina = New Models.Disciplina() With {
        .cod_disciplina = "--",
        .des_disciplina = "Disciplina por UFCD"
    }

    ''' <summary>
    ''' Entry names inside the archive. Both methods use the same names, so an archive has the same
    ''' layout whichever method builds it.
    ''' </summary>
    Private Const NOMEFICHEIRO_Alunos As String = "AlunosV25.json"
    Private Const NOMEFICHEIRO_Matriculas As String = "MatriculasV25.json"
    Private Const NOMEFICHEIRO_Sumarios As String = "SumariosV25.json"
    Private Const NOMEFICHEIRO_Calendario As String = "CalendariosV25.json"
    Private Const NOMEFICHEIRO_Instrumentos As String = "InstrumentosV25.json"

    ''' <summary>
    ''' Returns the archive bytes, with entries in a fixed order: students, enrolments, summaries,
    ''' calendar, instruments. Only selected exports whose JSON is not Nothing become entries. If no
    ''' flag is set, the archive holds no entries. dExp is passed only to the summaries export.
    ''' </summary>
    Public Shared Function GerarZip(IDEscola As Integer, dataExp As DateTime, versaoSoftware As String, codigoEscola As Integer, anoEconomico As Integer, anoLetivoText As String,
                                              FichAlunos As Boolean, FichMatriculas As Boolean, FichSumarios As Boolean, FichCalendario As Boolean, FichInstrumentos As Boolean,
                                              dExp As DateTime, LogUtilizadorIP As String, SW As String) As Byte()


        Dim escola As New InovarDal.DALIDENT.Escola(IDEscola)
        Dim objAnoLectivo As New InovarDal.DALIDENT.AnoLectivo(AnoLectivo.Columns.Ano, anoEconomico)
        ' Semesters apply only when the school uses them, has a start year above zero, and the
        ' export year is not earlier than that year. For example, with a start year of 2020, year
        ' 2019 gives False and 2021 gives True.
        Dim bUsaSemestres As Boolean = escola.UsaSemestres AndAlso (escola.AnoInicialSemestres > 0) AndAlso Not (anoEconomico < escola.AnoInicialSemestres)
        Dim momentosAvaliacao As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo) = InovarDal.DataAcessFactorys.OrganizacaoFactory.GetAllPeriodosOrganizacoesDisponiveis(anoEconomico)
        ' Only the non-intercalary periods are kept.
        momentosAvaliacao.RemoveAll(Function(x) x.Intercalar)

        Dim pessoal As New FicheiroIGEFEService


        ' The export timestamp is DateTime.Now, taken at call time, not dataExp.
        Dim exportacao As New Exportacao_v2(anoEconomico, codigoEscola.ToString(), DateTime.Now, versaoSoftware,
                                            InovarServices.SubSistema.TemProfissional(False),
                                            InovarServices.SubSistema.TemRecorrente(),
                                            InovarServices.SubSistema.TemEfa(), SW,
                                            objAnoLectivo.P1DataFim, objAnoLectivo.P2DataFim, objAnoLectivo.P3DataFim, bUsaSemestres, momentosAvaliacao, escola.Nif)


        Dim fileCompressedBytes As Byte()
        Using msfileCompressed As New IO.MemoryStream()

            Using zipFileCompressed As New ZipOutputStream(msfileCompressed)
                ' Disposing the zip stream then leaves the MemoryStream open, so its contents can
                ' still be read after the zip Using block ends. Level 9 is the strongest
                ' compression.
                zipFileCompressed.IsStreamOwner = False
                zipFileCompressed.SetLevel(9)

                'Alunos
                If FichAlunos Then
                    ' Each getter returns a JSON string. Nothing means no entry is written for
                    ' that export.
                    AddAsJsonToZip(zipFileCompressed, exportacao.GetAluno_JSON(), NOMEFICHEIRO_Alunos)
                End If

                'Matriculas
                If FichMatriculas Then
                    AddAsJsonToZip(zipFileCompressed, exportacao.GetMatricula_JSON(), NOMEFICHEIRO_Matriculas)
                End If

                'Sumarios
                If FichSumarios Then
                    AddAsJsonToZip(zipFileCompressed, exportacao.GetSumarios_JSON(dExp), NOMEFICHEIRO_Sumarios)
                End If

                'Calendario
                If FichCalendario Then
                    AddAsJsonToZip(zipFileCompressed, exportacao.GetCalendario_JSON(), NOMEFICHEIRO_Calendario)
                End If

                'Instrumentos
                If FichInstrumentos Then
                    AddAsJsonToZip(zipFileCompressed, exportacao.GetInstrumentos_JSON(), NOMEFICHEIRO_Instrumentos)
                End If

                ' Finish writes the archive's central directory. Any entry added after this point
                ' would not be listed in it.
                zipFileCompressed.Finish()
            End Using
            msfileCompressed.Close()
            ' MemoryStream.ToArray still returns the buffered bytes after Close, so this order
            ' works.
            fileCompressedBytes = msfileCompressed.ToArray()
        End Using

        Return fileCompressedBytes
    End Function


    ''' <summary>
    ''' Nothing produces no entry. An empty string produces an entry of zero bytes.
    ''' </summary>
    Private Shared Sub AddAsJsonToZip(zip As ZipOutputStream, json As String, filename As String)
        If json Is Nothing Then Exit Sub
        Dim bfile() As Byte = Text.Encoding.UTF8.GetBytes(json)
        AddFileToZip(zip, bfile, filename)
    End Sub

    ''' <summary>
    ''' Returns a Tuple of the log text, the success flag and the archive bytes. A failed student
    ''' validation returns early with False and Nothing instead of bytes. By then the calendar may
    ''' already have been submitted, because it runs first.
    ''' </summary>
    Public Shared Function EnviarFicheiros(ID_Escola As Integer, dataExp As DateTime, versaoSoftware As String, codigoEscola As Integer, anoEconomico As Integer, anoLetivoText As String,
                                              FichAlunos As Boolean, FichMatriculas As Boolean, FichSumarios As Boolean, FichCalendario As Boolean, FichInstrumentos As Boolean,
                                              dExp As DateTime, NomeFicheiroZIP As String, utilizadorLog As String, software As String) As Tuple(Of String, Boolean, Byte())


        Dim STexto As New Text.StringBuilder()
        STexto.AppendLine($"Exportação RCA:")

        Dim manager As New AlunosManager


        ' Starts as True. Each step updates it only while it is still True, so the first failure
        ' stays recorded even if later steps succeed.
        Dim bsuccess As Boolean = True

        Dim escola As New InovarDal.DALIDENT.Escola(ID_Escola)
        Dim objAnoLectivo As New InovarDal.DALIDENT.AnoLectivo(AnoLectivo.Columns.Ano, anoEconomico)
        Dim bUsaSemestres As Boolean = escola.UsaSemestres AndAlso (escola.AnoInicialSemestres > 0) AndAlso Not (anoEconomico < escola.AnoInicialSemestres)
        Dim momentosAvaliacao As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo) = InovarDal.DataAcessFactorys.OrganizacaoFactory.GetAllPeriodosOrganizacoesDisponiveis(anoEconomico)
        momentosAvaliacao.RemoveAll(Function(x) x.Intercalar)

        Dim exportacao As New Exportacao_v2(anoEconomico, codigoEscola.ToString(), DateTime.Now, versaoSoftware,
                                            InovarServices.SubSistema.TemProfissional(False),
                                            InovarServices.SubSistema.TemRecorrente(),
                                            InovarServices.SubSistema.TemEfa(), software,
                                            objAnoLectivo.P1DataFim, objAnoLectivo.P2DataFim, objAnoLectivo.P3DataFim, bUsaSemestres, momentosAvaliacao, escola.Nif)

        ' Gates the enrolment and summary steps. Calendar and instruments do not check it.
        Dim bSucess_Export As Boolean = True

        Dim fileCompressedBytes As Byte()
        Using msfileCompressed As New IO.MemoryStream()

            Using zipFileCompressed As New ZipOutputStream(msfileCompressed)
                zipFileCompressed.IsStreamOwner = False
                zipFileCompressed.SetLevel(9)

                'Calendario Escolar
                If FichCalendario Then
                    Dim resumoJSON As EXP_Aluno_IGEFE.JS_Calendario = exportacao.GetCalendario()

                    ' With no school entries, nothing is sent or archived and the flag is left
                    ' unchanged.
                    If resumoJSON.p_esc.Any Then
                        STexto.AppendLine($"Ficheiro de calendário gerado.")

                        ' Serialized once with ServiceStack, so the archived entry is
                        ' byte-for-byte the text that was submitted.
                        Dim json_Calendario_Content As String = Global.ServiceStack.Text.StringExtensions.ToJson(resumoJSON)

                        Dim respostaResult As Models.Resultado(Of Models.RespostaEnvio) = manager.SetCalendarioEscolar(json_Calendario_Content, False)
                        STexto.AppendLine(respostaResult.Msg)

                        ' Any non-empty response message counts as failure. The message is logged
                        ' whether or not it is empty.
                        If bsuccess Then bsuccess = String.IsNullOrEmpty(respostaResult.Msg)

                        AddAsJsonToZip(zipFileCompressed, json_Calendario_Content, NOMEFICHEIRO_Calendario)
                    Else
                        STexto.AppendLine($"Sem calendário para exportar.")
                    End If
                End If

                'EXPORTAÇÃO DE ALUNOS
                If FichAlunos Then

                    ' Returns students (Item1) and enrolments (Item2) together. The enrolment step
                    ' calls this again and uses a fresh Item2.
                    Dim resumoJSON As Tuple(Of EXP_Aluno_IGEFE.JS_Aluno_v2, EXP_Aluno_IGEFE.JS_Matricula_v2) = exportacao.GetAlunoEMatriculas()

                    'validar aqui
                    Dim alunosSemTipoNumID = resumoJSON.Item1.p_alns.FindAll(Function(x) Not x.p_dis.Any)
                    ' One student with no identification documents at all aborts the whole send.
                    ' The log lists each such student as "num_al_ext - nome".
                    If alunosSemTipoNumID.Count > 0 Then
                        STexto.AppendLine("Não é possível gerar o ficheiro devido ao(s) seguinte(s) aluno(s) não terem tipo/número de identificação ou NIF preenchido:")
                        alunosSemTipoNumID.ForEach(Sub(x) STexto.AppendLine($"{x.num_al_ext} - {x.nome}"))

                        Return New Tuple(Of String, Boolean, Byte())(STexto.ToString(), False, Nothing)
                    End If

                    'validar preenchimento do NIF 
                    Dim ListaNIFAlunos As New Dictionary(Of String, String)
                    ' Keyed by student name, using only the first document of type "NIF". Two
                    ' students with the same name share one key, so the later one overwrites the
                    ' earlier and only one NIF is checked.
                    resumoJSON.Item1.p_alns.ForEach(Sub(x)
                                                        Dim NIFdoAluno = x.p_dis.FirstOrDefault(Function(f) f.tp_di = "NIF")
                                                        If NIFdoAluno IsNot Nothing Then ListaNIFAlunos(x.nome) = NIFdoAluno.n_di
                                                    End Sub)
                    ' A duplicate exists when there are fewer distinct NIFs than entries. For
                    ' example, {A:111, B:222, C:111} has 3 entries but 2 distinct NIFs, so it
                    ' fails.
                    If ListaNIFAlunos.Count <> ListaNIFAlunos.Values.Distinct().Count Then


                        Dim ListNIFAuxiliar As New List(Of String)
                        Dim ListNIFComNomesAlunos As New List(Of String)
                        ' Walks the names in order and records each NIF seen. When a NIF is met
                        ' again, every holder of it is listed. In the example above, C triggers "A
                        ' » 111" and "C » 111".
                        For Each NomeAluno As String In ListaNIFAlunos.Keys
                            If ListNIFAuxiliar.Contains(ListaNIFAlunos(NomeAluno)) Then
                                Dim NIFrepetido = ListaNIFAlunos(NomeAluno)
                                Dim listalunos = ListaNIFAlunos.Where(Function(x) x.Value = NIFrepetido).ToList()
                                For Each par In listalunos
                                    ListNIFComNomesAlunos.Add($"{par.Key} » {par.Value}")
                                Next
                            End If
                            ListNIFAuxiliar.Add(ListaNIFAlunos(NomeAluno))
                        Next

                        STexto.AppendLine("Foram detetados alunos diferentes com o mesmo NIF.")
                        STexto.AppendLine("A lista desses alunos pode ser consultada em Validações » Validação de NIF do Aluno." + vbCrLf)
                        If ListNIFComNomesAlunos.Count > 0 Then STexto.AppendLine(String.Join(vbCrLf, ListNIFComNomesAlunos))

                        Return New Tuple(Of String, Boolean, Byte())(STexto.ToString(), False, Nothing)
                    End If

                    'preparacao envio alunos
                    Dim resPreExp = EXP_Aluno_IGEFE_Preparacao.PreExportacao_v2.SendNewStudents(resumoJSON.Item1)
                    ' The prepared student set can be Nothing. In that case no students entry is
                    ' written, but the preparation errors are still reported below.
                    If resPreExp.alunos IsNot Nothing Then
                        AddAsJsonToZip(zipFileCompressed, Global.ServiceStack.Text.StringExtensions.ToJson(resPreExp.alunos), NOMEFICHEIRO_Alunos)

                        Try
                            ' Counts distinct cod_al_me values. Any exception here only drops this
                            ' log line.
                            Dim nrAlunos = resPreExp.alunos.p_alns.Select(Function(al) al.cod_al_me).Distinct().Count()
                            STexto.AppendLine($"Ficheiro de alunos gerado com {nrAlunos} registos.")

                        Catch ex As Exception
                        End Try

                    End If

                    ' erroNoTry takes precedence over the erros list. Either one marks failure,
                    ' but the enrolment step still runs.
                    If Not String.IsNullOrEmpty(resPreExp.erroNoTry) Then
                        STexto.AppendLine($"Erros de preparação de envio de alunos:")
                        STexto.AppendLine(resPreExp.erroNoTry)

                        bsuccess = False
                    ElseIf resPreExp.erros.Any Then
                        STexto.AppendLine($"Erros de preparação de envio de alunos:")
                        resPreExp.erros.ForEach(Sub(x) STexto.AppendLine(x))

                        bsuccess = False
                    End If
                    bSucess_Export = True
                End If

                'EXPORTACAO DE MATRICULAS
                If FichMatriculas Then
                    If bSucess_Export Then

                        ' Drops students who have no cod_al_me yet, school by school. The NIF
                        ' check covered only the student export, so students without an ID are
                        ' left out here rather than rejected. For example, a school with 10
                        ' students, 2 of them without a code, adds 8 to nrAlunos.
                        Dim resumoJSON As EXP_Aluno_IGEFE.JS_Matricula_v2 = exportacao.GetAlunoEMatriculas().Item2

                        'validação: retirar alunos que não tenham ID associado ainda, visto terem´se levado a validação do NIF para a exportação dos alunos, e não ter pretendido validar o preenchimento do Contribuinte de todos os alunos ativos
                        Dim nrAlunos As Integer = 0
                        For Each escolamatricula In resumoJSON.p_esc
                            escolamatricula.p_alns.RemoveAll(Function(x) String.IsNullOrEmpty(x.cod_al_me))
                            nrAlunos += escolamatricula.p_alns.Count
                        Next

                        STexto.AppendLine($"Ficheiro de matriculas gerado com {nrAlunos} registos.")

                        Dim json_Matriculas_Content As String = Global.ServiceStack.Text.StringExtensions.ToJson(resumoJSON)
                        ' Enrolments are submitted even when student preparation set the flag to
                        ' False, because only bSucess_Export gates this step.
                        Dim respostaResult As Models.Resultado(Of Models.RespostaEnvio) = manager.MatriculaAluno(json_Matriculas_Content, False)
                        STexto.AppendLine(respostaResult.Msg)

                        If bsuccess Then bsuccess = String.IsNullOrEmpty(respostaResult.Msg)

                        AddAsJsonToZip(zipFileCompressed, json_Matriculas_Content, NOMEFICHEIRO_Matriculas)

                    End If
                End If

                'EXPORTACAO DE SUMÁRIOS
                If FichSumarios Then
                    If bSucess_Export Then
                        Dim resumoJSON As EXP_Aluno_IGEFE.JS_Aulas_v2 = exportacao.GetSumarios(dExp)
                        If resumoJSON.p_esc.Any Then
                            ' Totals the lessons across all schools in the export.
                            Dim nrSumarios = resumoJSON.p_esc.SelectMany(Function(x) x.p_aula).Count
                            STexto.AppendLine($"Ficheiro de sumários gerado com {nrSumarios} registos de aula.")

                            Dim json_Sumarios_Content As String = Global.ServiceStack.Text.StringExtensions.ToJson(resumoJSON)
                            Dim respostaResult As Models.Resultado(Of Models.RespostaEnvio) = manager.AulasEscola(json_Sumarios_Content, False)

                            STexto.AppendLine(respostaResult.Msg)
                            If bsuccess Then bsuccess = String.IsNullOrEmpty(respostaResult.Msg)

                            AddAsJsonToZip(zipFileCompressed, json_Sumarios_Content, NOMEFICHEIRO_Sumarios)
                        Else
                            STexto.AppendLine($"Sem sumários para exportar.")
                        End If
                    End If
                End If

                'EXPORTACAO DE INSTRUMENTOS AVALIACAO
                If FichInstrumentos Then
                    ' Not gated by bSucess_Export, so this step runs whenever its flag is set.
                    Dim resumoJSON As EXP_Aluno_IGEFE.JS_Instrumento = exportacao.GetInstrumentos()

                    If resumoJSON.p_esc.Any Then

                        STexto.AppendLine($"Ficheiro de instrumentos de avaliação gerado.")

                        Dim json_Instrumentos_Content As String = Global.ServiceStack.Text.StringExtensions.ToJson(resumoJSON)

                        Dim respostaResult As Models.Resultado(Of Models.RespostaEnvio) = manager.SetInstrumentosAvaliacao(json_Instrumentos_Content, False)
                        STexto.AppendLine(respostaResult.Msg)

                        If bsuccess Then bsuccess = String.IsNullOrEmpty(respostaResult.Msg)

                        AddAsJsonToZip(zipFileCompressed, json_Instrumentos_Content, NOMEFICHEIRO_Instrumentos)
                    Else
                        STexto.AppendLine($"Sem instrumentos de avaliação para exportar.")
                    End If
                End If

                zipFileCompressed.Finish()
            End Using
            msfileCompressed.Close()
            fileCompressedBytes = msfileCompressed.ToArray()
        End Using

        ' The archive holds only the exports that were actually generated. Skipped or empty steps
        ' leave no entry.
        Return New Tuple(Of String, Boolean, Byte())(STexto.ToString(), bsuccess, fileCompressedBytes)
    End Function

    ''' <summary>
    ''' Nothing adds no entry. PutNextEntry, Write and CloseEntry must run in this order for the
    ''' entry to be complete. Each entry is timestamped with the local time at which it is written.
    ''' </summary>
    Private Shared Sub AddFileToZip(zip As ZipOutputStream, bfile As Byte(), filename As String)
        If bfile Is Nothing Then Exit Sub

        Dim fileEntry = New ZipEntry(filename)
        fileEntry.DateTime = DateTime.Now
        zip.PutNextEntry(fileEntry)

        zip.Write(bfile, 0, bfile.Length)
        zip.CloseEntry()
    End Sub
End Class
