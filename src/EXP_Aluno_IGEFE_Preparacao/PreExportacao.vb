' Registers a batch of students with the IGEFE web service and stores the identifier it returns
' for each student. SendNewStudents collects the students' process numbers, and Generate turns
' them into an OutClass payload from rows read by GetDataSource, with postal codes and
' nationalities looked up in the MISI database. The reply is parsed as InClass. Each returned
' cod_al_me is written into i_identaluno.ID_IGEFE and copied back onto the matching input student.
' Students still without a code are then removed, and the pruned input, the per-student messages
' and any general error are returned in a ResultadoPreExp.
Imports ExportacaoIGEFE.EXP_Aluno_IGEFE
Imports RestSharp
Imports ServiceStack.Text
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarServices.GLOBAL_
Imports InovarDal.DALMISI

Namespace EXP_Aluno_IGEFE_Preparacao

    Public Class PreExportacao

        ''' <summary>
        ''' Builds, posts and processes one registration batch. Problem students go into erros.
        ''' Failures while parsing or updating go into erroNoTry instead of being thrown, so callers
        ''' must check both. Students with no cod_al_me are dropped from the returned alunos.
        ''' </summary>
        Public Shared Function SendNewStudents(alunos As JS_Aluno) As ResultadoPreExp
            ' Flattens every school's students into one list of external process numbers; these
            ' numbers decide which rows Generate reads.
            Dim numerosProcesso As List(Of String) = alunos.p_esc.SelectMany(Function(x) x.p_alns).ToList.Select(Function(t) t.num_al_ext).ToList
            Dim ot = Generate(numerosProcesso)

            Dim cliente As RestSharp.RestClient
            Dim pedido As RestSharp.RestRequest
            Dim RX As IRestResponse

            ' The IGEFE_URL environment variable, when set, replaces the default base URL. This
            ' applies to both this request and the retry below, so with it set the retry only
            ' changes the path.
            cliente = New RestClient(If(Environment.GetEnvironmentVariable("IGEFE_URL"), "https://ws.igefe.mec.pt/"))
            pedido = New RestRequest($"ords/igefe/ent/registo_alunos", Method.POST)
            pedido.AddHeader("username", "<IGEFE_USERNAME>")
            pedido.AddHeader("password", "<IGEFE_PASSWORD>")
            ' RestSharp takes this timeout in milliseconds, so 1000000 allows about 16.7 minutes
            ' for a large batch.
            pedido.Timeout = 1000000
            pedido.RequestFormat = RestSharp.DataFormat.Json
            pedido.AddJsonBody(ot)
            RX = cliente.Execute(pedido)
            '***Envio para um BWS caso o BO não responda
            If RX Is Nothing OrElse (Not (SharedFunctions.IsValidJson(Of InClass)(RX.Content) OrElse SharedFunctions.IsValidJson(Of ErrorClass)(RX.Content))) Then
                cliente = New RestClient(If(Environment.GetEnvironmentVariable("IGEFE_URL"), "https://services.fornecedor.example/"))

                pedido = New RestRequest($"igefe/registo_alunos", Method.POST)
                pedido.AddHeader("username", "<IGEFE_USERNAME>")
                pedido.AddHeader("password", "<IGEFE_PASSWORD>")
                pedido.Timeout = 1000000
                pedido.RequestFormat = RestSharp.DataFormat.Json
                pedido.AddJsonBody(ot)
                RX = cliente.Execute(pedido)
            End If
            Dim erros As New List(Of String)
            ' From here the body of whichever request ran last is used. It is parsed as InClass
            ' first and, if that throws, as ErrorClass in the Catch.
            Dim _s As String = RX.Content
            Dim _erroNoTry As String = ""
            ShareD2.DoNotMonitor = False
            Try
                'Criação de matrículas no IGEFE
                Dim _inClass = _s.FromJson(Of InClass)
                ' Only the two success messages count as accepted. For example, student 1234 "Ana"
                ' with msg1 "NIF inválido" becomes the error line "1234 - Ana: NIF inválido".
                Dim _alunosComPB = _inClass.alunos.FindAll(Function(x) x.msg1 <> "Registo atualizado" AndAlso x.msg1 <> "Registo inserido")
                If _alunosComPB.Any Then
                    For Each aluno In _alunosComPB
                        erros.Add(aluno.num_al_ext & " - " & aluno.nome & ": " & aluno.msg1)
                    Next
                End If

                'Inserção do ID_IGEFE
                If _inClass IsNot Nothing Then
                    Dim lista As New List(Of String)
                    Dim dt As DataTable = New DataTable

                    If _inClass.alunos.Any() Then

                        Try
                            ' Only numeric process numbers are kept, because they are converted to
                            ' Integer and spliced unquoted into SQL below.
                            Dim _alunosComID = _inClass.alunos.Where(Function(x) x.num_al_ext <> "" AndAlso IsNumeric(x.num_al_ext))
                            If _alunosComID IsNot Nothing AndAlso _alunosComID.Count > 0 Then
                                '***Select com todos os id IGEFE já inseridos
                                Dim listIDProcessos = _alunosComID.Select(Function(x) CType(x.num_al_ext, Integer)).ToList
                                ' A single query fetches the stored id_igefe of every returned
                                ' student. It exists so unchanged identifiers can skip the update.
                                Dim strSQL As String = "select numeroprocesso, id_igefe from i_identaluno where numeroprocesso in " & InovarServices.GLOBAL_.UtilService.BuildIN(listIDProcessos, "")
                                dt = SQL.Q(BdItem.Ident, strSQL, SQL.EmptyParam)
                            End If
                        Catch ex As Exception
                            Dim log As New InovarServices.EnsinoBasico.LogService("Igefe-PreExportacao-SendNewStudents", "")
                            log.SetLog("Igefe-PreExportacao-SendNewStudents", ex.ToString, Nothing, "")
                        End Try

                        For Each aln In _inClass.alunos
                            ' A student needs both a numeric process number and a returned code.
                            ' Without a code there is nothing to store, and the student is later
                            ' removed from the result.
                            If Not String.IsNullOrEmpty(aln.num_al_ext) AndAlso Not String.IsNullOrEmpty(aln.cod_al_me) AndAlso IsNumeric(aln.num_al_ext) Then
                                Dim bDiferente As Boolean = False

                                ' An update is queued when no stored rows were loaded, when this
                                ' process number has no row, or when any of its rows holds a
                                ' different id_igefe. For example, stored "A1" and returned "A1"
                                ' skip the update, while stored "" and returned "A1" queue it.
                                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                    Dim adr As DataRow() = dt.Select("numeroprocesso = " & aln.num_al_ext)

                                    If adr Is Nothing OrElse adr.Count = 0 Then
                                        'Caso não exista preenchido também adiciona um update para não estragar a funcionalidade do método
                                        bDiferente = True
                                    Else
                                        'Caso não exista nenhum igual ao que preps então se adiciona o update
                                        For Each dr In adr
                                            If dr.Try("id_igefe", "") <> aln.cod_al_me Then
                                                bDiferente = True
                                                Exit For
                                            End If
                                        Next

                                    End If
                                Else
                                    'Caso não exista NADA preenchido então adiciona o update
                                    bDiferente = True
                                End If


                                If bDiferente Then
                                    ' Single quotes in the returned code are doubled so the code
                                    ' stays one SQL string literal. The process number is inserted
                                    ' bare because it is numeric.
                                    lista.Add("update i_identaluno set ID_IGEFE = '" & aln.cod_al_me.Replace("'", "''") & "' where numeroprocesso = " & aln.num_al_ext)
                                End If
                                If alunos.p_esc.SelectMany(Function(x) x.p_alns).Any(Function(x) x.num_al_ext = aln.num_al_ext) Then
                                    alunos.p_esc.SelectMany(Function(x) x.p_alns).FirstOrDefault(Function(x) x.num_al_ext = aln.num_al_ext).cod_al_me = aln.cod_al_me
                                End If
                            End If
                        Next
                    End If
                    If lista.Any() Then
                        ' Updates go through GetSplittedList with a size of 100. Each resulting
                        ' group is sent as one semicolon-joined batch, so one SQL.X call runs per
                        ' group rather than per student.
                        Dim splittedLists As List(Of List(Of String)) = New UtilService().GetSplittedList(lista, 100)
                        For Each splitted As List(Of String) In splittedLists
                            SQL.X(BdItem.Ident, String.Join(";", splitted), SQL.EmptyParam)
                        Next
                    End If
                End If

            Catch ex As Exception
                ' The raw body is reparsed as the service's error shape. When it carries messages,
                ' they become erroNoTry as one "cod_msg - msg" line each; otherwise the exception
                ' text is stored.
                Dim ErrorResponse = _s.FromJson(Of ErrorClass)
                If ErrorResponse Is Nothing Then
                    _erroNoTry = ex.ToString

                ElseIf ErrorResponse.messages Is Nothing Then
                    _erroNoTry = ex.ToString


                Else
                    _erroNoTry = String.Join(Environment.NewLine, ErrorResponse.messages.Select(Function(x) x.cod_msg & " - " & x.msg))

                End If

            End Try

            ' RemoveAll prunes each school's list in place. This drops students the service did
            ' not give a code, including every student when the request failed entirely.
            For Each pEsc In alunos.p_esc
                pEsc.p_alns.RemoveAll(Function(x) String.IsNullOrEmpty(x.cod_al_me))
            Next
            Dim _resultado As New ResultadoPreExp
            _resultado.alunos = alunos
            _resultado.erros = erros
            _resultado.erroNoTry = _erroNoTry
            Return _resultado

        End Function

        ''' <summary>
        ''' Builds the request payload from the export date, version, organic unit code, a
        ''' four-character school year and one PAln per distinct student.
        ''' </summary>
        Private Shared Function Generate(lProcessos As List(Of String)) As OutClass
            Dim DataExportacao As String = SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded
            '***PRE EXPORTACAO DE ALUNOS***
            Dim anoInicio, anoFim As String
            ' Keeps the last two digits of the start and end years. For example, AnoLetivo 2023
            ' gives "23" and "24", so the year is "2324". The year must have at least four digits
            ' for Substring(2, 2).
            anoInicio = CStr(SharedVars.AnoLetivo).Substring(2, 2)
            anoFim = CStr(SharedVars.AnoLetivo + 1).Substring(2, 2)
            Dim AnoLetivo As String = anoInicio & anoFim
            Dim dataSource As List(Of registo) = GetDataSource(lProcessos)

            Dim Alunos As New List(Of PAln)

            ' GetDataSource can return the same student several times, once per enrolment line or
            ' source database. Distinct over these ten fields merges rows that match on all of
            ' them into a single PAln.
            Dim queryAlunosList = From t In dataSource Select t.Nome, t.DataNascimento, t.Sexo, t.IDNacionalidade, t.IDCP, t.Processo, t.IDTipoDoc, t.OutroDocIdent, t.NIF, t.Cod_al_me Distinct

            For Each a In queryAlunosList

                Dim cp As Tuple(Of String, String) = GetCodigoPostal(a.IDCP)
                Dim lDocs As New List(Of PDi)

                ' A NIF document is only sent when the number is neither empty nor "0".
                If Not {"", "0"}.Contains(a.NIF) Then
                    Dim NIF As New PDi("NIF", a.NIF)
                    lDocs.Add(NIF)
                End If

                ' Only these six document types produce a second document, each mapped to a fixed
                ' three-letter code. Any other type sends the NIF alone, if there is one.
                If {1, 2, 3, 4, 5, 55}.Contains(a.IDTipoDoc) Then
                    Dim auxDoc As String = ""

                    Select Case a.IDTipoDoc
                        Case 1
                            auxDoc = "BII"
                        Case 2
                            auxDoc = "CED"
                        Case 3
                            auxDoc = "PAS"
                        Case 4
                            auxDoc = "AUT"
                        Case 5
                            auxDoc = "CAC"
                        Case 55
                            auxDoc = "CCE"
                    End Select

                    Dim auxOutroDocIdent As String = a.OutroDocIdent
                    ' A value of "0", ignoring surrounding spaces, means no number, so the
                    ' document is sent with an empty number.
                    If Trim(auxOutroDocIdent) = "0" Then
                        auxOutroDocIdent = ""
                    End If

                    Dim doc As New PDi(auxDoc, auxOutroDocIdent)

                    lDocs.Add(doc)
                End If

                ' The postal code is cut to at most four and three characters. Birth dates use the
                ' same day-month-year padded format as the export date.
                Dim AlunoAUX As New PAln(a.Cod_al_me, CStr(a.Processo), a.Nome, a.DataNascimento.To_ddmmyyyy_ZeroPadded, a.Sexo, GetNacionalidade(a.IDNacionalidade), Left(cp.Item1, 4), Left(cp.Item2, 3), lDocs)

                Alunos.Add(AlunoAUX)


            Next
            Dim OC As New OutClass(DataExportacao, SharedVars.Versao, SharedVars.CodUnidadeOrganica, AnoLetivo, Alunos)


            Return OC

        End Function
        ''' <summary>
        ''' Returns the padded postal code parts for an id. An unknown id gives ("0000", "000"), and
        ''' short values are zero-padded on the left, so "123" becomes "0123".
        ''' </summary>
        Private Shared Function GetCodigoPostal(idCP As Int32) As Tuple(Of String, String)
            Dim strSQL = $"select {T_Codigos_Postai.Columns.Codigo}, {T_Codigos_Postai.Columns.CP3} from {Tables.T_Codigos_Postai} where {T_Codigos_Postai.Columns.Id} = @idCP"
            Dim dt As DataTable = SQL.Q(BdItem.MISI, strSQL, SQL.Parameter(Of Int32)("idCP", idCP))

            If dt.Rows.Count = 0 Then
                Return New Tuple(Of String, String)("0000", "000")
            Else
                Return New Tuple(Of String, String)(dt.Rows(0).Try("Codigo", "0000").PadLeft(4, "0"c), dt.Rows(0).Try("CP3", "000").PadLeft(3, "0"c))
            End If
        End Function
        ''' <summary>
        ''' Returns the nationality sigla for an id, trimmed. An unknown id, or an empty first cell,
        ''' falls back to "PT".
        ''' </summary>
        Private Shared Function GetNacionalidade(id As Int32) As String
            Dim strSQL = $"select {Nacionalidade_Misi.Columns.Sigla} from {Tables.Nacionalidade_Misi} where {Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI} = @id"
            Dim dt As DataTable = SQL.Q(BdItem.MISI, strSQL, SQL.Parameter(Of Int32)("id", id))

            If dt.Rows.Count = 0 Then
                Return "PT"
            Else
                Return dt.FirstCell("PT").Trim
            End If
        End Function

        ''' <summary>
        ''' Reads student identity rows for the given process numbers from up to three enrolment
        ''' databases and appends them to one list. The regular database is always queried when the
        ''' list is not empty; the professional and recurrent ones only when their flags are set.
        ''' </summary>
        Private Shared Function GetDataSource(lProcessos As List(Of String)) As List(Of registo)
            Dim lRegisto As New List(Of registo)
            ' Process numbers are quoted with single quotes doubled. The year is a parameter, and
            ' the identity table is reached through the Ident database's name.
            Dim cmd = "select i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, m.FK_SituacaoDaMatricula, id_igefe" &
              " from M_Matricula m" &
              " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula" &
              " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" &
              " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular" &
              " join M_Turma t on oc.FK_Turma = PK_Turma" &
              " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno" &
              " where AnoLectivo = @AnoLetivo" &
              " and m.ExportaAlunoMISI = 1 and numeroprocesso in (" & String.Join(", ", lProcessos.Select(Function(p) "'" & p.Replace("'", "''") & "'")) & ")"
            ' The regular query is skipped for an empty list, because "in ()" is not valid SQL.
            ' The empty table then yields no rows.
            Dim dt As DataTable = If(lProcessos.Any(), SQL.Q(BdItem.Regular, cmd, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)), New DataTable)

            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim situacao = dr.Try("FK_SituacaoDaMatricula", 0)
                    Dim registo As New registo
                    registo.IDCP = dr.Try("ID_Codigo_Postal", 0)
                    registo.IDNacionalidade = dr.Try("ID_Nacionalidade", 0)
                    registo.IDTipoDoc = dr.Try("ID_TipoDocIdent", 0)
                    registo.Nome = dr.Try("NOME")
                    registo.OutroDocIdent = dr.Try("OutroDocIdent")
                    registo.Processo = dr.Try("NumeroProcesso")
                    registo.Sexo = dr.Try("SEXO")
                    ' A missing birth date falls back to 1 January 1900 here and in the two
                    ' branches below.
                    registo.DataNascimento = dr.Try("Nascimento", New Date(1900, 1, 1))
                    registo.NIF = dr.Try("NFiscal")
                    registo.Cod_al_me = dr.Try("id_igefe")

                    lRegisto.Add(registo)
                Next
            End If

            ' The professional and recurrent rows are limited to the numbers in lProcessos too.
            If SharedVars.temProfissional Then
                cmd = "select i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, FK_SituacaoMatricula, id_igefe" &
                      " from M_Matricula m " &
                      " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                      " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                      " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                      " join M_Turma t on oc.FK_Turma = PK_Turma" &
                      " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                      " where AnoLectivo = @AnoLetivo and m.ExportarMISI = 1 and t.ExportarTurmaParaMISI = 1"
                dt = SQL.Q(BdItem.Profissional, cmd, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
                For Each dr As DataRow In dt.Rows
                    Dim situacao As Integer = dr.Try("FK_SituacaoMatricula", 0)
                    ' The professional query filters by year and export flags only. The situation
                    ' codes and the process-number match are checked here, one row at a time,
                    ' comparing the number as a string.
                    If {1, 6, 3, 4}.Contains(situacao) AndAlso lProcessos.Contains(dr.Try("NumeroProcesso")) Then
                        Dim registo As New registo
                        registo.IDCP = dr.Try("ID_Codigo_Postal", 0)
                        registo.IDNacionalidade = dr.Try("ID_Nacionalidade", 0)
                        registo.IDTipoDoc = dr.Try("ID_TipoDocIdent", 0)
                        registo.Nome = dr.Try("NOME")
                        registo.OutroDocIdent = dr.Try("OutroDocIdent")
                        registo.Processo = dr.Try("NumeroProcesso")
                        registo.Sexo = dr.Try("SEXO")
                        registo.DataNascimento = dr.Try("Nascimento", New Date(1900, 1, 1))
                        registo.NIF = dr.Try("NFiscal")
                        registo.Cod_al_me = dr.Try("id_igefe")
                        lRegisto.Add(registo)
                    End If
                Next
            End If

            If SharedVars.temRecorrente Then
                cmd = "select i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, DataMatricula, FK_SituacaoMatricula, id_igefe" &
                      " from M_Matricula m" &
                      " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                      " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                      " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                      " join M_Turma t on oc.FK_Turma = PK_Turma " &
                      " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                      " where AnoLectivo = @AnoLetivo and m.ExportarAlunoMISI = 1 and t.ExportarMISI = 1"
                Dim escola As Integer = SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam).FirstCell(0)
                Dim codigoEstabelecimento As String = escola.ToString

                Dim aAgrupamentos = New SharedFunctions().GetDicionarioDeAgrupacoesRecorrente
                dt = SQL.Q(BdItem.Recorrente, cmd, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
                For Each dr As DataRow In dt.Rows
                    Dim situacao = dr.Try("FK_SituacaoMatricula", 0)
                    ' The recurrent branch accepts a wider set of situation codes than the
                    ' professional one and applies the same in-memory process-number match.
                    If {1, 10, 4, 3, 6, 7}.Contains(situacao) AndAlso lProcessos.Contains(dr.Try("NumeroProcesso")) Then

                        Dim registo As New registo

                        registo.IDCP = dr.Try("ID_Codigo_Postal", 0)
                        registo.IDNacionalidade = dr.Try("ID_Nacionalidade", 0)
                        registo.IDTipoDoc = dr.Try("ID_TipoDocIdent", 0)
                        registo.Nome = dr.Try("NOME")
                        registo.OutroDocIdent = dr.Try("OutroDocIdent")
                        registo.Processo = dr.Try("NumeroProcesso")
                        registo.Sexo = dr.Try("SEXO")
                        registo.DataNascimento = dr.Try("Nascimento", New Date(1900, 1, 1))
                        registo.NIF = dr.Try("NFiscal")
                        registo.Cod_al_me = dr.Try("id_igefe")
                        lRegisto.Add(registo)

                    End If
                Next
            End If

            Return lRegisto
        End Function


        ''' <summary>
        ''' One flattened enrolment row. Generate merges duplicates and looks up postal code and
        ''' nationality from the two ids.
        ''' </summary>
        Private Class registo

            Public Property Nome As String
            Public Property Sexo As String
            Public Property IDNacionalidade As Int32
            Public Property IDCP As Int32
            Public Property Processo As Int32
            Public Property IDTipoDoc As Int32
            Public Property OutroDocIdent As String
            Public Property DataNascimento As DateTime
            Public Property NIF As String
            Public Property Cod_al_me As String
        End Class

        ''' <summary>
        ''' The outcome of SendNewStudents: the pruned students with their codes, the per-student
        ''' rejection messages, and a single general error that stays empty when the request and
        ''' updates succeeded.
        ''' </summary>
        Public Class ResultadoPreExp

            Public Property alunos As JS_Aluno
            Public Property erros As List(Of String)
            Public Property erroNoTry As String

        End Class
    End Class

End Namespace
