Imports ExportacaoIGEFE.EXP_Aluno_IGEFE
Imports InovarDal
Imports InovarDal.DALMISI
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarServices.GLOBAL_
Imports RestSharp
Imports ServiceStack.Text.StringExtensions


Namespace EXP_Aluno_IGEFE_Preparacao
    ''' <summary>
    ''' Sends a batch of students to the IGEFE student registration web service and stores the IDs
    ''' it returns. SendNewStudents posts the JSON payload and, when the reply cannot be read, posts
    ''' it again through a relay host. It then gathers each rejected student's messages, saves every
    ''' returned cod_al_me as ID_IGEFE in i_identaluno in batches, and returns the payload cut down
    ''' to students that have an ID. Generate builds the outgoing OutClass_v2 from shared export
    ''' settings and from enrolment rows that GetDataSource reads from the regular, professional and
    ''' recurrent databases. GetCodigoPostal and GetNacionalidade fill in each student's postal code
    ''' and nationality.
    ''' </summary>
    Public Class PreExportacao_v2
        ''' <summary>
        ''' Production entry point: the same as calling the two-argument overload with testes set to
        ''' False, so the relay fallback stays enabled.
        ''' </summary>
        Public Shared Function SendNewStudents(data As JS_Aluno_v2) As ResultadoPreExp_v2
            Return SendNewStudents(data, False)
        End Function

        Public Shared Function SendNewStudents(data As JS_Aluno_v2, testes As Boolean) As ResultadoPreExp_v2

            ' The IGEFE_URL environment variable, when set, overrides both hosts, and the fallback
            ' below uses it too. Otherwise testes picks the test host or the production host.
            Dim sLink As String = If(Environment.GetEnvironmentVariable("IGEFE_URL"), If(testes, "https://itetp23.igefe.mec.pt/", "https://ws.igefe.mec.pt/"))

            Dim cc = New RestClient(sLink)
            Dim request = New RestRequest("ords/igefe/alunos/registo_aluno", Method.post)
            request.AddHeader("username", "USERNAME_PLACEHOLDER")
            request.AddHeader("password", "PASSWORD_PLACEHOLDER")
            ' RestSharp reads Timeout in milliseconds, so 1000000 allows about 16.7 minutes for
            ' the whole batch.
            request.Timeout = 1000000
            request.RequestFormat = DataFormat.Json
            request.AddJsonBody(data)
            Dim response As IRestResponse = cc.Execute(request)

            ' The relay is tried only outside test mode, and only when there is no response or the
            ' body parses as neither the success shape (InClass_v2) nor the error shape
            ' (ErrorClass_v2). A readable error body is kept and handled by the Catch below.
            If (response Is Nothing OrElse Not (SharedFunctions.IsValidJson(Of InClass_v2)(response.Content) OrElse SharedFunctions.IsValidJson(Of ErrorClass_v2)(response.Content))) AndAlso Not testes Then

                ' The relay receives the same headers, timeout and JSON body as the first call.
                ' Only the host and the resource path differ.
                Dim c2 = New RestClient(If(Environment.GetEnvironmentVariable("IGEFE_URL"), "http://services.exportrelay.example/"))
                request = New RestRequest("igefe/registo_alunos", Method.post)
                request.AddHeader("username", "USERNAME_PLACEHOLDER")
                request.AddHeader("password", "PASSWORD_PLACEHOLDER")
                request.Timeout = 1000000
                request.RequestFormat = DataFormat.Json
                request.AddJsonBody(data)
                response = c2.Execute(request)

            End If

            ' Anything that throws inside the Try, whether parsing the body or reading alunos from
            ' it, lands in the Catch, which reads the same text again as an error reply.
            Dim RZ = response.Content
            Dim erros As New List(Of String)
            Dim ExceptionMsg As String = ""
            Try

                Dim o2 = FromJson(Of InClass_v2)(RZ)

                ' A student counts as accepted only when msg1 is exactly one of the two success
                ' texts. Any other msg1, including an empty one, puts the student on the error
                ' list.
                Dim alunosRejeitados As List(Of Aluno_v2) = o2.alunos.FindAll(Function(x) x.msg1 <> "Registo atualizado" AndAlso x.msg1 <> "Registo inserido")
                If alunosRejeitados.Any Then
                    For Each aluno In alunosRejeitados
                        Dim p = New List(Of String)
                        p.Add(aluno.msg1)
                        p.Add(aluno.msg2)
                        p.Add(aluno.msg3)
                        p.Add(aluno.msg4)
                        p.Add(aluno.msg5)
                        p.Add(aluno.msg6)
                        p.Add(aluno.msg7)
                        p.Add(aluno.msg8)
                        p.Add(aluno.msg9)
                        p.Add(aluno.msg10)
                        p.Add(aluno.msg11)
                        p.Add(aluno.msg12)
                        p.Add(aluno.msg13)
                        p.Add(aluno.msg14)
                        p.Add(aluno.msg15)
                        ' Empty message slots are dropped. For example, if only msg1 and msg3 are
                        ' set, the entry is the number and name line followed by those two
                        ' messages on separate lines.
                        p.RemoveAll(Function(x) String.IsNullOrEmpty(x))
                        erros.Add(aluno.num_al_ext & " - " & aluno.nome & Environment.NewLine & String.Join(Environment.NewLine, p))
                    Next
                End If

                ' IDs are stored for every returned student that has one, accepted or not, so
                ' rejected entries carrying a cod_al_me are also written back.
                If o2 IsNot Nothing Then
                    Dim query = New List(Of String)
                    If o2.alunos.Any Then
                        For Each pk In o2.alunos
                            ' IsNumeric is required because num_al_ext is placed unquoted in the
                            ' WHERE clause as a number. cod_al_me is quoted, with any single
                            ' quotes doubled.
                            If Not String.IsNullOrEmpty(pk.num_al_ext) AndAlso Not String.IsNullOrEmpty(pk.cod_al_me) AndAlso IsNumeric(pk.num_al_ext) Then
                                query.Add("update i_identaluno set ID_IGEFE = '" & pk.cod_al_me.Replace("'", "''") & "' where numeroprocesso = " & pk.num_al_ext)
                                ' Copies the returned ID into the matching outgoing student, so
                                ' the filter before the return keeps that student in the result.
                                If data.p_alns.Any(Function(x) x.num_al_ext = pk.num_al_ext) Then data.p_alns.FirstOrDefault(Function(x) x.num_al_ext = pk.num_al_ext).cod_al_me = pk.cod_al_me
                            End If
                        Next
                    End If
                    If query.Any Then
                        ' The UPDATE statements are joined with ";" and sent in batches of 100.
                        ' With 250 students this makes three database calls, of 100, 100 and 50
                        ' statements.
                        Dim lotes = New UtilService().GetSplittedList(Of String)(query, 100)
                        For Each lote In lotes
                            SQL.X(BdItem.Ident, String.Join(";", lote), SQL.EmptyParam)
                        Next
                    End If
                End If
            Catch ex As Exception
                ' When the body is not a usable success reply, it is read as an error reply. The
                ' service's coded messages, one per line, replace the exception text whenever they
                ' are present.
                Dim o2 = FromJson(Of ErrorClass_v2)(RZ)
                If o2 Is Nothing Then
                    ExceptionMsg = ex.ToString
                ElseIf o2.messages Is Nothing Then
                    ExceptionMsg = ex.ToString
                Else
                    ExceptionMsg = String.Join(Environment.NewLine, o2.messages.Select(Function(x) x.cod_msg & " - " & x.msg))
                End If
            End Try

            ' The returned payload keeps only students that have a cod_al_me. That covers IDs
            ' filled in above and IDs the caller had already set.
            data.p_alns.RemoveAll(Function(x) String.IsNullOrEmpty(x.cod_al_me))

            Return New ResultadoPreExp_v2 With {
                .alunos = data,
                .erros = erros,
                .erroNoTry = ExceptionMsg
                }
        End Function


        ''' <summary>
        ''' Result of one send: the trimmed payload, one text block per rejected student, and a
        ''' single message for a failure outside the per-student replies. That message is empty when
        ''' nothing failed.
        ''' </summary>
        Public Class ResultadoPreExp_v2
            Public Property alunos As JS_Aluno_v2
            Public Property erros As List(Of String)
            Public Property erroNoTry As String
        End Class


        ''' <summary>
        ''' Builds the export document for the given process numbers, with one PAln_v2 per distinct
        ''' student and an identity document list made of the NIF and one mapped document when each
        ''' applies.
        ''' </summary>
        Private Shared Function Generate(lProcessos As List(Of String)) As OutClass_v2

            Dim DataExportacao = SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded
            ' Takes two digits of each year. AnoLetivo 2023 gives "23" and "24", so the year
            ' string is "2324". This assumes a four-digit year.
            Dim Ano_Inicio_Letivo = SharedVars.AnoLetivo.ToString.Substring(2, 2)
            Dim Fim_Lectivo = (SharedVars.AnoLetivo + 1).ToString.Substring(2, 2)
            Dim AnoLetivo = Ano_Inicio_Letivo & Fim_Lectivo


            Dim x = GetDataSource(lProcessos)

            Dim alunos As New List(Of PAln_v2)

            ' The joins return one row per enrolment line. Distinct over these key fields merges a
            ' student's repeated rows into one, but rows that differ in any field stay separate.
            Dim u = x.Select(Function(t) New With {Key t.Nome, Key t.DataNascimento, Key t.Sexo, Key t.IDNacionalidade, Key t.IDCP, Key t.Processo, Key t.IDTipoDoc, Key t.OutroDocIdent, Key t.NIF, Key t.Cod_al_me}).Distinct
            For Each aluno In u
                Dim CP = GetCodigoPostal(aluno.IDCP)
                Dim Dis As New List(Of PDi_v2)
                ' A NIF of "" or "0" is treated as absent and gets no entry.
                If Not {"", "0"}.Contains(aluno.NIF) Then Dis.Add(New PDi_v2("NIF", aluno.NIF))

                ' Only these document type ids are mapped to a code. Any other type adds no
                ' document entry. An OutroDocIdent of "0" is sent as an empty number.
                If {1, 2, 3, 4, 5, 55}.Contains(aluno.IDTipoDoc) Then
                    Dim tipoDocIdent As String = ""
                    Select Case aluno.IDTipoDoc
                        Case 1
                            tipoDocIdent = "BII"
                        Case 2
                            tipoDocIdent = "CED"
                        Case 3
                            tipoDocIdent = "PAS"
                        Case 4
                            tipoDocIdent = "AUT"
                        Case 5
                            tipoDocIdent = "CAC"
                        Case 55
                            tipoDocIdent = "CCE"
                    End Select
                    Dim OutroDocIdent As String = aluno.OutroDocIdent
                    If Trim(OutroDocIdent) = "0" Then OutroDocIdent = ""
                    Dis.Add(New PDi_v2(tipoDocIdent, OutroDocIdent))
                End If

                ' A D D   T O   R E S U L T S
                alunos.Add(New PAln_v2(aluno.Cod_al_me, aluno.Processo.ToString, aluno.Nome, aluno.DataNascimento.To_ddmmyyyy_ZeroPadded, aluno.Sexo, GetNacionalidade(aluno.IDNacionalidade), Left(CP.Item1, 4), Left(CP.Item2, 3), Dis))
            Next

            ' Header values come from SharedVars, so those must be set before Generate runs.
            Return New OutClass_v2(DataExportacao, SharedVars.Versao, SharedVars.CodUnidadeOrganica, AnoLetivo, alunos)
        End Function

        ''' <summary>
        ''' Returns the four-digit code and the three-digit CP3 suffix, left-padded with zeros: 123
        ''' becomes "0123". A missing row or column gives "0000" and "000". Generate then cuts each
        ''' part to four and three characters.
        ''' </summary>
        Private Shared Function GetCodigoPostal(idCP As Integer) As Tuple(Of String, String)
            Dim dt = SQL.Q(BdItem.MISI, "select " & T_Codigos_Postai.Columns.Codigo & ", " & T_Codigos_Postai.Columns.CP3 & " from " & Tables.T_Codigos_Postai & " where " & T_Codigos_Postai.Columns.Id & " = @idCP", SQL.Parameter("idCP", idCP))
            If dt.Rows.Count = 0 _
            Then Return New Tuple(Of String, String)("0000", "000") _
            Else Return New Tuple(Of String, String)(dt.Rows(0).Try(Of String)("Codigo", "0000").PadLeft(4, "0"c),
                                                      dt.Rows(0).Try(Of String)("CP3", "000").PadLeft(3, "0"c))
        End Function

        ''' <summary>
        ''' Returns the trimmed nationality code, falling back to "PT" when no row matches.
        ''' </summary>
        Private Shared Function GetNacionalidade(id As Integer) As String
            Dim x = SQL.Q(BdItem.MISI, "select " & Nacionalidade_Misi.Columns.Sigla & " from " & Tables.Nacionalidade_Misi & " where " & Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI & " = @id", SQL.Parameter("id", id))
            If x.Rows.Count = 0 _
            Then Return "PT" _
            Else Return x.FirstCell(Of String)("PT").Trim
        End Function

        ''' <summary>
        ''' One enrolment row as read by GetDataSource. Several rows can describe the same student.
        ''' </summary>
        Private Class registo_v2
            Public Property Nome As String
            Public Property Sexo As String
            Public Property IDNacionalidade As Integer
            Public Property IDCP As Integer
            Public Property Processo As Integer
            Public Property IDTipoDoc As Integer
            Public Property OutroDocIdent As String
            Public Property DataNascimento As Date
            Public Property NIF As String
            Public Property Cod_al_me As String
        End Class


        ''' <summary>
        ''' Collects rows from up to three databases, and the results are appended in this order.
        ''' The regular query filters by process number in SQL; the professional and recurrent
        ''' queries read every flagged enrolment for the year and filter in memory.
        ''' </summary>
        Private Shared Function GetDataSource(lProcessos As List(Of String)) As List(Of registo_v2)
            GetDataSource = New List(Of registo_v2)

            ' Process numbers are written into the IN list as quoted literals with single quotes
            ' doubled. An empty list would leave the IN clause with no values.
            Dim SelectAlunos As String = "select i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, m.FK_SituacaoDaMatricula, id_igefe" &
            " from M_Matricula m join M_LinhaMatricula lm on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma t on oc.FK_Turma = PK_Turma" &
            " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno" &
            " where AnoLectivo = @AnoLetivo and m.ExportaAlunoMISI = 1 and numeroprocesso in (" & String.Join(", ", lProcessos.Select(Function(p) "'" & p.Replace("'", "''") & "'")) & ")"

            Dim dtAlunos = SQL.Q(BdItem.Regular, SelectAlunos, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
            If dtAlunos.Rows.Count > 0 Then
                For Each aluno As DataRow In dtAlunos.Rows
                    Dim FK_SituacaoDaMatricula = aluno.Try("FK_SituacaoDaMatricula", 0)
                    ' Missing columns fall back to 0 or to 1900-01-01 for the birth date. The Try
                    ' overload without a default is used for the text fields.
                    GetDataSource.Add(New registo_v2 With {
                        .IDCP = aluno.Try("ID_Codigo_Postal", 0),
                        .IDNacionalidade = aluno.Try("ID_Nacionalidade", 0),
                        .IDTipoDoc = aluno.Try("ID_TipoDocIdent", 0),
                        .Nome = aluno.Try("NOME"),
                        .OutroDocIdent = aluno.Try("OutroDocIdent"),
                        .Processo = aluno.Try("NumeroProcesso", 0),
                        .Sexo = aluno.Try("SEXO"),
                        .DataNascimento = aluno.Try(Of Date)("Nascimento", New Date(1900, 1, 1)),
                        .NIF = aluno.Try("NFiscal"),
                        .Cod_al_me = aluno.Try("id_igefe")
                        })
                Next
            End If

            ' The professional database is read only when temProfissional is set.
            If SharedVars.temProfissional Then
                Dim SelectProfissional As String = "select i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, FK_SituacaoMatricula, id_igefe" &
                " from M_Matricula m " &
                " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                " join M_Turma t on oc.FK_Turma = PK_Turma" &
                " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                " where AnoLectivo = @AnoLetivo and m.ExportarMISI = 1 and t.ExportarTurmaParaMISI = 1"

                For Each aluno As DataRow In SQL.Q(BdItem.Profissional, SelectProfissional, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                    Dim FK_SituacaoDaMatricula = aluno.Try("FK_SituacaoMatricula", 0)
                    ' A row is kept only when its status id is in this set and its process number,
                    ' compared as text, is in lProcessos. The recurrent block below uses a
                    ' different status set.
                    If {1, 6, 3, 4}.Contains(FK_SituacaoDaMatricula) AndAlso lProcessos.Contains(aluno.Try("NumeroProcesso")) _
                    Then GetDataSource.Add(New registo_v2() With {
                                              .IDCP = aluno.Try("ID_Codigo_Postal", 0),
                                              .IDNacionalidade = aluno.Try("ID_Nacionalidade", 0),
                                              .IDTipoDoc = aluno.Try("ID_TipoDocIdent", 0),
                                              .Nome = aluno.Try("NOME"),
                                              .OutroDocIdent = aluno.Try("OutroDocIdent"),
                                              .Processo = aluno.Try("NumeroProcesso", 0),
                                              .Sexo = aluno.Try("SEXO"),
                                              .DataNascimento = aluno.Try(Of Date)("Nascimento", New Date(1900, 1, 1)),
                                              .NIF = aluno.Try("NFiscal"),
                                              .Cod_al_me = aluno.Try("id_igefe")
                                              })
                Next
            End If

            ' The recurrent database is read only when temRecorrente is set. Its query also
            ' selects DataMatricula, and its flag column names differ from the other two queries.
            If SharedVars.temRecorrente Then
                Dim SelectRecorrente As String = "select i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, DataMatricula, FK_SituacaoMatricula, id_igefe" &
                " from M_Matricula m join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                " join M_Turma t on oc.FK_Turma = PK_Turma " &
                " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                " where AnoLectivo = @AnoLetivo and m.ExportarAlunoMISI = 1 and t.ExportarMISI = 1"

                Dim EscolaActualMISI = SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam).FirstCell(Of Integer)(0)
                Dim DBfrom = EscolaActualMISI.ToString
                Dim Dic = (New SharedFunctions).GetDicionarioDeAgrupacoesRecorrente

                For Each aluno As DataRow In SQL.Q(BdItem.Recorrente, SelectRecorrente, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                    Dim FK_SituacaoDaMatricula = aluno.Try("FK_SituacaoMatricula", 0)
                    If {1, 10, 4, 3, 6, 7}.Contains(FK_SituacaoDaMatricula) AndAlso lProcessos.Contains(aluno.Try("NumeroProcesso")) _
                    Then GetDataSource.Add(New registo_v2() With {
                                              .IDCP = aluno.Try("ID_Codigo_Postal", 0),
                                              .IDNacionalidade = aluno.Try("ID_Nacionalidade", 0),
                                              .IDTipoDoc = aluno.Try("ID_TipoDocIdent", 0),
                                              .Nome = aluno.Try("NOME"),
                                              .OutroDocIdent = aluno.Try("OutroDocIdent"),
                                              .Processo = aluno.Try("NumeroProcesso", 0),
                                              .Sexo = aluno.Try("SEXO"),
                                              .DataNascimento = aluno.Try(Of Date)("Nascimento", New Date(1900, 1, 1)),
                                              .NIF = aluno.Try("NFiscal"),
                                              .Cod_al_me = aluno.Try("id_igefe")
                                              })
                Next
            End If

        End Function

    End Class

End Namespace
