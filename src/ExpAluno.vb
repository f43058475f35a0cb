' Builds the student export payload. GetDataSource collects one flat registo per enrolment line
' and discipline from the regular database. When SharedVars enables them, it also reads the
' professional and recurrent databases, then keeps one turma per process number. Generate groups
' those rows by school code and collapses them into one PAln per distinct set of student fields,
' nesting under each student its turmas and, under each turma, its disciplines. GetSituacao and
' the two averbamento helpers supply situation and outcome codes, while GetCodigoPostal and
' GetNacionalidade query the MISI database once per student. School year, export date, prefixes
' and source switches all come from SharedVars, so they must be set before Generate runs.
Imports ExportacaoIGEFE.EXP_Aluno_IGEFE
Imports Newtonsoft.Json
Imports RestSharp
Imports InovarDal.DALMISI
Imports InovarDal.DALIDENT
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarServices.GLOBAL_.Profissional
Imports InovarServices.DALDTOs
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data

''' <summary>
''' Holds no fields of its own: every call to Generate re-runs all queries and rebuilds the result
''' from SharedVars and the databases.
''' </summary>
Public Class ExpAluno


#Region "Classes"

    ''' <summary>
    ''' One flat row per enrolment line and discipline, so the same student appears in many rows
    ''' that Generate regroups by Processo, turma and discipline. Each source sets exactly one of
    ''' regular, profissional and recorrente to True, and efa is only ever False here.
    ''' </summary>
    Private Class registo
        Public Property IdIgefe As String
        ''' <summary>
        ''' Student-level school year; the regular source reads it from the enrolment, while the
        ''' professional and recurrent sources copy the turma year into it.
        ''' </summary>
        Public Property FK_AnoAluno As Integer
        Public Property codEscola As String
        Public Property PK_Curso As String
        Public Property PK_Turma As String
        Public Property FK_Ano As Integer
        Public Property NomeTurma As String
        Public Property PK_Disciplina As String
        Public Property PK_NivelEnsino As Integer
        Public Property Nome As String
        Public Property Sexo As String
        Public Property IDNacionalidade As Integer
        Public Property IDCP As Integer
        Public Property NEE As Boolean
        Public Property Escalao As String
        ''' <summary>
        ''' Process number: the key Generate uses to attach turmas to a student, and the key of the
        ''' duplicate pass at the end of GetDataSource.
        ''' </summary>
        Public Property Processo As Integer
        Public Property MatricEletronica As String
        Public Property IDTipoDoc As Integer
        Public Property OutroDocIdent As String
        Public Property DataNascimento As Date
        Public Property NIF As String
        ''' <summary>
        ''' Code sent on each discipline; SituacaoGlobal below is the student-level code, and the
        ''' two only differ for regular turma years 14 to 16 and in the professional source.
        ''' </summary>
        Public Property Situacao As String
        Public Property DataSituacao As Date
        Public Property SituacaoGlobal As String
        ''' <summary>
        ''' Enrolment date; the duplicate pass compares it across a process's rows to choose which
        ''' turma survives.
        ''' </summary>
        Public Property DataMatriculaSituacaoGlobal As Date
        Public Property regular As Boolean
        Public Property profissional As Boolean
        Public Property recorrente As Boolean
        Public Property efa As Boolean
        Public Property NIF_EE As String
        ''' <summary>
        ''' Left as Nothing when neither guardian phone parses as Integer.
        ''' </summary>
        Public Property ContactoTelefonico_EE As Integer?
        Public Property OutroDocIdent_EE As String
        Public Property EMail_EE As String
        Public Property CodigoMisiDisciplina As Integer
        Public Property ParametroDisciplinaMISI As String
        Public Property FormacaoSecundario As String
        ''' <summary>
        ''' Course type: computed by the regular query from the turma year, fixed to CP for
        ''' professional rows and REG for recurrent rows.
        ''' </summary>
        Public Property tp_crs As String
    End Class

#End Region

    ''' <summary>
    ''' Turns the flat rows into schools, students, turmas and disciplines. Every grouping uses LINQ
    ''' Distinct over anonymous types whose fields are all Key, so rows merge only when every listed
    ''' field is equal. The year string joins the last two digits of AnoLetivo and of the next year,
    ''' e.g. 2023 gives 2324.
    ''' </summary>
    Public Function Generate() As JS_Aluno

        '//// Começamos com a data da exportação
        Dim dataExportacao As String = Dates.To_ddmmyyyy_ZeroPadded(SharedVars.DataExportacao)

        '//// AA+AA:  AA é ano letivo menos 2000
        Dim anoLetivo As String = SharedVars.AnoLetivo.ToString().Substring(2, 2) & (SharedVars.AnoLetivo + 1).ToString().Substring(2, 2)

        Dim dataRows = GetDataSource()
        ' Distinct school codes in first-seen order; with no rows from any source, escolas stays
        ' empty and the payload carries no schools.
        Dim codigosEscola As IEnumerable(Of String) = dataRows.Select(Function(x) x.codEscola).Distinct()

        '//// Criamos a lista de escolas para incluir no Json de output
        Dim escolas As New List(Of PEsc)

        ' Each school is processed independently; a student enrolled in two schools appears under
        ' both.
        For Each codEscola As String In codigosEscola

            ' A deferred query, enumerated again for each student, turma and discipline lookup
            ' below.
            Dim registosEscola = dataRows.Where(Function(x) x.codEscola = codEscola)

            Dim alunos As New List(Of PAln)

            ' One entry per distinct combination of these fields; if a student's rows differ in
            ' any of them, such as tp_crs or the regime flags, the same process number yields more
            ' than one PAln.
            Dim processos = registosEscola.Select(Function(t) New With {Key t.Nome, Key t.DataNascimento, Key t.Sexo, Key t.IDNacionalidade, Key t.IDCP, Key t.NEE, Key t.Escalao, Key t.Processo, Key t.MatricEletronica, Key t.PK_NivelEnsino, Key t.regular, Key t.profissional, Key t.recorrente, Key t.efa, Key t.IDTipoDoc, Key t.OutroDocIdent, Key t.NIF, Key t.NIF_EE, Key t.ContactoTelefonico_EE, Key t.OutroDocIdent_EE, Key t.EMail_EE, Key t.FK_AnoAluno, Key t.IdIgefe, Key t.SituacaoGlobal, Key t.tp_crs}).Distinct()

            For Each processo In processos

                '//// Código Postal
                Dim codigoPostal = GetCodigoPostal(processo.IDCP)

                '//// NEE
                Dim neeB As String = If(processo.NEE, "S", "N")

                '//// Escalao
                Dim escalaoB As String = "N"
                ' Only the last character matters: a value ending in A, B or C is sent as that
                ' letter, and an empty or any other value stays N.
                If processo.Escalao <> "" And processo.Escalao.EndsWith("A") Then
                    escalaoB = "A"
                ElseIf processo.Escalao <> "" And processo.Escalao.EndsWith("B") Then
                    escalaoB = "B"
                ElseIf processo.Escalao <> "" And processo.Escalao.EndsWith("C") Then
                    escalaoB = "C"
                End If

                '//// Outro Documento
                Dim listInfoOutro As New List(Of PDi)

                ' The NIF goes first when present; a stored 0 counts as absent.
                If {"", "0"}.Contains(processo.NIF) = False Then
                    listInfoOutro.Add(New PDi("NIF", processo.NIF))
                End If

                ' Only these six document types are mapped; any other IDTipoDoc adds no document
                ' entry besides the NIF.
                If {1, 2, 3, 4, 5, 55}.Contains(processo.IDTipoDoc) Then
                    Dim tipoDoc As String = ""
                    Select Case processo.IDTipoDoc
                        Case 1
                            tipoDoc = "BII"
                        Case 2
                            tipoDoc = "CED"
                        Case 3
                            tipoDoc = "PAS"
                        Case 4
                            tipoDoc = "AUT"
                        Case 5
                            tipoDoc = "CAC"
                        Case 55
                            tipoDoc = "CCE"

                    End Select

                    Dim valor As String = processo.OutroDocIdent
                    ' A stored 0 is sent as an empty number while the document type is still
                    ' listed.
                    If Trim(valor) = "0" Then valor = ""

                    ' Type 2 is added only when no NIF entry precedes it, e.g. a student with NIF
                    ' and type 2 gets just the NIF entry; every other mapped type is listed
                    ' alongside the NIF.
                    If processo.IDTipoDoc = 2 Then
                        If listInfoOutro.Count = 0 Then
                            listInfoOutro.Add(New PDi(tipoDoc, valor))
                        End If
                    Else
                        listInfoOutro.Add(New PDi(tipoDoc, valor))
                    End If

                End If


                '//// TrmPAlu
                Dim listaTurmas As New List(Of TrmPAlu)
                ' Turmas match on Processo alone within the school, so every regime the student
                ' has there contributes its turmas.
                Dim turmas = registosEscola.Where(Function(tt) tt.Processo = processo.Processo).Select(Function(tt) New With {Key tt.PK_Turma, Key tt.FK_Ano, Key tt.NomeTurma, Key tt.PK_NivelEnsino, Key tt.regular, Key tt.profissional, Key tt.efa, Key tt.recorrente, Key tt.PK_Curso, Key tt.tp_crs}).Distinct()

                For Each turma In turmas
                    Dim disciplinas As New List(Of DscplsTrm)
                    ' Disciplines must match the turma, the process and the student's four regime
                    ' flags; Distinct keeps one entry per code, date, situation, parameter and
                    ' training component.
                    Dim listaDisciplinas = registosEscola.Where(Function(dta) dta.PK_Turma = turma.PK_Turma AndAlso dta.Processo = processo.Processo AndAlso dta.regular = processo.regular AndAlso dta.profissional = processo.profissional AndAlso dta.recorrente = processo.recorrente AndAlso dta.efa = processo.efa).Select(Function(dta) New With {Key dta.CodigoMisiDisciplina, Key dta.DataSituacao, Key dta.Situacao, Key dta.ParametroDisciplinaMISI, Key dta.FormacaoSecundario}).Distinct()

                    ' Situation dates use the same zero-padded day-month-year formatting as the
                    ' export date.
                    For Each disciplina In listaDisciplinas
                        disciplinas.Add(New DscplsTrm(CStr(disciplina.CodigoMisiDisciplina), Dates.To_ddmmyyyy_ZeroPadded(disciplina.DataSituacao), disciplina.Situacao, disciplina.ParametroDisciplinaMISI, disciplina.FormacaoSecundario))
                    Next

                    ' A negative year from the shared conversion is sent as 0.
                    Dim anoTurma As Integer = SharedFunctions.RetificaAnoParaExportacao(turma.FK_Ano)
                    If anoTurma < 0 Then
                        anoTurma = 0
                    End If

                    ' Course level and modality both come from the turma's level of education, the
                    ' modality also from its regime flags.
                    listaTurmas.Add(New TrmPAlu(turma.PK_Turma, SharedFunctions.GetCCL(turma.PK_NivelEnsino), SharedFunctions.GetMod(turma.PK_NivelEnsino, turma.profissional, turma.recorrente, turma.efa), turma.PK_Curso, anoTurma, disciplinas, turma.tp_crs))
                Next

                '//// Id do encEducação
                Dim tipoDocEE As String = ""
                Dim numDocEE As String = "" '// só serve para provas externas...
                ' Trim turns a missing guardian document into an empty string, which the recurrent
                ' source always produces since it never fills the field, so those students skip
                ' the classification.
                Dim idEncEduc = Trim(processo.OutroDocIdent_EE)
                If {"", "0"}.Contains(idEncEduc) = False Then
                    ' The shared classifier decides from the text alone whether it looks like a
                    ' citizen card or another identity document.
                    Select Case UtilService.VerificaTipoDocumentoPossivel(idEncEduc)
                        Case TipoIdentificacaoEnum.CC_BI
                            tipoDocEE = "BII"
                            ' Any classification other than CC_BI or OADI leaves both values empty.
                            numDocEE = idEncEduc
                        Case TipoIdentificacaoEnum.OADI
                            tipoDocEE = "CAC"
                            numDocEE = idEncEduc
                    End Select
                End If

                ' Uses the student year, not the turma year, and clamps negatives to 0 the same
                ' way.
                Dim anoAluno As Integer = SharedFunctions.RetificaAnoParaExportacao(processo.FK_AnoAluno)
                If anoAluno < 0 Then
                    anoAluno = 0
                End If

                Dim dataNasc = Dates.To_ddmmyyyy_ZeroPadded(processo.DataNascimento)

                ' Course of the turma with the highest year, the first one met on ties; turmas
                ' always contains at least this process's own row, so FirstOrDefault never returns
                ' Nothing here.
                Dim curso = turmas.FirstOrDefault(Function(x) x.FK_Ano = turmas.Max(Function(f) f.FK_Ano)).PK_Curso

                ' Postal parts are cut to 4 and 3 characters after GetCodigoPostal left-pads them,
                ' so they always have exactly those lengths. The process number is passed as text
                ' in two separate arguments.
                alunos.Add(New PAln(processo.Nome, dataNasc, processo.Sexo, GetNacionalidade(processo.IDNacionalidade), Left(codigoPostal.Item1, 4), Left(codigoPostal.Item2, 3), "N", neeB, escalaoB, CStr(processo.Processo), processo.MatricEletronica, listInfoOutro, SharedFunctions.GetCCL(processo.PK_NivelEnsino), SharedFunctions.GetMod(processo.PK_NivelEnsino, processo.profissional, processo.recorrente, processo.efa), curso, anoAluno, tipoDocEE, numDocEE, processo.ContactoTelefonico_EE, processo.EMail_EE, processo.NIF_EE, listaTurmas, processo.IdIgefe, CStr(processo.Processo), processo.SituacaoGlobal, processo.tp_crs))

            Next

            escolas.Add(New PEsc(codEscola, alunos))

        Next

        Dim codUnidadeGeral = SharedVars.CodUnidadeOrganica
        ' Unit codes starting with 8 or 9 are sent as 000000, e.g. 912345 becomes 000000 while
        ' 123456 passes unchanged.
        If SharedVars.CodUnidadeOrganica.StartsWith("8") OrElse SharedVars.CodUnidadeOrganica.StartsWith("9") Then
            codUnidadeGeral = "000000"
        End If

        ' The header carries the export date, version, unit code, four-digit year string, school
        ' list and software name.
        Return New JS_Aluno(dataExportacao, SharedVars.Versao, codUnidadeGeral, anoLetivo, escolas, SharedVars.Software)

    End Function

    ''' <summary>
    ''' Returns the 4-digit and 3-digit parts of a postal code id.
    ''' </summary>
    Private Function GetCodigoPostal(idCP As Integer) As Tuple(Of String, String)

        ' Parameterised query on the id; one call per student, with no caching.
        Dim result = SQL.Q(BdItem.MISI, $"select {T_Codigos_Postai.Columns.Codigo}, {T_Codigos_Postai.Columns.CP3} from {InovarDal.DALMISI.Tables.T_Codigos_Postai} where {T_Codigos_Postai.Columns.Id} = @idCP", SQL.Parameter("idCP", idCP))

        If result.Rows.Count = 0 Then
            ' An id with no row, including 0 from a missing source value unless the table has id
            ' 0, yields 0000 and 000.
            Return New Tuple(Of String, String)("0000", "000")
        Else
            ' Null columns fall back to the zero defaults, and found values are left-padded, e.g.
            ' Codigo 123 becomes 0123 and CP3 5 becomes 005.
            Return New Tuple(Of String, String)(result.Rows(0).Try("Codigo", "0000").PadLeft(4, "0"c), result.Rows(0).Try("CP3", "000").PadLeft(3, "0"c))
        End If

    End Function

    ''' <summary>
    ''' Maps a MISI nationality id to its trimmed Sigla, one query per student.
    ''' </summary>
    Private Function GetNacionalidade(id As Integer) As String

        Dim result = SQL.Q(BdItem.MISI, $"select {Nacionalidade_Misi.Columns.Sigla} from {InovarDal.DALMISI.Tables.Nacionalidade_Misi} where {Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI} = @id",
                           SQL.Parameter("id", id))

        ' An id without a row falls back to PT.
        If result.Rows.Count = 0 Then
            Return "PT"
        Else
            Return result.FirstCell("PT").Trim()
        End If

    End Function

#Region "Get SQL"

    ''' <summary>
    ''' Collects rows in order from the regular source, then the professional and recurrent sources
    ''' only when their SharedVars switches are on. Each source filters on its own set of situation
    ''' ids, maps them to export codes, and builds PK_Turma from a prefix and a grouping dictionary.
    ''' A final pass from school year 2019 keeps one turma per process number.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)

        ' Maps each regular PK_Turma to a grouped turma number and name; every exported turma must
        ' be a key, or Item below throws KeyNotFoundException.
        Dim dicionario As Dictionary(Of Integer, Tuple(Of Integer, String)) = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()
        Dim registos = New List(Of registo)()

        ' The first two CASEs use the enrolment's own situation and date unless the turma year is
        ' 14, 15 or 16 or that situation is 1, 6 or 8; otherwise they take the enrolment line's.
        ' tp_crs depends only on the turma year, REG when no listed year matches. A null turma
        ' year counts as 0.
        Dim query As String = "select e.CodigoEscolaMISI, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, m.AlunoComNEE, m.EscalaoAse, " &
            " i.NumeroProcesso, m.IDMatriculaMISI, i.ID_TipoDocIdent, i.OutroDocIdent, " &
            "i.Nascimento, i.NFiscal, DataMatricula, m.FK_SituacaoDaMatricula, m.DataSituacaoDaMatricula, " &
            "CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.FK_SituacaoDaMatricula ELSE lm.FK_SituacaoMatricula END AS FK_SituacaoMatricula, " &
            "CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.DataSituacaoDaMatricula ELSE lm.DataSituacao END AS DataSituacao, " &
            "ee.NIF as NIF_EE, ee.Telefone as Telefone_EE, ee.telemovel as Telemovel_EE, " &
            "ee.DocIdent as OutroDocIdent_EE, ee.Email as Email_EE, m.FK_Nivel, m.pk_matricula, lm.Pk_LinhaMatricula, m.TransitaExtenso, " &
            "PK_MatrizCurricular, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, " &
            "cTipoSec.Fk_TipoDisciplina, cTipo.Designacao as TipoDisciplinaSecundario, ID_IGEFE," &
            "case when (isnull(t.FK_Ano, 0) in (18, 19, 20)) then 'CEF1' " &
            "when (isnull(t.FK_Ano, 0) in (21, 22)) then 'CEF2' " &
            "when (isnull(t.FK_Ano, 0) = 23) then 'CEF3' " &
            "when (isnull(t.FK_Ano, 0) = 47) then 'CEF4' " &
            "when (isnull(t.FK_Ano, 0) in (42, 43)) then 'CEF5' " &
            "when (isnull(t.FK_Ano, 0) in (44)) then 'CEF6' " &
            "else 'REG' end COLLATE database_default [tp_crs], " &
            "PLNM.Parametro ParametroPLNM " &
            "from M_Matricula m " &
            "join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
            "join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
            "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
            "join M_Turma t on oc.FK_Turma = PK_Turma " &
            "join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular " &
            "join C_Curso c on FK_Curso = PK_Curso " &
            "join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
            "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.fk_escola= PK_EscolaAgrupamento " &
            "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
            "join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma " &
            "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.FK_EncarregadoEducacao " &
            "left join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular " &
            "left join C_TipoDisciplinaSecundario cTipo on cTipo.Pk_TipoDisciplina = cTipoSec.Fk_TipoDisciplina " &
            "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.M_ParametroMega PLNM on lm.Pk_LinhaMatricula = PLNM.IdLinhaMatricula and App = 2 " &
            "where AnoLectivo = @AnoLetivo " &
            "and dtmisi.ExportarParaMISI = 1 " &
            "and m.ExportaAlunoMISI = 1"

        ' Only the school year is a parameter; database names are spliced in from SQL.GetBdName.
        Dim dt As DataTable = SQL.Q(BdItem.Regular, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
        ' School-year names loaded once and searched in memory for every row.
        Dim lista As List(Of NomeAnoEscolar) = New NomeAnoEscolarCollection().Load().ToList()

        If dt.Rows.Count > 0 Then

            ' Enrolment ids serve as an early exit and as the IN list of the grades query; being
            ' integers, String.Join yields a list such as 10, 11, 12.
            Dim ListaMatriculas As List(Of Integer) = dt.Distinct("pk_matricula")

            If ListaMatriculas.Any = False Then
                Return registos
            End If

            Dim listaTurmas As List(Of Integer) = dt.Distinct("PK_Turma")

            ' Discipline parameters per turma, enrolment and curricular matrix, looked up for each
            ' row and preferred over the row's own parameter when long enough.
            Dim listaParamMISIDisciplinaTurma As List(Of DTODisciplinaTurmaMISIAluno_Simple) = New MISIService().GetParametroDisciplinaTurmaMISIAluno(listaTurmas, AppItem.Regular)

            'Precisamos também de validar se o aluno tem o TOTAL de nota a anual de lancada em todas as disciplinas que exportaram nota.... 

            Dim dicionarioDisciplinaIdAval = SQL.Q(BdItem.Regular, $"select FK_LinhaMatricula, max(FK_Avaliacao) AS FK_Avaliacao from M_LinhaMatriculaNotasSecundario join M_LinhaMatriculaNotas on Fk_LinhaMatriculaNotas = PK_LinhaMatriculaNota join m_linhamatricula on fk_linhamatricula = pk_linhamatricula where fk_matricula  in ({String.Join(", ", ListaMatriculas)}) group by FK_LinhaMatricula", SQL.EmptyParam).ToDictionary(Of Integer, Integer)("FK_LinhaMatricula", "FK_Avaliacao")
            ' The grades query above keeps, per enrolment line, the highest FK_Avaliacao among its
            ' secondary grades. The year end is the latest p3datafim of school 1 for this year;
            ' with no row, the 1900 default makes the year count as ended below.
            Dim dataFimAnoLec As Date = SQL.Q(BdItem.Ident, "select max(p3datafim) from d_anoLectivo where fk_escola = 1 and Ano = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).FirstCell(Of Date)(New Date(1900, 1, 1))

            For Each row As DataRow In dt.Rows
                Dim reg As New registo()

                ' The enrolment's own situation and date are read separately from the CASE result
                ' because turma years 14 to 16 need both.
                Dim situacaoDaMatriculaAluno As Integer = row.Try("FK_SituacaoDaMatricula", 0)
                Dim dataSituacaodaMatriculaAluno As Date = row.Try("DataSituacaoDaMatricula", New Date(1900, 1, 1))

                ' Only rows whose chosen situation is 1, 2, 3, 4, 10 or 11 are exported; all
                ' others, including a missing value read as 0, are skipped.
                Dim situacao As Integer = row.Try("FK_SituacaoMatricula", 0)

                'Os alunos que podem ser exportados
                If {1, 2, 3, 4, 10, 11}.Contains(situacao) Then

                    '===========================================
                    'Codigo para Acertar os dados do NomeUrma e PK_Turma
                    'São criados no MIVILIO com os valores da MEGA mas não exportam com esses valores
                    '===========================================

                    Dim pkTurmaExportacao As Integer = row.Try("PK_Turma", 0)

                    ' The grouped pair replaces the turma's own id and name in the export; the
                    ' real id is kept only in pkTurmaExportacao for the parameter lookup.
                    Dim turmaAgrupada As Tuple(Of Integer, String) = dicionario.Item(CInt(row.Try("PK_Turma")))

                    reg.IdIgefe = row.Try("ID_IGEFE")
                    ' FK_Nivel from the enrolment is the student year; FK_Ano below is the turma
                    ' year.
                    reg.FK_AnoAluno = row.Try("FK_Nivel", 0)
                    reg.codEscola = row.Try("CodigoEscolaMISI")
                    reg.Escalao = row.Try("EscalaoAse")
                    reg.FK_Ano = row.Try("FK_Ano", 0)
                    reg.IDCP = row.Try("ID_Codigo_Postal", 0)
                    reg.IDNacionalidade = row.Try("ID_Nacionalidade", 0)
                    reg.IDTipoDoc = row.Try("ID_TipoDocIdent", 0)
                    reg.MatricEletronica = row.Try("IDMatriculaMISI")
                    reg.NEE = row.Try("AlunoComNEE", False)
                    reg.Nome = row.Try("NOME")
                    reg.NomeTurma = turmaAgrupada.Item2
                    reg.OutroDocIdent = row.Try("OutroDocIdent")
                    reg.PK_Curso = SharedVars.regularPrefixCurso & row.Try("PK_Curso")
                    Dim pkDisciplina As Integer = row.Try("PK_Disciplina", 0)
                    reg.PK_Disciplina = SharedVars.regularPrefixDisciplina & pkDisciplina
                    reg.CodigoMisiDisciplina = row.Try("CodigoMISI", 0)

                    reg.PK_NivelEnsino = row.Try("FK_NivelEnsino", 0)

                    If SharedVars.AnoLetivo >= 2023 Then

                        Dim anoEscolaridade As String = ""
                        Dim anoFKNomeAnoAluno = reg.FK_AnoAluno
                        ' Student years below 9 use the turma year to find the year name, e.g.
                        ' FK_Nivel 5 in a year-7 turma looks up name id 7; an unknown id leaves
                        ' the name empty.
                        If reg.FK_AnoAluno < 9 Then
                            anoFKNomeAnoAluno = row.Try("FK_Ano", 0)
                        End If
                        Dim nomeAno = lista.FirstOrDefault(Function(x) x.Pk_NomeAnoEscolar = anoFKNomeAnoAluno)
                        If nomeAno IsNot Nothing Then
                            anoEscolaridade = nomeAno.Designacao
                        End If

                        ' From 2023 the id joins prefix, grouped number, a hyphen, year name and
                        ' grouped name, e.g. group 12, year name 7 and name A give the prefix
                        ' followed by 12-7A.
                        reg.PK_Turma = $"{SharedVars.regularPrefixTurma}{turmaAgrupada.Item1}-{anoEscolaridade}{turmaAgrupada.Item2}"
                    Else
                        ' Before 2023 the prefix and grouped number alone identify the turma, so
                        ' turmas sharing a group number share an id.
                        reg.PK_Turma = $"{SharedVars.regularPrefixTurma}{turmaAgrupada.Item1}"
                    End If

                    reg.Processo = row.Try("NumeroProcesso")
                    reg.Sexo = row.Try("SEXO")
                    reg.DataNascimento = row.Try("Nascimento", New Date(1900, 1, 1))
                    reg.NIF = row.Try("NFiscal")
                    reg.regular = True
                    reg.profissional = False
                    reg.recorrente = False
                    reg.efa = False
                    reg.tp_crs = row.Try("tp_crs")
                    reg.ParametroDisciplinaMISI = row.Try("ParametroDisciplinaMISI", "")

                    Dim pkMatricula As Integer = row.Try("PK_Matricula", 0)
                    Dim pkMatrizCurricular As Integer = row.Try("PK_MatrizCurricular", 0)

                    ' Matched on the original turma id, the enrolment and the curricular matrix;
                    ' no match keeps the row's parameter.
                    Dim paramMisiDisciplinaTurma As DTODisciplinaTurmaMISIAluno_Simple = listaParamMISIDisciplinaTurma.FirstOrDefault(Function(x) x._FKTurma = pkTurmaExportacao AndAlso x._FKMatricula = pkMatricula AndAlso x._PKMatriz = pkMatrizCurricular)

                    ' A service parameter replaces the row's only when it has more than 3
                    ' characters after trimming.
                    If paramMisiDisciplinaTurma IsNot Nothing AndAlso Trim(paramMisiDisciplinaTurma._NomeParametro).Length > 3 Then
                        reg.ParametroDisciplinaMISI = paramMisiDisciplinaTurma._NomeParametro
                    End If

                    'Algo semelhante faz as disciplinas da FG ( Disciplinas com ParametroDisciplinaMISI vazio deverão ser substituídas com base nas tabelas PLNM)
                    If Not String.IsNullOrEmpty(row.Try("ParametroPLNM")) Then
                        ' Applied last, so a non-empty PLNM parameter wins over both the row's and
                        ' the service's parameter.
                        reg.ParametroDisciplinaMISI = row.Try("ParametroPLNM")
                    End If

                    ' Stays empty unless the turma-year 14 to 16 branch below sets it.
                    reg.FormacaoSecundario = ""
                    Dim PkLinhaMatricula = row.Try("Pk_LinhaMatricula", 0)

                    Dim dataMatricula = row.Try("DataMatricula", New Date(1900, 1, 1))
                    Dim datasituacao = row.Try("DataSituacao", New Date(1900, 1, 1))

                    ' Turma years 14, 15 and 16 get their own situation handling and the secondary
                    ' outcome below.
                    Dim isCEF As Boolean = {14, 15, 16}.Contains(reg.FK_Ano)

                    ' The enrolment date, not the situation date, drives the duplicate pass at the
                    ' end.
                    reg.DataMatriculaSituacaoGlobal = dataMatricula

                    If isCEF = True Then
                        'Nos CEF, o aluno DEIXA de aparecer como anulado independentemente de sair antes do fim do ano
                        'Por isso,caso o aluno esteja transferido(E não anulado porque deixa de existir), será exportado com TR ou EF fora do ano letivo

                        'Se o aluno está transferido, enviamos como Transferido
                        If situacaoDaMatriculaAluno = 3 Then
                            ' A transferred enrolment overrides the line: both codes become TR,
                            ' dated with the enrolment's situation date.
                            reg.Situacao = "TR"
                            reg.DataSituacao = dataSituacaodaMatriculaAluno
                            reg.SituacaoGlobal = reg.Situacao
                        Else
                            'Caso contrário, enviamos o estado da LM. Isto porque, nos CEF os alunos deixam de existir ao ponto de, no próximo ano letivo, até ser permitido terem o seu passos repetidos.

                            'Para isso, vamos exportar o estado da LM
                            Dim res = GetSituacao(situacao, dataMatricula, datasituacao)
                            reg.Situacao = res.Item1
                            reg.DataSituacao = res.Item2


                            ' The training component comes from the secondary discipline type text
                            ' and the MISI discipline code.
                            reg.FormacaoSecundario = SharedFunctions.GetFormacaoSecundario(row.Try("TipoDisciplinaSecundario", ""), reg.CodigoMisiDisciplina)

                            'Mas, a Situação Global tem de ser com base na SituacaoDaMatricula
                            reg.SituacaoGlobal = GetSituacao(situacaoDaMatriculaAluno, dataMatricula, dataSituacaodaMatriculaAluno).Item1

                        End If

                    Else
                        ' Other turma years use the CASE result for both codes, with the same
                        ' date.
                        Dim res = GetSituacao(situacao, dataMatricula, datasituacao)
                        reg.Situacao = res.Item1
                        reg.DataSituacao = res.Item2
                        reg.SituacaoGlobal = reg.Situacao

                    End If

                    ' Outcome codes replace MA only after the year end. Turma years 14 to 16 use
                    ' the line's highest secondary grade, the others use the TransitaExtenso text,
                    ' and an unmapped value keeps MA with its date. SituacaoGlobal is never
                    ' changed here.
                    If dataFimAnoLec < Now Then

                        'Se o ano letivo já terminou e o aluno está APROVADO, exportamos o result da avaliação que é obrigatória para TODOS os alunos
                        'Caso o aluno tenha feito exame, o averbamento de transita ou Nao ira ser PARTE integrante da AF. Por isso, o averbamento a Nivel basico deve sempre ser com base na TransitaExtenso
                        If reg.Situacao = "MA" Then

                            'Só execulto isto em LM com disciplina do secundário
                            If isCEF = True AndAlso dicionarioDisciplinaIdAval.ContainsKey(PkLinhaMatricula) Then
                                ' Only lines that have at least one secondary grade reach this
                                ' lookup.
                                Dim averbamento = GetAverbamentoDisciplinaSecundario(dicionarioDisciplinaIdAval(PkLinhaMatricula))
                                If Not String.IsNullOrEmpty(averbamento.Item1) Then
                                    reg.Situacao = averbamento.Item1
                                    reg.DataSituacao = averbamento.Item2
                                End If
                            End If

                            'Só execulto isto em LM com disciplina do BASICO
                            If isCEF = False Then
                                Dim transitaExt As String = row.Try("TransitaExtenso")
                                Dim averbamento = GetAverbamentoBasico(transitaExt)
                                ' An empty code, from unknown or missing text, leaves the
                                ' situation untouched.
                                If Not String.IsNullOrEmpty(averbamento.Item1) Then
                                    reg.Situacao = averbamento.Item1
                                    reg.DataSituacao = averbamento.Item2
                                End If
                            End If

                        End If
                    End If

                    ' A missing guardian yields empty strings through the Try defaults.
                    reg.NIF_EE = row.Try("NIF_EE", "")

                    reg.ContactoTelefonico_EE = Nothing '///  o contacto do encarregado educação pode vir como float no contactoDefault ..
                    Dim telefone As Integer = 0
                    ' The mobile is tried before the landline, and each must parse as a 32-bit
                    ' Integer: 912345678 is kept, while text with inner spaces or a country prefix
                    ' such as +351912345678 overflows or fails and leaves Nothing.
                    If Integer.TryParse(row.Try("Telemovel_EE", ""), telefone) Then
                        reg.ContactoTelefonico_EE = telefone
                    ElseIf Integer.TryParse(row.Try("Telefone_EE", ""), telefone) Then
                        reg.ContactoTelefonico_EE = telefone
                    End If

                    reg.OutroDocIdent_EE = row.Try("OutroDocIdent_EE", "")
                    reg.EMail_EE = row.Try("Email_EE", "")


                    registos.Add(reg)

                End If

            Next
        End If

        ' PROFISSIONAL

        If SharedVars.temProfissional Then

            ' Professional source: this dictionary plays the same role as the regular grouping,
            ' with the same KeyNotFoundException rule. The first school joined to Escolas_MISI
            ' supplies a fallback code, 0 when none matches. The next query takes, per enrolment,
            ' the lowest line situation among exportable lines and turmas, used as the global
            ' code.
            Dim agrupamentoProfissional = New SharedFunctions().GetDicionarioDeAgrupacoesProfissional()

            'Precisamos da escola para corrigir as turmas que estão criadas sem escola no MIVILIO pois na exportação são usadas as escolas do MIVILIO
            'Vamos utilizar o agrupamento em si, não o da matricula. Futuramente poderá ser necessário rever...
            Dim codEscolaAgrupamento As Integer = SQL.Q(BdItem.Profissional, $"select top(1) Cod_Escola from D_Escola join {SQL.GetBdName(BdItem.MISI)}.dbo.Escolas_MISI on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam).FirstCell(Of Integer)(0)


            'Necessario descobrir a situacao Global do aluno para conseguir fazer o mesmo exportando apenas as coisas que podemos ENVIAR
            Dim situacaoGlobalAlunoPorMatricula As Dictionary(Of Integer, Integer) = SQL.Q(BdItem.Profissional, $"select pk_matricula, min(fk_situacaomatricula) SituacaoGlobal from m_matricula join m_linhamatricula on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma on FK_Turma = PK_Turma where anolectivo = @AnoLetivo and ExportarMISI = 1 and ExportarTurmaParaMISI = 1 group by pk_matricula", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToDictionary(Of Integer, Integer)("pk_matricula", "SituacaoGlobal")


            ' The schools table is a left join here, so CodigoEscolaMISI may be empty and is
            ' replaced below.
            query = "select e.CodigoEscolaMISI, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, " &
                "i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, m.AlunoComNEE, m.EscalaoAse, " &
                "  i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, " &
                "DataMatricula, FK_SituacaoMatricula, DataSituacao, ee.NIF as NIF_EE, ee.Telefone as Telefone_EE, ee.telemovel as Telemovel_EE, " &
                "ee.Email as Email_EE, ee.DocIdent as OutroDocIdent_EE, d.Cod_MISI, d.ParametroDisciplinaMISI, ID_IGEFE, FK_ComponenteFormacao, PLNM.Parametro ParametroPLNM, pk_matricula, PK_MatrizCurricular " &
                "from M_Matricula m " &
                " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                " join M_Turma t on oc.FK_Turma = PK_Turma " &
                "join C_DistribuicaoCurricular on oc.FK_DistribuicaoCurricular = PK_DistribuicaoCurricular " &
                "join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " &
                " join C_Curso c on FK_Curso = PK_Curso " &
                "join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
                " left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.FK_EscolaAgrupamento= PK_EscolaAgrupamento " &
                " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao " &
                "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.M_ParametroMega PLNM on lm.Pk_LinhaMatricula = PLNM.IdLinhaMatricula and App = 1 " &
                "where AnoLectivo = @AnoLetivo " &
                "and m.ExportarMISI = 1 " &
                "and t.ExportarTurmaParaMISI = 1"

            Dim dtProf As DataTable = SQL.Q(BdItem.Profissional, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
            If dtProf.Rows.Count > 0 Then

                Dim listaTurmas As List(Of Integer) = dtProf.Distinct("PK_Turma")
                ' The abandonment situation id is looked up by its AB code rather than fixed.
                Dim idSitAbandono = New ProfissionalSituacaoDaMatricula().GetFKSituacaoMatricula("AB")
                Dim listaParamMISIDisciplinaTurma As List(Of DTODisciplinaTurmaMISIAluno_Simple) = New GLOBAL_.Profissional.ProfissionalMisiService().GetParametroDisciplinaTurmaMISIAluno(listaTurmas)

                For Each reg_Prof As DataRow In dtProf.Rows
                    Dim reg As New registo()
                    Dim situacaoDaMatriculaAluno As Integer = reg_Prof.Try("FK_SituacaoMatricula", 0)
                    ' Only line situations 1, 3 and 4 are exported from this source.
                    If {1, 3, 4}.Contains(situacaoDaMatriculaAluno) Then

                        Dim pkMatricula As Integer = reg_Prof.Try("pk_matricula", 0)

                        Dim turmaAgrupada As Tuple(Of Integer, String) = agrupamentoProfissional.Item(CInt(reg_Prof.Try("PK_Turma")))

                        Dim codEscola As String = reg_Prof.Try("CodigoEscolaMISI")

                        reg.IdIgefe = reg_Prof.Try("ID_IGEFE")
                        ' Rows without a school code use the fallback, e.g. 0 when no school
                        ' matched, becoming the text 0.
                        reg.codEscola = If(String.IsNullOrEmpty(codEscola), codEscolaAgrupamento.ToString(), codEscola)
                        reg.Escalao = reg_Prof.Try("EscalaoAse")
                        reg.FK_Ano = reg_Prof.Try("FK_Ano", 0)
                        ' The turma year doubles as the student year here.
                        reg.FK_AnoAluno = reg.FK_Ano
                        reg.IDCP = reg_Prof.Try("ID_Codigo_Postal", 0)
                        reg.IDNacionalidade = reg_Prof.Try("ID_Nacionalidade", 0)
                        reg.IDTipoDoc = reg_Prof.Try("ID_TipoDocIdent", 0)
                        reg.MatricEletronica = ""
                        reg.NEE = reg_Prof.Try("AlunoComNEE", False)
                        reg.Nome = reg_Prof.Try("NOME")
                        reg.NomeTurma = turmaAgrupada.Item2
                        reg.OutroDocIdent = reg_Prof.Try("OutroDocIdent")
                        reg.PK_Curso = SharedVars.profissionalPrefixCurso & reg_Prof.Try("PK_Curso")
                        reg.PK_Disciplina = SharedVars.profissionalPrefixDisciplina & reg_Prof.Try("PK_Disciplina", 0)
                        reg.CodigoMisiDisciplina = reg_Prof.Try("Cod_MISI", 0)
                        reg.PK_NivelEnsino = reg_Prof.Try("FK_NivelEnsino", 0)
                        If SharedVars.AnoLetivo >= 2023 Then
                            Dim valor As String = ""
                            ' From 2023, turma years 14, 15 and 16 are written as 10, 11 and 12,
                            ' and other years leave that part empty, e.g. group 5, year 15 and
                            ' name B give the prefix followed by 5-11B.
                            If reg.FK_AnoAluno = 14 Then valor = "10"
                            If reg.FK_AnoAluno = 15 Then valor = "11"
                            If reg.FK_AnoAluno = 16 Then valor = "12"

                            reg.PK_Turma = $"{SharedVars.profissionalPrefixTurma}{turmaAgrupada.Item1}-{valor}{turmaAgrupada.Item2}"
                        Else
                            reg.PK_Turma = $"{SharedVars.profissionalPrefixTurma}{turmaAgrupada.Item1}"
                        End If

                        reg.Processo = reg_Prof.Try("NumeroProcesso")
                        reg.Sexo = reg_Prof.Try("SEXO")
                        reg.DataNascimento = reg_Prof.Try("Nascimento", New Date(1900, 1, 1))
                        reg.NIF = reg_Prof.Try("NFiscal")
                        reg.regular = False
                        reg.profissional = True
                        reg.recorrente = False
                        reg.efa = False
                        reg.tp_crs = "CP"
                        reg.ParametroDisciplinaMISI = reg_Prof.Try("ParametroDisciplinaMISI", "")
                        Dim pkMatrizCurricular As Integer = reg_Prof.Try("PK_MatrizCurricular", 0)
                        ' Same lookup as the regular source, keyed on the row's own turma id,
                        ' enrolment and matrix.
                        Dim paramMisiDisciplinaTurma As DTODisciplinaTurmaMISIAluno_Simple = listaParamMISIDisciplinaTurma.FirstOrDefault(Function(x) x._FKTurma = CInt(reg_Prof.Try("PK_Turma")) AndAlso x._FKMatricula = pkMatricula AndAlso x._PKMatriz = pkMatrizCurricular)

                        If paramMisiDisciplinaTurma IsNot Nothing AndAlso Trim(paramMisiDisciplinaTurma._NomeParametro).Length > 3 Then
                            reg.ParametroDisciplinaMISI = paramMisiDisciplinaTurma._NomeParametro
                        End If

                        'Algo semelhante faz as disciplinas da FG ( Disciplinas com ParametroDisciplinaMISI vazio deverão ser substituídas com base nas tabelas PLNM)
                        If Not String.IsNullOrEmpty(reg_Prof.Try("ParametroPLNM")) Then
                            ' Applied last, so the PLNM parameter overrides both earlier values
                            ' when non-empty.
                            reg.ParametroDisciplinaMISI = reg_Prof.Try("ParametroPLNM")
                        End If
                        ' Every professional row defaults to FE; components 9 and 13 switch it to
                        ' FG.
                        reg.FormacaoSecundario = "FE"
                        Dim FK_ComponenteFormacao = reg_Prof.Try("FK_ComponenteFormacao", 0)
                        If FK_ComponenteFormacao = 9 OrElse FK_ComponenteFormacao = 13 Then reg.FormacaoSecundario = "FG"

                        reg.DataMatriculaSituacaoGlobal = reg_Prof.Try("DataMatricula", New Date(1900, 1, 1))
                        ' MA takes the enrolment date as its situation date; the other codes take
                        ' the line's situation date.
                        Select Case situacaoDaMatriculaAluno
                            Case 1
                                reg.Situacao = "MA"
                                reg.DataSituacao = reg_Prof.Try("DataMatricula", New Date(1900, 1, 1))
                            Case 2
                                reg.Situacao = "AM"
                                reg.DataSituacao = reg_Prof.Try("DataSituacao", New Date(1900, 1, 1))
                            Case 3
                                reg.Situacao = "TR"
                                reg.DataSituacao = reg_Prof.Try("DataSituacao", New Date(1900, 1, 1))
                            Case 4
                                reg.Situacao = "EF"
                                reg.DataSituacao = reg_Prof.Try("DataSituacao", New Date(1900, 1, 1))
                            Case 6
                                reg.Situacao = "MT"
                                reg.DataSituacao = reg_Prof.Try("DataSituacao", New Date(1900, 1, 1))
                            Case 7
                                reg.Situacao = "FA"
                                reg.DataSituacao = reg_Prof.Try("DataSituacao", New Date(1900, 1, 1))

                            Case idSitAbandono
                                reg.Situacao = "AB"
                                reg.DataSituacao = reg_Prof.Try("DataSituacao", New Date(1900, 1, 1))

                        End Select


                        If situacaoGlobalAlunoPorMatricula.ContainsKey(pkMatricula) Then

                            ' The lowest line situation sets the global code, e.g. lines in 3 and
                            ' 4 give 3 and so TR. A minimum not listed leaves SituacaoGlobal
                            ' unset. An enrolment absent from the map copies the line's code
                            ' instead.
                            Select Case situacaoGlobalAlunoPorMatricula.Item(pkMatricula)
                                Case 1
                                    reg.SituacaoGlobal = "MA"
                                Case 3
                                    reg.SituacaoGlobal = "TR"
                                Case 4
                                    reg.SituacaoGlobal = "EF"
                                Case idSitAbandono
                                    reg.SituacaoGlobal = "AB"
                            End Select

                        Else
                            'Caso o Aluno já NÃO exista no MIVILIO nem no SIGO podemos exportar com o ESTADO que estiver.
                            reg.SituacaoGlobal = reg.Situacao

                        End If

                        ' Guardian fields follow the same defaults and phone rule as the regular
                        ' source.
                        reg.NIF_EE = reg_Prof.Try("NIF_EE", "")
                        reg.ContactoTelefonico_EE = Nothing '///  o contacto do encarregado educação pode vir como float no contactoDefault ..
                        Dim telefone As Integer = 0
                        If Integer.TryParse(reg_Prof.Try("Telemovel_EE", ""), telefone) Then
                            reg.ContactoTelefonico_EE = telefone
                        ElseIf Integer.TryParse(reg_Prof.Try("Telefone_EE", ""), telefone) Then
                            reg.ContactoTelefonico_EE = telefone
                        End If

                        reg.EMail_EE = reg_Prof.Try("Email_EE", "")
                        reg.OutroDocIdent_EE = reg_Prof.Try("OutroDocIdent_EE", "")

                        registos.Add(reg)

                    End If

                Next
            End If
        End If

        ' RECORRENTE

        If SharedVars.temRecorrente Then
            ' Recurrent source: no school column is read, so every row gets the single code from
            ' D_Escola. The guardian document is not selected either, so OutroDocIdent_EE stays
            ' Nothing.
            query = "select c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, " &
                "i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, m.AlunoComNEE, m.EscalaoAse, " &
                " i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, " &
                "DataMatricula, FK_SituacaoMatricula, DataSituacao, ee.NIF as NIF_EE, ee.Telefone as Telefone_EE, " &
                "ee.telemovel as Telemovel_EE, ee.Email as Email_EE, d.Cod_MISI, d.ParametroDisciplinaMISI, ID_IGEFE " &
                "from M_Matricula m " &
                "join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                " join M_Turma t on oc.FK_Turma = PK_Turma " &
                " join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular " &
                " join C_Curso c on FK_Curso = PK_Curso " &
                " join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
                " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao " &
                "where AnoLectivo = @AnoLetivo " &
                "and m.ExportarAlunoMISI = 1 " &
                "and t.ExportarMISI = 1"

            ' First CodigoEscola in D_Escola, 0 when the table is empty.
            Dim codEscola = SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam).FirstCell(Of Int32)(0)
            Dim codEscolaDefault As String = codEscola.ToString()

            Dim agrupamento = New SharedFunctions().GetDicionarioDeAgrupacoesRecorrente()

            For Each reg_Recor As DataRow In SQL.Q(BdItem.Recorrente, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                Dim reg As New registo()
                Dim situacao As Integer = reg_Recor.Try("FK_SituacaoMatricula", 0)
                ' Line situations 1, 3, 4, 6 and 7 are exported.
                If {1, 4, 6, 3, 7}.Contains(situacao) Then

                    ' Throws KeyNotFoundException for a turma missing from the recurrent grouping
                    ' dictionary.
                    Dim turmaAgrupada As Tuple(Of Integer, String) = agrupamento.Item(CInt(reg_Recor.Try("PK_Turma")))

                    reg.IdIgefe = reg_Recor.Try("ID_IGEFE")
                    reg.codEscola = codEscolaDefault
                    reg.Escalao = reg_Recor.Try("EscalaoAse")
                    reg.FK_Ano = reg_Recor.Try("FK_Ano", 0)
                    ' The turma year doubles as the student year, as in the professional source.
                    reg.FK_AnoAluno = reg.FK_Ano
                    reg.IDCP = reg_Recor.Try("ID_Codigo_Postal", 0)
                    reg.IDNacionalidade = reg_Recor.Try("ID_Nacionalidade", 0)
                    reg.IDTipoDoc = reg_Recor.Try("ID_TipoDocIdent", 0)
                    reg.MatricEletronica = ""
                    reg.NEE = reg_Recor.Try("AlunoComNEE", False)
                    reg.Nome = reg_Recor.Try("NOME")
                    reg.NomeTurma = turmaAgrupada.Item2
                    reg.OutroDocIdent = reg_Recor.Try("OutroDocIdent")
                    reg.PK_Curso = SharedVars.recorrentePrefixCurso & reg_Recor.Try("PK_Curso")
                    reg.PK_Disciplina = SharedVars.recorrentePrefixDisciplina & reg_Recor.Try("PK_Disciplina", 0)
                    reg.CodigoMisiDisciplina = reg_Recor.Try("Cod_MISI", 0)
                    reg.PK_NivelEnsino = reg_Recor.Try("FK_NivelEnsino", 0)
                    If SharedVars.AnoLetivo >= 2023 Then
                        Dim valor As String = ""
                        If reg.FK_AnoAluno = 14 Then valor = "10"
                        If reg.FK_AnoAluno = 15 Then valor = "11"
                        If reg.FK_AnoAluno = 16 Then valor = "12"

                        ' Same 2023 turma id layout as the professional source, with the recurrent
                        ' prefix.
                        reg.PK_Turma = $"{SharedVars.recorrentePrefixTurma}{turmaAgrupada.Item1}-{valor}{turmaAgrupada.Item2}"
                    Else
                        reg.PK_Turma = $"{SharedVars.recorrentePrefixTurma}{turmaAgrupada.Item1}"
                    End If

                    reg.Processo = reg_Recor.Try("NumeroProcesso")
                    reg.Sexo = reg_Recor.Try("SEXO")
                    reg.DataNascimento = reg_Recor.Try("Nascimento", New Date(1900, 1, 1))
                    reg.NIF = reg_Recor.Try("NFiscal")
                    reg.regular = False
                    reg.profissional = False
                    reg.recorrente = True
                    reg.efa = False
                    reg.tp_crs = "REG"
                    reg.ParametroDisciplinaMISI = reg_Recor.Try("ParametroDisciplinaMISI", "")
                    reg.FormacaoSecundario = ""
                    reg.DataMatriculaSituacaoGlobal = reg_Recor.Try("DataMatricula", New Date(1900, 1, 1))
                    ' Situations 1, 6 and 7 are all sent as MA, dated with the enrolment date.
                    Select Case situacao
                        Case 1, 6, 7 '//// Matriculado
                            reg.Situacao = "MA"
                            reg.DataSituacao = reg_Recor.Try("DataMatricula", New Date(1900, 1, 1))
                        Case 3
                            reg.Situacao = "TR"
                            reg.DataSituacao = reg_Recor.Try("DataSituacao", New Date(1900, 1, 1))
                        Case 4
                            reg.Situacao = "EF"
                            reg.DataSituacao = reg_Recor.Try("DataSituacao", New Date(1900, 1, 1))
                        Case 10
                            reg.Situacao = "MT"
                            reg.DataSituacao = reg_Recor.Try("DataSituacao", New Date(1900, 1, 1))
                    End Select

                    ' This source has no separate global situation, so both codes are always
                    ' equal.
                    reg.SituacaoGlobal = reg.Situacao

                    reg.NIF_EE = reg_Recor.Try("NIF_EE", "")
                    reg.ContactoTelefonico_EE = Nothing '///  o contacto do encarregado educação pode vir como float no contactoDefault ..
                    Dim telefone As Integer = 0
                    ' Mobile first, then landline, each required to fit a 32-bit Integer.
                    If Integer.TryParse(reg_Recor.Try("Telemovel_EE", ""), telefone) Then
                        reg.ContactoTelefonico_EE = telefone
                    ElseIf Integer.TryParse(reg_Recor.Try("Telefone_EE", ""), telefone) Then
                        reg.ContactoTelefonico_EE = telefone
                    End If
                    reg.EMail_EE = reg_Recor.Try("Email_EE", "")
                    registos.Add(reg)
                End If

            Next
        End If

        '// Em Setembro de 2019, na versão de Setembro, com requisito do igefe, colocar uma matrícula pode implicar que a outra fica não válida
        '// vamos buscar o maior.
        If SharedVars.AnoLetivo >= 2019 Then
            ' From 2019, each process number with more than one row is reduced across all sources
            ' and schools together. The latest enrolment date wins; among rows with that date, the
            ' first non-MT row picks the turma, else the first row.
            Dim gruposPorProcesso = registos.GroupBy(Function(x) x.Processo).Where(Function(f) f.Count() > 1)
            For Each grupo In gruposPorProcesso

                Dim numeroProcesso As Integer = grupo.Key
                Dim dataMaxima As Date = grupo.Max(Function(f) f.DataMatriculaSituacaoGlobal)

                '//// Se existir alguma linha que não seja MT, ficará com essa linha
                Dim dado As registo = grupo.FirstOrDefault(Function(f) f.DataMatriculaSituacaoGlobal = dataMaxima And f.Situacao <> "MT")
                ' RemoveAll then drops rows of that process only when they are both in another
                ' turma and dated earlier, so rows in the chosen turma or at the latest date stay.
                ' E.g. turma X with an earlier date and turma Y with a later date: X's rows go,
                ' Y's stay.
                If dado Is Nothing Then dado = grupo.FirstOrDefault(Function(f) f.DataMatriculaSituacaoGlobal = dataMaxima)

                '//// As linhas que não correspondem vamos retirar das listas
                registos.RemoveAll(Function(f) f.Processo = numeroProcesso AndAlso f.PK_Turma <> dado.PK_Turma And f.DataMatriculaSituacaoGlobal <> dataMaxima)
            Next
        End If

        Return registos

    End Function

#End Region

#Region "EXTRAS"

    ''' <summary>
    ''' Maps a situation id to its code and date. Id 1 returns MA with the enrolment date; 2, 3, 4,
    ''' 7, 10 and 11 return their codes with the situation date. Any other id returns an empty code
    ''' with the situation date.
    ''' </summary>
    Private Function GetSituacao(idSit As Integer, dataMatricula As Date, dataSituacao As Date) As Tuple(Of String, Date)
        If idSit = 1 Then Return New Tuple(Of String, Date)("MA", dataMatricula)
        Dim valor As String = ""
        Select Case idSit
            Case 2
                valor = "AM"
            Case 3
                valor = "TR"
            Case 4
                valor = "EF"
            Case 7 '//// Falta Assidencia
                valor = "MT"
            Case 10 '//// App-misi do Sigo tem Abandono(Quando aluno nao for a escola ..)
                valor = "AB"
            Case 11 '//// App-misi do Sigo tem Faltas(Deve ir a partir do 5o levar faltas ..)
                valor = "FA"
        End Select
        Return New Tuple(Of String, Date)(valor, dataSituacao)
    End Function

    ''' <summary>
    ''' Maps the TransitaExtenso text to an outcome code: Concluiu and Aprovado both give CO, and
    ''' their negatives both give NC. Unmatched text, including Nothing, yields an empty code, which
    ''' the caller ignores.
    ''' </summary>
    Private Function GetAverbamentoBasico(transitaExt As String) As Tuple(Of String, Date)

        Dim averbamento As String = ""
        '//// Não Aprovado/Aprovado
        Select Case transitaExt
            Case "Certificado Escolar"
                averbamento = "CE"
            Case "Concluiu"
                averbamento = "CO"
            Case "Não concluiu"
                averbamento = "NC"
            Case "Aprovado"
                averbamento = "CO"
            Case "Não Aprovado"
                averbamento = "NC"
            Case "Transita"
                averbamento = "TN"
            Case "Não Transita"
                averbamento = "NT"
            Case "Em Proc. Avaliação"
                averbamento = "PA"
        End Select
        ' The date is always July 31 of AnoLetivo plus one, so school year 2023 gives July 31,
        ' 2024.
        Return New Tuple(Of String, Date)(averbamento, New Date(SharedVars.AnoLetivo + 1, 7, 31))
    End Function

    ''' <summary>
    ''' Maps a line's highest secondary grade id to an outcome: 1 TN, 2 NT, 3 CO, 4 and 5 NC, any
    ''' other an empty code. It uses the same July 31 date as the basic outcome.
    ''' </summary>
    Private Function GetAverbamentoDisciplinaSecundario(idAverb As Integer) As Tuple(Of String, Date)

        Dim averbamento As String = ""
        '//// Não Aprovado/Aprovado
        Select Case idAverb
            Case 1
                averbamento = "TN"
            Case 2
                averbamento = "NT"
            Case 3
                averbamento = "CO"
            Case 4, 5
                averbamento = "NC"
        End Select
        Return New Tuple(Of String, Date)(averbamento, New Date(SharedVars.AnoLetivo + 1, 7, 31))
    End Function

#End Region

End Class
