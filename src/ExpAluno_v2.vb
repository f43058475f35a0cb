Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.SQL
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions
Imports System.IO
Imports InovarMais.Core.Extensions.Dates
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarMais.Core.Extensions.Numbers
Imports ServiceStack.Text

''' <summary>
''' Builds the two IGEFE export payloads, student identity data and enrolments grouped by school,
''' from the regular and, when enabled, the profissional databases. GetDataSource produces one flat
''' registo per exported enrolment line, and Generate groups those registos by school and student to
''' build the JSON objects. All dates in the payload are formatted with To_ddmmyyyy_ZeroPadded.
''' </summary>
Public Class ExpAluno_v2

    ''' <summary>
    ''' Contact-type codes passed as the first argument of the contact entries that Generate builds
    ''' for students (PCon_v2) and for guardians (PConEe_v2).
    ''' </summary>
    Dim TelefoneResidencia As String = "TLF_RES"
    Dim TelefoneEmprego As String = "TLF_EMP"
    Dim Telemovel As String = "TLM"
    Dim Email As String = "EML"
    ''' <summary>
    ''' Evaluation-type codes. Every evaluation added in GetDataSource gets Quantitativa when
    ''' IsNumeric accepts the grade text and Qualitativa otherwise. For example, "14" is tagged QTA
    ''' and "Satisfaz" is tagged QLA.
    ''' </summary>
    Dim Qualitativa As String = "QLA"
    Dim Quantitativa As String = "QTA"

    ''' <summary>
    ''' Holds the subset of I_IdentAluno columns that the export needs. String properties default to
    ''' "" and dates default to 1/1/1900, so an empty instance created for a student with no row can
    ''' still be formatted without null checks.
    ''' </summary>
    Private Class AlunoLite
        Public Property Nome As String = ""
        Public Property Sexo As String = ""
        Public Property Id_Nacionalidade As Integer
        Public Property Id_Codigo_Postal As Integer
        Public Property NumeroProcesso As Integer
        Public Property Id_TipoDocIdent As Integer
        Public Property OutroDocIdent As String = ""
        Public Property Nascimento As DateTime = #1/1/1900#
        Public Property NFiscal As Integer
        Public Property NFiscalHasValue As Boolean
        Public Property Id_Igefe As String = ""
        Public Property Id_NaturalidadePais As Integer
        Public Property N_Benef As String = ""
        Public Property SubsidioNumero As String = ""
        Public Property ValidadeDocIdent As DateTime = #1/1/1900#
        Public Property TELEFONE1 As String = ""
        Public Property Email As String = ""
        Public Property Telemovel As String = ""
        Public Property Residencia As String = ""
        Public Property AnonimizarIgefe As Boolean
    End Class

    ''' <summary>
    ''' Links one enrolment line to one vocational module matrix entry. One row is created for each
    ''' V_LinhaMatriculaModuloVocacional record, and the rows are then grouped by line into
    ''' HashModulosVocacionaisLinha.
    ''' </summary>
    Private Class ModuloVocacionalLinha
        Public Property Fk_LinhaMatricula As Integer
        Public Property Fk_MatrizModuloVocacional As Integer
    End Class

    ''' <summary>
    ''' Holds the per-line term grades (1P, 2P, 3P), the final classification NotaCF and Nota_CFD.
    ''' When several rows exist for the same line, only the first row read is kept.
    ''' </summary>
    Private Class NotaLinha
        Public Property Nota1P As String
        Public Property Nota2P As String
        Public Property Nota3P As String
        Public Property NotaCF As String
        Public Property Nota_CFD As String
    End Class

    ''' <summary>
    ''' Holds one row from the shared Avaliacao table for semester schools. Rows are grouped into a
    ''' lookup keyed "Disciplina#Aluno#Turma", and Momento is matched against the ids in
    ''' SharedVars.momentosAvaliacao.
    ''' </summary>
    Private Class NotaSemestre
        Public Property Disciplina As String
        Public Property Aluno As String
        Public Property Turma As String
        Public Property Momento As Integer
        Public Property Valor As String
    End Class

    ''' <summary>
    ''' Holds one module grade from the shared Avaliacao table. Rows are grouped into a lookup keyed
    ''' "Disciplina#Modulo#Aluno", where Disciplina is a matrix-curricular id and Modulo is a
    ''' vocational-module matrix id, both compared as text.
    ''' </summary>
    Private Class NotaCEF
        Public Property Disciplina As String
        Public Property Modulo As String
        Public Property Aluno As String
        Public Property Data As Date
        Public Property Valor As String
    End Class

    ''' <summary>
    ''' Holds one profissional module grade, keyed in HashDtoAvaliacao by
    ''' "PK_Matricula#PK_Disciplina#PK_Turma". CodigoModulo is prefixed with "UFCD" to look up the
    ''' IGEFE discipline.
    ''' </summary>
    Private Class AvaliacaoProfissional
        Public Property PK_Matricula As Integer
        Public Property PK_Disciplina As Integer
        Public Property PK_Turma As Integer
        Public Property Nota As String
        Public Property DataNota As DateTime
        Public Property CodigoModulo As String
    End Class


    ''' <summary>
    ''' Holds one flattened export record per enrolment line (one discipline in one turma for one
    ''' student), filled in GetDataSource and consumed by Generate. App, together with the
    ''' regular/profissional/recorrente/efa flags, tells which database the record came from.
    ''' DataSituacaoGlobal stays Nothing when no real situation date exists.
    ''' </summary>
    Private Class registo

        ''' <summary>
        ''' One dated grade. UFCD is set only by the four-argument constructor, which is used for
        ''' module grades. Generate matches those grades to a module through this field, so grades
        ''' built with the three-argument constructor never match a module.
        ''' </summary>
        Public Class Avaliacao
            Public Property UFCD As String
            Public Property Nota As String
            Public Property Data As String
            Public Property TipoAval As String

            Public Sub New(Nota As String, Data As String, TipoAval As String)
                Me.Nota = Nota
                Me.Data = Data
                Me.TipoAval = TipoAval
            End Sub

            Public Sub New(UFCD As String, Nota As String, Data As String, TipoAval As String)
                Me.UFCD = UFCD
                Me.Nota = Nota
                Me.Data = Data
                Me.TipoAval = TipoAval
            End Sub

        End Class

        Public Property IdTurma As Integer
        Public Property App As Integer

        Public Property IdMatricula As Integer

        Public Property IdEE As Integer
        Public Property SNSEE As String
        Public Property CodigoEnquadramento As String
        Public Property PlataformaConsentimento As String
        Public Property DisciplinaIgefe As String
        Public Property NISSEE As String
        Public Property idTipoDocEE As Integer
        Public Property tipoEE As Integer
        Public Property nome_ee As String
        Public Property dt_nasc_ee As Date
        Public Property sexo_ee As String
        Public Property NaturalidadeEE As Integer
        Public Property NacionalidadeEE As Integer
        Public Property morada_ee As String
        Public Property id_cp_ee As Integer

        Public Property FK_AnoAluno As Integer
        Public Property FK_Escola As Integer
        Public Property CodEscolaFallback As String
        Public Property FK_IdentAluno As Integer
        Public Property PK_Curso As String
        Public Property CodigoTurma As String
        Public Property FK_Ano As Integer
        Public Property NomeTurma As String
        Public Property PK_Disciplina As String
        Public Property PK_NivelEnsino As Integer

        Public Property NEE As Boolean
        Public Property Escalao As String
        Public Property MatricEletronica As String

        Public Property Situacao As String
        Public Property DataSituacao As Date
        Public Property SituacaoGlobal As String
        Public Property DataMatriculaSituacaoGlobal As Date
        Public Property DataSituacaoGlobal As Date?

        Public Property regular As Boolean
        Public Property profissional As Boolean
        Public Property recorrente As Boolean
        Public Property efa As Boolean

        Public Property NIF_EE As String
        Public Property ContactoTelefonico_EE As Integer?
        Public Property ContactoTelemovel_EE As Integer?
        Public Property OutroDocIdent_EE As String
        Public Property EMail_EE As String

        Public Property ParametroDisciplinaMISI As String
        Public Property FormacaoSecundario As String
        Public Property tp_crs As String

        Public Property lAvaliacao As List(Of Avaliacao)
        Public Property lUFCD As List(Of String)

        Public Property lAvaliacaoModulos As List(Of Avaliacao)

        Public Property override_mdl As String
        Public Property area_rch As String

    End Class

    ''' <summary>
    ''' Copies guardian fields from either the regular or the profissional guardian entity into the
    ''' registo, so both branches fill the same properties. Strings pass through Nz, so null becomes
    ''' "". When the consent platform is empty it defaults to "INOVARALUNOS", and that value later
    ''' feeds every consent entry built for this guardian.
    ''' </summary>
    Private Shared Sub AplicarDadosEE(r As registo, idEE As Integer, sns As String, codigoEnquadramento As String, plataformaConsentimento As String, niss As String, idTipoDoc As Integer, tipo As Integer, nome As String, dataNascimento As Date, sexo As String, naturalidade As Integer, nacionalidade As Integer, morada As String, idCodigoPostal As Integer)
        r.IdEE = idEE
        r.SNSEE = Nz(sns)
        r.CodigoEnquadramento = Nz(codigoEnquadramento)
        r.PlataformaConsentimento = Nz(plataformaConsentimento)
        If String.IsNullOrEmpty(r.PlataformaConsentimento) Then
            r.PlataformaConsentimento = "INOVARALUNOS"
        End If
        r.NISSEE = Nz(niss)
        r.idTipoDocEE = idTipoDoc
        r.tipoEE = tipo
        r.nome_ee = Nz(nome)
        r.dt_nasc_ee = dataNascimento
        r.sexo_ee = Nz(sexo)
        r.NaturalidadeEE = naturalidade
        r.NacionalidadeEE = nacionalidade
        r.morada_ee = Nz(morada)
        r.id_cp_ee = idCodigoPostal
    End Sub

    ''' <summary>
    ''' Indexes the per-student discipline parameters by (turma, matricula, matriz curricular). When
    ''' two items share a key, the first one in the list is kept and later ones are ignored.
    ''' </summary>
    Private Shared Function HashDtoParametroAlunos(l As List(Of DTODisciplinaTurmaMISIAluno_Simple)) As Dictionary(Of Tuple(Of Integer, Integer, Integer), DTODisciplinaTurmaMISIAluno_Simple)
        'Não filtrar pelos itens a exportar. será filtrado posteriormente....
        Dim result As New Dictionary(Of Tuple(Of Integer, Integer, Integer), DTODisciplinaTurmaMISIAluno_Simple)
        For Each d In l
            Dim k = Tuple.Create(d._FKTurma, d._FKMatricula, d._PKMatriz)
            If Not result.ContainsKey(k) Then
                result(k) = d
            End If
        Next
        Return result
    End Function


    ''' <summary>
    ''' Adds or replaces one AlunoLite per PK_IdentAluno row, so a repeated id keeps the last row.
    ''' NFiscalHasValue is read directly from DBNull, which lets Generate tell a missing tax number
    ''' apart from a stored 0. A missing NASCIMENTO or ValidadeDocIdent falls back to 1/1/1900.
    ''' </summary>
    Private Shared Sub PreencherAlunosLite(dt As DataTable, result As Dictionary(Of Integer, AlunoLite))
        For Each r As DataRow In dt.Rows
            Dim id = Data.DataRows.Try(r, "PK_IdentAluno", 0)
            result(id) = New AlunoLite With {
            .Nome = Data.DataRows.Try(r, "NOME"),
            .Sexo = Data.DataRows.Try(r, "SEXO"),
            .Id_Nacionalidade = Data.DataRows.Try(r, "ID_Nacionalidade", 0),
            .Id_Codigo_Postal = Data.DataRows.Try(r, "ID_Codigo_Postal", 0),
            .NumeroProcesso = Data.DataRows.Try(r, "NumeroProcesso", 0),
            .Id_TipoDocIdent = Data.DataRows.Try(r, "ID_TipoDocIdent", 0),
            .OutroDocIdent = Data.DataRows.Try(r, "OutroDocIdent"),
            .Nascimento = Data.DataRows.Try(Of DateTime)(r, "NASCIMENTO", #1/1/1900#),
            .NFiscal = Data.DataRows.Try(r, "NFiscal", 0),
            .NFiscalHasValue = Not r.IsNull("NFiscal"),
            .Id_Igefe = Data.DataRows.Try(r, "ID_IGEFE"),
            .Id_NaturalidadePais = Data.DataRows.Try(r, "ID_NaturalidadePais", 0),
            .N_Benef = Data.DataRows.Try(r, "N_BENEF"),
            .SubsidioNumero = Data.DataRows.Try(r, "SubsidioNumero"),
            .ValidadeDocIdent = Data.DataRows.Try(Of DateTime)(r, "ValidadeDocIdent", #1/1/1900#),
            .TELEFONE1 = Data.DataRows.Try(r, "TELEFONE1"),
            .Email = Data.DataRows.Try(r, "EMAIL"),
            .Telemovel = Data.DataRows.Try(r, "Telemovel"),
            .Residencia = Data.DataRows.Try(r, "RESIDENCIA"),
            .AnonimizarIgefe = Data.DataRows.Try(Of Boolean)(r, "AnonimizarIgefe", False)}
        Next
    End Sub

    ''' <summary>
    ''' Loads student identity rows for the given ids. The ids are passed through GetSplittedList
    ''' with size 2000, and each resulting list is inlined into a separate IN (...) query.
    ''' </summary>
    Private Shared Function DaAlunosLite(idsAlunos As List(Of Integer)) As Dictionary(Of Integer, AlunoLite)
        Dim result As New Dictionary(Of Integer, AlunoLite)

        For Each l In InovarDal.Utils.UtilService.GetSplittedList(idsAlunos, 2000)
            PreencherAlunosLite(SQL.Q(BdItem.Ident, "select PK_IdentAluno, NOME, SEXO, ID_Nacionalidade, ID_Codigo_Postal, NumeroProcesso, ID_TipoDocIdent, OutroDocIdent, NASCIMENTO, NFiscal, ID_IGEFE, ID_NaturalidadePais, N_BENEF, SubsidioNumero, ValidadeDocIdent, TELEFONE1, EMAIL, Telemovel, RESIDENCIA, AnonimizarIgefe from I_IdentAluno where PK_IdentAluno in (" & String.Join(", ", l) & ")"), result)
        Next

        ' Every requested id that has no identity row gets an empty AlunoLite. This keeps the
        ' later lAlunos(f.FK_IdentAluno) lookups in Generate from throwing KeyNotFoundException.
        For Each id In idsAlunos.Where(Function(x) Not result.ContainsKey(x))
            result(id) = New AlunoLite
        Next

        ' An empty entry is always present under key 0, so registos whose student id was read as
        ' the default 0 also resolve.
        result(0) = New AlunoLite

        Return result
    End Function

    ''' <summary>
    ''' Builds a map from (guardian id, application) to that guardian's consent codes, querying
    ''' regular guardians with AppItem.Regular and profissional guardians with AppItem.Profissional.
    ''' Guardians without consents get no key, and Generate then leaves their consent list as
    ''' Nothing.
    ''' </summary>
    Private Function GetConsentimentos(lIdEEAlunos As List(Of Integer), lIdEEProf As List(Of Integer)) As Dictionary(Of Tuple(Of Integer, AppItem), List(Of String))
        Dim result = New Dictionary(Of Tuple(Of Integer, AppItem), List(Of String))

        If lIdEEAlunos.Any() Then
            Dim lEE = DataAcessFactorys.ConsentimentoFactory.GetByEEs(lIdEEAlunos, AppItem.Regular)
            For Each g In lEE.GroupBy(Function(x) x.IdEE)
                result(Tuple.Create(g.Key, AppItem.Regular)) = g.Select(Function(x) x.CodigoConsentimento).ToList()
            Next
        End If

        If lIdEEProf.Any() Then
            Dim lEE = DataAcessFactorys.ConsentimentoFactory.GetByEEs(lIdEEProf, AppItem.Profissional)
            For Each g In lEE.GroupBy(Function(x) x.IdEE)
                result(Tuple.Create(g.Key, AppItem.Profissional)) = g.Select(Function(x) x.CodigoConsentimento).ToList()
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Produces every exportable registo for the current AnoLetivo. It first preloads lookups, then
    ''' walks the regular enrolment-line query, then the profissional one when
    ''' SharedVars.temProfissional is set, and finally drops older duplicate enrolments from 2019
    ''' on. Each registo is one discipline line, so a student normally appears several times.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)

        ' Maps a regular turma id to a tuple whose Item1 feeds IdTurma and CodigoTurma and whose
        ' Item2 is the turma name. Indexing it with a turma it does not contain throws.
        Dim HashAgrupRegular = (New SharedFunctions).GetDicionarioDeAgrupacoesRegular
        Dim result As New List(Of registo)

        ' Per-line parameter overrides keyed by (IdLinhaMatricula, App). The regular loop looks up
        ' App 2 and the profissional loop looks up App 1, and a non-empty value there beats every
        ' other parameter source.
        Dim HashParametroMega = New Dictionary(Of Tuple(Of Integer, Integer), String)
        For Each r As DataRow In SQL.Q(BdItem.Ident, "select IdLinhaMatricula, App, Parametro from M_ParametroMega").Rows
            HashParametroMega(Tuple.Create(Data.DataRows.Try(r, "IdLinhaMatricula", 0), Data.DataRows.Try(r, "App", 0))) = Data.DataRows.Try(r, "Parametro")
        Next

        ' These two maps turn a matriz curricular into the Designacao of its secundário discipline
        ' type, which GetFormacaoSecundario then consumes for secundário rows.
        Dim HashTipoDisciplinaSecundario = New Dictionary(Of Integer, Integer)
        For Each r As DataRow In SQL.Q(BdItem.Regular, "select Fk_MatrizCurricular, Fk_TipoDisciplina from C_CorrespondenciaTipoDisciplinasSecundario").Rows
            HashTipoDisciplinaSecundario(Data.DataRows.Try(r, "Fk_MatrizCurricular", 0)) = Data.DataRows.Try(r, "Fk_TipoDisciplina", 0)
        Next

        Dim HashPkTipoDisciplinaSecundario = New Dictionary(Of Integer, String)
        For Each r As DataRow In SQL.Q(BdItem.Regular, "select Pk_TipoDisciplina, Designacao from C_TipoDisciplinaSecundario").Rows
            HashPkTipoDisciplinaSecundario(Data.DataRows.Try(r, "Pk_TipoDisciplina", 0)) = Data.DataRows.Try(r, "Designacao")
        Next


        ' Selects one row per regular enrolment line whose turma discipline is flagged for MISI
        ' export. The dtmisi join requires AppItem = 2 and a matching level or a null/0 level. For
        ' turmas with FK_Ano outside 14-16 whose matricula situation is not 1, 6 or 8,
        ' FK_SituacaoMatricula/DataSituacao come from the matricula; otherwise they come from the
        ' line. tp_crs is derived from FK_Ano groups, with 'REG' as the default.
        Dim sqlAluno = "select t.fk_escola FK_Escola, c.Codigo_Interno, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, " &
            "d.PK_Disciplina, c.FK_NivelEnsino, m.FK_Aluno pk_identaluno, m.AlunoComNEE, m.EscalaoAse, " &
            " m.IDMatriculaMISI, DataMatricula, m.FK_SituacaoDaMatricula, m.DataSituacaoDaMatricula, " &
            "CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.FK_SituacaoDaMatricula ELSE lm.FK_SituacaoMatricula END AS FK_SituacaoMatricula, " &
            "CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.DataSituacaoDaMatricula ELSE lm.DataSituacao END AS DataSituacao, " &
            "m.FK_EncarregadoEducacao, m.FK_Nivel, m.pk_matricula, lm.Pk_LinhaMatricula, m.TransitaExtenso, PK_MatrizCurricular, " &
            "dtmisi.Igefe, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI," &
            "case when (isnull(t.FK_Ano, 0) in (18, 19, 20)) then 'CEF1' when (isnull(t.FK_Ano, 0) in (21, 22)) then 'CEF2' when (isnull(t.FK_Ano, 0) = 23) then 'CEF3' " &
                "when (isnull(t.FK_Ano, 0) = 47) then 'CEF4' when (isnull(t.FK_Ano, 0) in (42, 43)) then 'CEF5' when (isnull(t.FK_Ano, 0) in (44)) then 'CEF6' else 'REG' end COLLATE database_default [tp_crs], FK_GrupoOpcaoDisciplinar, " &
        "NivelPIEF, AlunoPIEF " &
        "from M_Matricula m join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
        "join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
        "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
        "join M_Turma t on oc.FK_Turma = PK_Turma " &
        "join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular " &
        "join C_Curso c on FK_Curso = PK_Curso " &
        "join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
        "join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and " &
            "PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 2 and (dtmisi.fk_nivel = m.fk_nivel or " &
        "isnull(dtmisi.fk_nivel, 0) = 0) " &
        "where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1 and m.ExportaAlunoMISI = 1"

        Dim dt = SQL.Q(BdItem.Regular, sqlAluno, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

        If dt.Rows.Count > 0 Then
            ' If the query returned rows but no distinct pk_matricula, the function returns the
            ' empty list at once, without running the profissional block or the duplicate filter.
            Dim listaMatriculas = Data.DataTables.Distinct(dt, "pk_matricula")
            If Not listaMatriculas.Any() Then Return result

            Dim listaTurmas = Data.DataTables.Distinct(dt, "PK_Turma")
            Dim lLinhaMatricula = Data.DataTables.Distinct(dt, "Pk_LinhaMatricula")
            ' The year-name map is built from the union of FK_Nivel, NivelPIEF and FK_Ano. This
            ' guarantees that the FK_AnoAluno or FK_Ano later used as a key in the CodigoTurma
            ' step is present.
            Dim HashNomeAnoEscolar = InovarServices.EnsinoBasico.UtilService.HashNomeAnoEscolar(Data.DataTables.Distinct(dt, "FK_Nivel") _
                .Concat(Data.DataTables.Distinct(dt, "NivelPIEF")) _
                .Concat(Data.DataTables.Distinct(dt, "FK_Ano")).Distinct().ToList())

            Dim HashParametroDisciplinaTurma = HashDtoParametroAlunos((New InovarServices.GLOBAL_.MISIService).GetParametroDisciplinaTurmaMISIAluno(listaTurmas, AppItem.Regular))

            ' Highest FK_Avaliacao per enrolment line among the secundário grade records of the
            ' selected matriculas. The value becomes the secundário averbamento once the third
            ' term has ended.
            Dim HashNotaMaxPorLinhaMatricula As Dictionary(Of Integer, Integer) =
                Data.DataTables.ToDictionary(Of Integer, Integer)(SQL.Q(BdItem.Regular, "select FK_LinhaMatricula, max(FK_Avaliacao) AS FK_Avaliacao from " &
                      "M_LinhaMatriculaNotasSecundario join M_LinhaMatriculaNotas on Fk_LinhaMatriculaNotas = " &
                      "PK_LinhaMatriculaNota join m_linhamatricula on fk_linhamatricula = pk_linhamatricula " &
                      "where fk_matricula  in (" & String.Join(", ", listaMatriculas) &
                      ") group by FK_LinhaMatricula", SQL.EmptyParam), "FK_LinhaMatricula", "FK_Avaliacao")

            ' End date of the third term, taken as the maximum p3datafim of school 1 for the year.
            ' With no row it defaults to 1/1/1900, which always counts as past, so the end-of-year
            ' averbamento logic runs in that case.
            Dim fim3periodo As DateTime = Data.DataTables.FirstCell(Of DateTime)(SQL.Q(BdItem.Ident, "select max(p3datafim) from d_anoLectivo where fk_escola = 1 and Ano = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)), #1/1/1900#)

            Dim HashNotaLinha As New Dictionary(Of Integer, NotaLinha)
            ' The left join to the secundário grade table can return several rows per line. The
            ' loop that follows keeps only the first row for each PK_LinhaMatricula.
            Dim dtnotaslinha = SQL.Q(BdItem.Regular, "select lm.PK_LinhaMatricula, Nota1P, Nota2P, Nota3P, NotaCF, Nota_CFD from M_Matricula m join M_LinhaMatricula lm on PK_Matricula = FK_Matricula" &
                                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular" &
                                " join M_Turma t on oc.FK_Turma = PK_Turma join M_LinhaMatriculaNotas on lm.PK_LinhaMatricula = FK_LinhaMatricula left join M_LinhaMatriculaNotasSecundario on PK_LinhaMatriculaNota = Fk_LinhaMatriculaNotas" &
                                " where AnoLectivo = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

            For Each r As DataRow In dtnotaslinha.Rows
                Dim idLM = Data.DataRows.Try(r, "PK_LinhaMatricula", 0)
                If Not HashNotaLinha.ContainsKey(idLM) Then
                    HashNotaLinha(idLM) = New NotaLinha() With {
                        .Nota1P = Data.DataRows.Try(r, "Nota1P"),
                        .Nota2P = Data.DataRows.Try(r, "Nota2P"),
                        .Nota3P = Data.DataRows.Try(r, "Nota3P"),
                        .NotaCF = Data.DataRows.Try(r, "NotaCF"),
                        .Nota_CFD = Data.DataRows.Try(r, "Nota_CFD")
                    }
                End If
            Next

            ' Semester grades from the shared Avaliacao table, grouped by
            ' "Disciplina#Aluno#Turma". Disciplina holds a JSON-like key that the semester branch
            ' rebuilds character by character, so that text must match exactly. A key that is
            ' absent yields an empty sequence rather than an error.
            Dim notasSemestre = (From r As DataRow In SQL.Q(BdItem.Regular,
                                                      "select Disciplina, Aluno, Turma, Momento, Valor from Avaliacao join AvaliacaoNotas n on NotaId = n.Id " &
                             " where Actividade = 'Avaliacao' and AnoLectivo = " & SharedVars.AnoLetivo & " And AplicacaoOrigem = 2").Rows()
                           Select New NotaSemestre() With {
                               .Disciplina = Data.DataRows.Try(r, "Disciplina"),
                               .Aluno = Data.DataRows.Try(r, "Aluno"),
                               .Turma = Data.DataRows.Try(r, "Turma"),
                               .Momento = Data.DataRows.Try(r, "Momento", 0),
                               .Valor = Data.DataRows.Try(r, "Valor")}).ToLookup(Function(x) x.Disciplina & "#" & x.Aluno & "#" & x.Turma)

            Dim examesService As New InovarServices.EnsinoBasico.ExamesService()
            Dim listaModulosVocacionaisLinha As New List(Of ModuloVocacionalLinha)
            Dim listaModulosVocacionaisMatriz As New List(Of DALENSINOBASICO.MatrizModuloVocacional)
            Dim notasCEF As ILookup(Of String, NotaCEF) = Nothing
            ' Vocational-module grades load only when there are enrolment lines and at least one
            ' line has modules with a loaded matrix entry. Otherwise notasCEF stays Nothing and
            ' module grades are skipped per registo.
            If lLinhaMatricula.Any() Then
                Dim dtModulosLinha As DataTable = SQL.Q(BdItem.Regular, "select lm.PK_LinhaMatricula FK_LinhaMatricula, lmv.FK_MatrizModuloVocacional from M_Matricula m join M_LinhaMatricula lm on m.PK_Matricula = lm.FK_Matricula" &
                            " join M_OfertaTurno on lm.FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular" &
                            " join M_Turma t on oc.FK_Turma = PK_Turma join V_LinhaMatriculaModuloVocacional lmv on lm.PK_LinhaMatricula = lmv.FK_LinhaMatricula" &
                            " where AnoLectivo = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

                For Each r As DataRow In dtModulosLinha.Rows
                    listaModulosVocacionaisLinha.Add(New ModuloVocacionalLinha() With {
                        .Fk_LinhaMatricula = Data.DataRows.Try(r, "FK_LinhaMatricula", 0),
                        .Fk_MatrizModuloVocacional = Data.DataRows.Try(r, "FK_MatrizModuloVocacional", 0)
                    })
                Next

                If listaModulosVocacionaisLinha.Any() Then
                    ' Module matrix entries are fetched through the SubSonic collection with an IN
                    ' condition, one query per list returned by GetSplittedList with size 2000.
                    For Each l In InovarDal.Utils.UtilService.GetSplittedList(listaModulosVocacionaisLinha.Select(Function(x) x.Fk_MatrizModuloVocacional).ToList(), 2000)
                        listaModulosVocacionaisMatriz.AddRange((New DALENSINOBASICO.MatrizModuloVocacionalCollection).Where(DALENSINOBASICO.MatrizModuloVocacional.Columns.Pk_MatrizModuloVocacional, SubSonic.Comparison.In, l).Load().GetList())
                    Next

                    If listaModulosVocacionaisMatriz.Any() Then
                        Dim lCurricularIds = String.Join(", ", listaModulosVocacionaisMatriz.Select(Function(x) String.Format("'{0}'", x.Fk_MatrizCurricular)).ToList())
                        Dim lModuloIds = String.Join(", ", listaModulosVocacionaisMatriz.Select(Function(x) String.Format("'{0}'", x.Pk_MatrizModuloVocacional)).ToList())

                        ' Both id lists are inlined as quoted strings because the Avaliacao
                        ' columns are compared as text. The lookup key order
                        ' (curricular#module#student) is the same as the key built in the
                        ' per-registo module loop.
                        notasCEF = (From r As DataRow In SQL.Q(BdItem.Regular,
                                   "select Disciplina, Modulo, Aluno, Turma, Data, Valor
from Avaliacao
join AvaliacaoNotas n on NotaId = n.Id
where Modulo in (" & lModuloIds & ") And Disciplina in (" & lCurricularIds & ") And AnoLectivo = " & SharedVars.AnoLetivo &
                                   " And AplicacaoOrigem = 2").Rows()
                                      Select New NotaCEF() With {
                               .Disciplina = Data.DataRows.Try(r, "Disciplina"),
                               .Modulo = Data.DataRows.Try(r, "Modulo"),
                               .Aluno = Data.DataRows.Try(r, "Aluno"),
                               .Data = Data.DataRows.Try(Of DateTime)(r, "Data", #1/1/1900#),
                               .Valor = Data.DataRows.Try(r, "Valor")}).ToLookup(Function(x) x.Disciplina & "#" & x.Modulo & "#" & x.Aluno)
                    End If
                End If
            End If

            ' Module lines grouped by enrolment line, plus module matrix entries by id. Duplicate
            ' matrix ids keep the first entry, so the later ContainsKey filter and indexer agree.
            Dim HashModulosVocacionaisLinha As ILookup(Of Integer, ModuloVocacionalLinha) = listaModulosVocacionaisLinha.ToLookup(Function(x) x.Fk_LinhaMatricula)
            Dim HashModulosVocacionaisMatriz As Dictionary(Of Integer, DALENSINOBASICO.MatrizModuloVocacional) = listaModulosVocacionaisMatriz.GroupBy(Function(x) x.Pk_MatrizModuloVocacional).ToDictionary(Function(x) x.Key, Function(x) x.First())
            ' Guardians indexed by id. The loop indexes this map directly, so a row whose
            ' FK_EncarregadoEducacao is missing from the result would throw.
            Dim HashEE As Dictionary(Of Integer, DALIDENT.EncarregadoEducacao) = InovarServices.EnsinoBasico.UtilService.HashEncEdc(Data.DataTables.Distinct(dt, "FK_EncarregadoEducacao"))

            For Each r As DataRow In dt.Rows
                ' The raw matricula-level situation drives SituacaoGlobal and the "MA"/"TR"
                ' branch, while the line-level FK_SituacaoMatricula (the CASE column) decides both
                ' whether the row is exported and the per-discipline situation.
                Dim FK_SituacaoMatricula = Data.DataRows.Try(r, "FK_SituacaoDaMatricula", 0)
                Dim DataSituacaoMatricula = Data.DataRows.Try(Of Date)(r, "DataSituacaoDaMatricula", #1/1/1900#)
                Dim FK_SituacaoMatricula_LinhaMatricula = Data.DataRows.Try(r, "FK_SituacaoMatricula", 0)
                ' Only lines whose CASE-derived situation is 1, 2, 3, 4, 10 or 11 produce a
                ' registo.
                If {1, 2, 3, 4, 10, 11}.Contains(FK_SituacaoMatricula_LinhaMatricula) Then 'Se nao, desconsiderar este registo
                    Dim idt = Data.DataRows.Try(r, "PK_Turma", 0)
                    Dim codigoTurma = HashAgrupRegular(idt).Item1
                    Dim idAluno = Data.DataRows.Try(r, "pk_identaluno", 0)

                    Dim obj As New registo
                    obj.IdTurma = codigoTurma
                    obj.App = AppItem.Regular

                    Dim idEE = Data.DataRows.Try(r, "FK_EncarregadoEducacao", 0)
                    Dim ee = HashEE(idEE)

                    AplicarDadosEE(obj, ee.Pk_EncarregadoEducacao, ee.Sns, ee.CodigoEnquadramento, ee.PlataformaConsentimento, ee.Niss, ee.IdTipoDoc, ee.Tipo, ee.Nome, ee.DataNascimento, ee.Sexo, ee.Fk_Naturalidade, ee.Fk_Nacionalidade, ee.Residencia, ee.Fk_CodigoPostal)

                    obj.DisciplinaIgefe = Data.DataRows.Try(r, "Igefe")
                    obj.FK_AnoAluno = Data.DataRows.Try(r, "FK_Nivel", 0)
                    ' For PIEF students, the student year is taken from NivelPIEF, and FK_Nivel is
                    ' kept when NivelPIEF is null.
                    Dim AlunoPIEF = Data.DataRows.Try(Of Boolean)(r, "AlunoPIEF", False)
                    If AlunoPIEF Then
                        obj.FK_AnoAluno = Data.DataRows.Try(r, "NivelPIEF", obj.FK_AnoAluno)
                    End If
                    obj.FK_Escola = Data.DataRows.Try(r, "FK_Escola", 0)

                    obj.Escalao = Data.DataRows.Try(r, "EscalaoAse")
                    obj.FK_Ano = Data.DataRows.Try(r, "FK_Ano", 0)
                    obj.FK_IdentAluno = idAluno
                    obj.MatricEletronica = Data.DataRows.Try(r, "IDMatriculaMISI")
                    obj.NEE = Data.DataRows.Try(Of Boolean)(r, "AlunoComNEE", False)
                    obj.NomeTurma = HashAgrupRegular(idt).Item2

                    ' Course and discipline ids get the regular prefixes from SharedVars, so they
                    ' cannot collide with profissional ids, which get different prefixes.
                    obj.PK_Curso = SharedVars.regularPrefixCurso & Data.DataRows.Try(r, "PK_Curso")
                    Dim idDisciplina As Integer = Data.DataRows.Try(r, "PK_Disciplina", 0)
                    obj.PK_Disciplina = SharedVars.regularPrefixDisciplina & idDisciplina

                    obj.PK_NivelEnsino = Data.DataRows.Try(r, "FK_NivelEnsino", 0)
                    obj.regular = True
                    obj.profissional = False
                    obj.recorrente = False
                    obj.efa = False
                    obj.tp_crs = Data.DataRows.Try(r, "tp_crs")

                    obj.ParametroDisciplinaMISI = Data.DataRows.Try(Of String)(r, "ParametroDisciplinaMISI", "")
                    ' For nível 5 courses, specific Codigo_Interno values force a calendar model
                    ' (EAE or PIP) and an area (AV, CT, CS or LH). Generate applies both only when
                    ' PK_NivelEnsino is 5. Each area list is checked in turn, and any
                    ' Codigo_Interno not listed leaves area_rch Nothing.
                    If obj.PK_NivelEnsino = 5 Then
                        Dim codigoInterno = Data.DataRows.Try(r, "Codigo_Interno", 0)
                        'EAE ensino aprendizagem estruturada
                        Dim lEAE As Integer() = {340, 341, 342, 343, 344, 345, 346, 347, 639, 640, 641, 642, 643, 644, 645, 646}

                        If lEAE.Contains(codigoInterno) Then
                            obj.override_mdl = "EAE"
                        End If

                        If codigoInterno = 9128 Then
                            obj.override_mdl = "PIP"
                        End If

                        If {203, 281, 281, 616, 638, 700}.Contains(codigoInterno) Then
                            obj.area_rch = "AV"
                        End If

                        If {635, 635, 613, 278, 200, 200, 278, 697}.Contains(codigoInterno) Then
                            obj.area_rch = "CT"
                        End If

                        If {636, 636, 279, 201, 201, 279, 614, 698}.Contains(codigoInterno) Then
                            obj.area_rch = "CS"
                        End If

                        If {637, 637, 615, 280, 202, 202, 280, 699}.Contains(codigoInterno) Then
                            obj.area_rch = "LH"
                        End If

                    End If


                    ' From 2023 the turma code embeds the school-year designation. Students whose
                    ' FK_AnoAluno is below 9 use the turma FK_Ano instead. For example, prefix +
                    ' code "T1" + "-" + designation "7" + name "A" gives prefix + "T1-7A".
                    If SharedVars.AnoLetivo >= 2023 Then
                        Dim ano As String = ""
                        Dim fk_ano = obj.FK_AnoAluno
                        If obj.FK_AnoAluno < 9 Then
                            fk_ano = Data.DataRows.Try(r, "FK_Ano", 0)
                        End If

                        ano = HashNomeAnoEscolar(fk_ano).Designacao
                        obj.CodigoTurma = SharedVars.regularPrefixTurma & HashAgrupRegular(idt).Item1 & "-" & ano & HashAgrupRegular(idt).Item2
                    Else
                        obj.CodigoTurma = SharedVars.regularPrefixTurma & HashAgrupRegular(idt).Item1
                    End If

                    Dim IdMatricula As Integer = Data.DataRows.Try(r, "PK_Matricula", 0)
                    Dim IdMatrizCurricular As Integer = Data.DataRows.Try(r, "PK_MatrizCurricular", 0)

                    obj.IdMatricula = IdMatricula

                    ' The designation stays "" when the matrix has no secundário type. A failed
                    ' second TryGetValue sets it to Nothing, which the following check turns back
                    ' into "".
                    Dim IdTipoDisciplinaSecundario As Integer = 0
                    Dim designacaoTipoDisciplina As String = ""
                    If HashTipoDisciplinaSecundario.TryGetValue(IdMatrizCurricular, IdTipoDisciplinaSecundario) Then
                        HashPkTipoDisciplinaSecundario.TryGetValue(IdTipoDisciplinaSecundario, designacaoTipoDisciplina)
                    End If
                    If designacaoTipoDisciplina Is Nothing Then
                        designacaoTipoDisciplina = ""
                    End If

                    ' Parameter precedence, from lowest to highest: the query column, then the
                    ' per-student DTO name when its trimmed length exceeds 3, then
                    ' M_ParametroMega. A DTO Igefe value also replaces the turma-level
                    ' DisciplinaIgefe.
                    Dim p As DTODisciplinaTurmaMISIAluno_Simple = Nothing
                    HashParametroDisciplinaTurma.TryGetValue(Tuple.Create(idt, IdMatricula, IdMatrizCurricular), p)

                    If p IsNot Nothing AndAlso Trim(p._NomeParametro).Length > 3 Then
                        obj.ParametroDisciplinaMISI = p._NomeParametro
                    End If

                    If p IsNot Nothing AndAlso Not String.IsNullOrEmpty(p._Igefe) Then
                        obj.DisciplinaIgefe = p._Igefe
                    End If

                    Dim parametro2 As String = Nothing
                    If HashParametroMega.TryGetValue(Tuple.Create(Data.DataRows.Try(r, "Pk_LinhaMatricula", 0), 2), parametro2) Then
                        If Not String.IsNullOrEmpty(parametro2) Then
                            obj.ParametroDisciplinaMISI = parametro2
                        End If
                    End If

                    obj.FormacaoSecundario = ""

                    Dim IdLinhaMatricula As Integer = Data.DataRows.Try(r, "Pk_LinhaMatricula", 0)
                    Dim DataMatricula As Date = Data.DataRows.Try(Of Date)(r, "DataMatricula", #1/1/1900#)
                    Dim DataSituacao As Date = Data.DataRows.Try(Of Date)(r, "DataSituacao", #1/1/1900#)

                    ' Secundário status depends on the turma FK_Ano (14, 15 or 16), not on the
                    ' student year. It decides FormacaoSecundario and which averbamento source
                    ' applies.
                    Dim ehSecundario As Boolean = {14, 15, 16}.Contains(obj.FK_Ano)

                    ' DataSituacaoGlobal stays Nothing unless the matricula has a real (post-1900)
                    ' situation date. Generate then substitutes 31 August of the following year.
                    obj.DataMatriculaSituacaoGlobal = DataMatricula

                    If DataSituacaoMatricula.Year > 1900 Then
                        obj.DataSituacaoGlobal = DataSituacaoMatricula
                    End If


                    If ehSecundario Then
                        obj.FormacaoSecundario = SharedFunctions.GetFormacaoSecundario(designacaoTipoDisciplina, 0)

                        ' A matricula in situation 3 is exported per discipline as active ("MA")
                        ' from the enrolment date. Otherwise GetSituacao maps the line situation:
                        ' for example, line situation 4 gives ("EF", DataSituacao), and anything
                        ' other than 2 or 4 gives ("MA", DataMatricula).
                        If FK_SituacaoMatricula = 3 Then
                            obj.Situacao = "MA"
                            obj.DataSituacao = DataMatricula
                            obj.SituacaoGlobal = "TR"
                        Else
                            Dim t = GetSituacao(FK_SituacaoMatricula_LinhaMatricula, DataMatricula, DataSituacao)
                            obj.Situacao = t.Item1
                            obj.DataSituacao = t.Item2
                        End If
                    Else
                        If FK_SituacaoMatricula = 3 Then
                            obj.Situacao = "MA"
                            obj.DataSituacao = DataMatricula
                            obj.SituacaoGlobal = "TR"
                        Else
                            Dim t = GetSituacao(FK_SituacaoMatricula_LinhaMatricula, DataMatricula, DataSituacao)
                            obj.Situacao = t.Item1
                            obj.DataSituacao = t.Item2
                        End If
                    End If

                    ' The global situation comes from the matricula-level id. Ids not listed in
                    ' GetSituacaoGlobal give "MA".
                    obj.SituacaoGlobal = GetSituacaoGlobal(FK_SituacaoMatricula, DataMatricula, DataSituacaoMatricula).Item1

                    ' NIF is exported only when the guardian has one. The mobile number is tried
                    ' first; only when it does not parse as an Integer is the landline tried, so
                    ' at most one of the two contacts is set. Numbers outside the Integer range
                    ' fail to parse and are dropped.
                    obj.NIF_EE = If(ee.NifHasValue, ee.Nif.ToString(), "")
                    obj.ContactoTelefonico_EE = Nothing
                    obj.ContactoTelemovel_EE = Nothing

                    Dim telefone = 0
                    If Integer.TryParse(ee.Telemovel, telefone) Then
                        obj.ContactoTelemovel_EE = telefone
                    ElseIf Integer.TryParse(ee.Telefone, telefone) Then
                        obj.ContactoTelefonico_EE = telefone
                    End If
                    obj.OutroDocIdent_EE = Nz(ee.DocIdent)
                    obj.EMail_EE = Nz(ee.Email)

                    obj.lAvaliacao = New List(Of registo.Avaliacao)

                    Dim nl As NotaLinha = Nothing
                    HashNotaLinha.TryGetValue(IdLinhaMatricula, nl)

                    ' NotaCFD takes precedence over NotaCF for the final-period grade in both the
                    ' semester and the term branches. Both stay "" when the line has no grade row.
                    Dim NotaCF_Registo As String = ""
                    Dim NotaCFD As String = ""
                    If nl IsNot Nothing Then
                        NotaCF_Registo = nl.NotaCF
                        NotaCFD = nl.Nota_CFD
                    End If

                    Dim UltimaNotaSemestre = ""

                    ' In semester mode, grades come from the shared Avaliacao table. The key is
                    ' rebuilt as {"IdDisciplina":d,"IdGrupo":g,"IdTipo":t}#aluno#turma, with t
                    ' being the secundário type id (0 when there is none).
                    If SharedVars.semestres Then
                        Dim idTipo = IdTipoDisciplinaSecundario
                        Dim idGrupo As Integer = Data.DataRows.Try(r, "FK_GrupoOpcaoDisciplinar", 0)

                        Dim chave = "{""IdDisciplina"":" & idDisciplina & ",""IdGrupo"":" & idGrupo & ",""IdTipo"":" & idTipo & "}"
                        Dim lNotas = notasSemestre(chave & "#" & idAluno & "#" & idt)

                        ' Intermediate moments are skipped, and only the first grade stored for
                        ' each moment is used. Non-final moments are dated at the moment's end.
                        ' The final moment (PeriodoClassico 3) is dated at dataFim3P and prefers
                        ' CFD, then CF, then the raw value. Only that last fallback records
                        ' UltimaNotaSemestre.
                        For Each momento In SharedVars.momentosAvaliacao
                            If Not momento.Intercalar Then
                                Dim nota = lNotas.Where(Function(x) x.Momento = momento.Id)
                                If nota.Any() Then
                                    Dim valor = nota.First().Valor
                                    If momento.PeriodoClassico <> 3 Then
                                        If Not String.IsNullOrEmpty(valor) Then
                                            obj.lAvaliacao.Add(New registo.Avaliacao(valor, momento.Fim.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(valor), Quantitativa, Qualitativa)))
                                        End If
                                    Else
                                        If Not String.IsNullOrEmpty(NotaCFD) Then
                                            obj.lAvaliacao.Add(New registo.Avaliacao(NotaCFD, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(NotaCFD), Quantitativa, Qualitativa)))
                                        ElseIf Not String.IsNullOrEmpty(NotaCF_Registo) Then
                                            obj.lAvaliacao.Add(New registo.Avaliacao(NotaCF_Registo, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(NotaCF_Registo), Quantitativa, Qualitativa)))

                                        ElseIf Not String.IsNullOrEmpty(valor) Then
                                            'Verifica se tenho nota de frequencia
                                            UltimaNotaSemestre = valor
                                            obj.lAvaliacao.Add(New registo.Avaliacao(valor, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(valor), Quantitativa, Qualitativa)))
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' In term mode, grades 1P and 2P are dated at the ends of terms 1 and 2.
                        ' The third slot prefers CFD, then CF, then 3P, dated at dataFim3P.
                        ' UltimaNotaSemestre is always set to 3P, and the final score is compared
                        ' against it further down.
                        If nl IsNot Nothing Then
                            Dim Nota1P = nl.Nota1P
                            Dim Nota2P = nl.Nota2P
                            Dim Nota3P = nl.Nota3P

                            UltimaNotaSemestre = Nota3P

                            If Not String.IsNullOrEmpty(Nota1P) Then
                                obj.lAvaliacao.Add(New registo.Avaliacao(Nota1P, SharedVars.dataFim1P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(Nota1P), Quantitativa, Qualitativa)))
                            End If
                            If Not String.IsNullOrEmpty(Nota2P) Then
                                obj.lAvaliacao.Add(New registo.Avaliacao(Nota2P, SharedVars.dataFim2P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(Nota2P), Quantitativa, Qualitativa)))
                            End If

                            If Not String.IsNullOrEmpty(NotaCFD) Then
                                obj.lAvaliacao.Add(New registo.Avaliacao(NotaCFD, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(NotaCFD), Quantitativa, Qualitativa)))
                            ElseIf Not String.IsNullOrEmpty(NotaCF_Registo) Then
                                obj.lAvaliacao.Add(New registo.Avaliacao(NotaCF_Registo, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(NotaCF_Registo), Quantitativa, Qualitativa)))
                            ElseIf Not String.IsNullOrEmpty(Nota3P) Then
                                'Verifica se tenho nota de frequencia
                                obj.lAvaliacao.Add(New registo.Avaliacao(Nota3P, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(Nota3P), Quantitativa, Qualitativa)))
                            End If

                        End If
                    End If

                    ' End-of-year averbamento applies only once the third term has ended and only
                    ' to registos still "MA". Secundário lines use the highest grade id of the
                    ' line; other lines use the exam service's final score and TransitaExtenso. A
                    ' non-empty result replaces Situacao and DataSituacao.
                    If fim3periodo < Now() AndAlso obj.Situacao = "MA" Then
                        If ehSecundario AndAlso HashNotaMaxPorLinhaMatricula.ContainsKey(IdLinhaMatricula) Then
                            Dim averb = GetAverbamentoDisciplinaSecundario(HashNotaMaxPorLinhaMatricula(IdLinhaMatricula))
                            If Not String.IsNullOrEmpty(averb.Item1) Then
                                obj.Situacao = averb.Item1
                                obj.DataSituacao = averb.Item2
                            End If
                        End If

                        If Not ehSecundario Then
                            Dim fscore = examesService.GetFinalScore(IdMatricula, idDisciplina)
                            Dim negativa As Boolean = False
                            Dim admitidoExame As Boolean = False

                            ' A numeric final score that falls Between 1 and 2 counts as negative,
                            ' which forces "NC" in GetAverbamentoBasico whatever TransitaExtenso
                            ' says.
                            If IsNumeric(fscore.NotaFinal) AndAlso CInt(fscore.NotaFinal).Between(1, 2) Then
                                negativa = True
                            End If

                            If String.IsNullOrEmpty(fscore.NotaFinal) Then
                                admitidoExame = True
                            End If

                            Dim transitaExt = Data.DataRows.Try(r, "TransitaExtenso")
                            Dim averb = GetAverbamentoBasico(transitaExt, negativa, admitidoExame)
                            If Not String.IsNullOrEmpty(averb.Item1) Then
                                obj.Situacao = averb.Item1
                                obj.DataSituacao = averb.Item2
                            End If

                            ' A positive numeric final score is added as an extra grade dated the
                            ' day after dataFim3P, unless it equals the last term/semester grade
                            ' already exported. For example, final "3" with 3P "3" adds nothing,
                            ' while final "4" with 3P "3" adds a grade.
                            If IsNumeric(fscore.NotaFinal) AndAlso CInt(fscore.NotaFinal) > 0 AndAlso fscore.NotaFinal <> UltimaNotaSemestre Then
                                obj.lAvaliacao.Add(New registo.Avaliacao(fscore.NotaFinal, SharedVars.dataFim3P.AddDays(1).To_ddmmyyyy_ZeroPadded(), If(IsNumeric(fscore.NotaFinal), Quantitativa, Qualitativa)))
                            End If
                        End If


                    End If

                    obj.lAvaliacaoModulos = New List(Of registo.Avaliacao)

                    obj.lUFCD = New List(Of String)
                    ' Module codes (Cod) of the line's vocational modules fill lUFCD. Module ids
                    ' without a loaded matrix entry are dropped.
                    Dim ModulosVocacionaisLinha = HashModulosVocacionaisLinha(IdLinhaMatricula).ToList()
                    If ModulosVocacionaisLinha.Any() Then
                        Dim lMatrizModuloVocacional = ModulosVocacionaisLinha.Select(Function(x) x.Fk_MatrizModuloVocacional).ToList().Where(Function(id) HashModulosVocacionaisMatriz.ContainsKey(id)).[Select](Function(id) HashModulosVocacionaisMatriz(id)).ToList()
                        If lMatrizModuloVocacional IsNot Nothing Then
                            obj.lUFCD = lMatrizModuloVocacional.Select(Function(x) x.Cod).ToList()
                        End If

                        ' For each module, only the first stored CEF grade for this student is
                        ' used. It is tagged with the module Cod so that Generate can match it to
                        ' the same UFCD entry.
                        If lMatrizModuloVocacional.Any() AndAlso notasCEF IsNot Nothing Then
                            For Each m In lMatrizModuloVocacional
                                Dim notasModulo = notasCEF(m.Fk_MatrizCurricular.ToString() & "#" & m.Pk_MatrizModuloVocacional.ToString() & "#" & idAluno.ToString())
                                If notasModulo.Any() Then
                                    Dim valor = notasModulo.First().Valor
                                    Dim data = notasModulo.First().Data
                                    If Not String.IsNullOrEmpty(valor) Then
                                        obj.lAvaliacaoModulos.Add(New registo.Avaliacao(m.Cod, valor, data.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(valor), Quantitativa, Qualitativa)))
                                    End If


                                End If
                            Next
                        End If
                    End If


                    result.Add(obj)
                End If
            Next
        End If

        ' The profissional database is read only when the installation has that module. Its
        ' records reuse the same registo shape, with App = Profissional and tp_crs "CP".
        If SharedVars.temProfissional Then
            Dim HashAgrupProf = (New SharedFunctions).GetDicionarioDeAgrupacoesProfissional
            ' The first Cod_Escola of a D_Escola row joined to Escolas_MISI becomes
            ' CodEscolaFallback. Generate uses that fallback when the school's grouping record has
            ' no MISI code.
            Dim IdEscolaCodigoMISI As Integer = Data.DataTables.FirstCell(Of Integer)(SQL.Q(BdItem.Profissional, "select top(1) Cod_Escola from D_Escola " & "join " & SQL.GetBdName(BdItem.MISI) & ".dbo.Escolas_MISI " & "on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam), 0)

            ' Lowest situation id per exportable profissional matricula. It supplies
            ' SituacaoGlobal, and its keys restrict the grade query. When it is empty, the whole
            ' profissional branch produces nothing.
            Dim HashSituacao = Data.DataTables.ToDictionary(Of Integer, Integer)(SQL.Q(BdItem.Profissional, "select pk_matricula, min(fk_situacaomatricula) SituacaoGlobal from m_matricula join m_linhamatricula on PK_Matricula = FK_Matricula " & "join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular " & "join M_Turma on FK_Turma = PK_Turma where anolectivo = @AnoLetivo and ExportarMISI = 1 and ExportarTurmaParaMISI = 1 group by pk_matricula", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)), "pk_matricula", "SituacaoGlobal")

            If HashSituacao.Any Then
                Dim ids = HashSituacao.Keys

                ' Module grades per matricula, discipline and turma. The builder assembles the
                ' joins, and a hand-written WHERE keeps only the listed matriculas, modules with
                ' CargaHoraria > 0, a module situation that is null or 1, and a non-null DataNota.
                ' The fourth select entry deliberately carries two columns.
                Dim sqlAvaliacoes As String = InovarProfissionalDAL.DAL.DB.Select(New String() {
                        InovarProfissionalDAL.DAL.LinhaMatricula.Fk_MatriculaColumn.QualifiedName & "   PK_Matricula ",
                        InovarProfissionalDAL.DAL.MatrizCurricular.Fk_DisciplinaColumn.QualifiedName & "   PK_Disciplina ",
                        InovarProfissionalDAL.DAL.MatrizCurricular.OrdemColumn.QualifiedName & " Ordem ",
                        InovarProfissionalDAL.DAL.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.QualifiedName & "   Fk_GrupoOpcaoDisciplinar , " & InovarProfissionalDAL.DAL.LinhaMatricula.ClassificacaoFinalColumn.QualifiedName & "   NotaDisciplina ",
                        InovarProfissionalDAL.DAL.LinhaMatriculaModulo.NotaColumn.QualifiedName & " Nota ",
                        InovarProfissionalDAL.DAL.LinhaMatriculaModulo.DataNotaColumn.QualifiedName & " DataNota ",
                        InovarProfissionalDAL.DAL.ModuloCurricular.CodigoColumn.QualifiedName & " CodigoModulo ",
                        InovarProfissionalDAL.DAL.ModuloCurricular.DesignacaoColumn.QualifiedName & " DesignacaoModulo ",
                        InovarProfissionalDAL.DAL.OfertaCurricular.Fk_TurmaColumn.QualifiedName & " PK_Turma "}) _
                    .From(InovarProfissionalDAL.DAL.Matricula.Schema) _
                    .InnerJoin(InovarProfissionalDAL.DAL.LinhaMatricula.Fk_MatriculaColumn, InovarProfissionalDAL.DAL.Matricula.Pk_MatriculaColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.OfertaTurno.Pk_OfertaTurnoColumn, InovarProfissionalDAL.DAL.LinhaMatricula.Fk_OfertaTurnoColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.OfertaCurricular.Pk_OfertaCurricularColumn, InovarProfissionalDAL.DAL.OfertaTurno.Fk_OfertaCurricularColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, InovarProfissionalDAL.DAL.OfertaCurricular.Fk_DistribuicaoCurricularColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.MatrizCurricular.Pk_MatrizCurricularColumn, InovarProfissionalDAL.DAL.DistribuicaoCurricular.Fk_MatrizCurricularColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.LinhaMatriculaModulo.Fk_LinhaMatriculaColumn, InovarProfissionalDAL.DAL.LinhaMatricula.Pk_LinhaMatriculaColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.DistribuicaoModulo.Pk_DistribuicaoModuloColumn, InovarProfissionalDAL.DAL.LinhaMatriculaModulo.Fk_DistribuicaoModuloColumn) _
                    .InnerJoin(InovarProfissionalDAL.DAL.ModuloCurricular.Pk_ModuloCurricularColumn, InovarProfissionalDAL.DAL.DistribuicaoModulo.Fk_ModuloCurricularColumn) _
                    .BuildSqlStatement() &
                    " where " & InovarProfissionalDAL.DAL.Matricula.Columns.Pk_Matricula & " in (" & ids.ToCsv() & ")  AND " &
                    InovarProfissionalDAL.DAL.DistribuicaoModulo.CargaHorariaColumn.QualifiedName & " > 0  AND IsNull(" &
                    InovarProfissionalDAL.DAL.LinhaMatriculaModulo.Fk_SituacaoModuloColumn.QualifiedName & ",1) = 1  AND DataNota is not null "

                Dim HashDtoAvaliacao = (From r As DataRow In SQL.Q(BdItem.Profissional, sqlAvaliacoes).Rows()
                                        Select New AvaliacaoProfissional() With {
                                            .PK_Matricula = Data.DataRows.Try(r, "PK_Matricula", 0),
                                            .PK_Disciplina = Data.DataRows.Try(r, "PK_Disciplina", 0),
                                            .PK_Turma = Data.DataRows.Try(r, "PK_Turma", 0),
                                            .Nota = Data.DataRows.Try(r, "Nota"),
                                            .DataNota = Data.DataRows.Try(Of DateTime)(r, "DataNota", #1/1/1900#),
                                            .CodigoModulo = Data.DataRows.Try(r, "CodigoModulo")}).ToLookup(Function(x) x.PK_Matricula & "#" & x.PK_Disciplina & "#" & x.PK_Turma)

                ' Profissional enrolment lines of exportable matriculas in exportable turmas. The
                ' MISI discipline data is joined from the regular database's D_DisciplinaTurmaMISI
                ' with AppItem = 1, so its table name is qualified with GetBdName.
                sqlAluno = "select t.FK_EscolaAgrupamento FK_Escola, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, m.FK_Aluno pk_identaluno, m.AlunoComNEE, m.EscalaoAse, " &
                    "  DataMatricula, FK_SituacaoMatricula," &
                    " DataSituacao, m.EncarregadoEducacao FK_EncarregadoEducacao, d.Cod_MISI, d.ParametroDisciplinaMISI, FK_ComponenteFormacao, lm.Pk_LinhaMatricula, pk_matricula, PK_MatrizCurricular, " &
                    "dtmisi.Igefe, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, FK_GrupoOpcaoDisciplinar, ClassificacaoFinal " &
                    "from M_Matricula m " &
                    " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                    " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                    " join M_Turma t on oc.FK_Turma = PK_Turma" &
                    " join C_DistribuicaoCurricular on oc.FK_DistribuicaoCurricular = PK_DistribuicaoCurricular" &
                    " join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " &
                    " join C_Curso c on FK_Curso = PK_Curso" &
                    " join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
                    " join " & SQL.GetBdName(BdItem.Regular) & ".dbo.D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular" &
                    " and t.PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 1" &
                    " where AnoLectivo = @AnoLetivo and m.ExportarMISI = 1 and t.ExportarTurmaParaMISI = 1"

                Dim dtAluno = SQL.Q(BdItem.Profissional, sqlAluno, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

                If dtAluno.Rows.Count > 0 Then

                    Dim listaTurmas = Data.DataTables.Distinct(dtAluno, "PK_Turma")

                    ' The id of the "AB" (abandono) situation is resolved at runtime and matched
                    ' in the SituacaoGlobal mapping below, after the fixed ids.
                    Dim IdSituacaoAbandonado As Integer = (New InovarServices.GLOBAL_.Profissional.ProfissionalSituacaoDaMatricula).GetFKSituacaoMatricula("AB")

                    Dim HashParametroDisciplinaTurma = HashDtoParametroAlunos((New InovarServices.GLOBAL_.MISIService).GetParametroDisciplinaTurmaMISIAluno(listaTurmas, AppItem.Profissional))

                    Dim HashEE As Dictionary(Of Integer, InovarProfissionalDAL.DAL.EncarregadoEducacao) = InovarServices.EnsinoBasico.UtilService.HashEncEdcProfissional(Data.DataTables.Distinct(dtAluno, "FK_EncarregadoEducacao"))


                    For Each r As DataRow In dtAluno.Rows
                        Dim FK_SituacaoMatricula = Data.DataRows.Try(r, "FK_SituacaoMatricula", 0)

                        ' Only lines in situation 1, 3 or 4 are exported for the profissional
                        ' branch.
                        If (New Integer() {1, 3, 4}).Contains(FK_SituacaoMatricula) Then

                            Dim IdMatricula As Integer = Data.DataRows.Try(r, "pk_matricula", 0)
                            Dim idt = Data.DataRows.Try(r, "PK_Turma", 0)
                            Dim codigoTurma = HashAgrupProf(idt).Item1

                            Dim obj As New registo

                            obj.lUFCD = New List(Of String)

                            obj.IdTurma = codigoTurma
                            obj.App = AppItem.Profissional

                            obj.IdMatricula = IdMatricula

                            Dim ee = HashEE(Data.DataRows.Try(r, "FK_EncarregadoEducacao", 0))

                            AplicarDadosEE(obj, ee.Pk_EncarregadoEducacao, ee.Sns, ee.CodigoEnquadramento, ee.PlataformaConsentimento, ee.Niss, ee.TipoDocumentoIdentificacao, ee.Tipo, ee.Nome, ee.DataNascimento, ee.Sexo, ee.Fk_Naturalidade, ee.Fk_Nacionalidade, ee.Residencia, ee.Fk_CodigoPostal)

                            obj.DisciplinaIgefe = Data.DataRows.Try(r, "Igefe")
                            obj.FK_Escola = Data.DataRows.Try(r, "FK_Escola", 0)
                            obj.CodEscolaFallback = IdEscolaCodigoMISI.ToString()
                            obj.FK_IdentAluno = Data.DataRows.Try(r, "pk_identaluno", 0)
                            obj.Escalao = Data.DataRows.Try(r, "EscalaoAse")

                            obj.FK_Ano = Data.DataRows.Try(r, "FK_Ano", 0)
                            ' Profissional records have no separate student level, so FK_AnoAluno
                            ' repeats the turma year and no electronic enrolment id is sent.
                            obj.FK_AnoAluno = obj.FK_Ano
                            obj.MatricEletronica = ""
                            obj.NEE = Data.DataRows.Try(Of Boolean)(r, "AlunoComNEE", False)

                            obj.NomeTurma = HashAgrupProf(idt).Item2

                            obj.PK_Curso = SharedVars.profissionalPrefixCurso & Data.DataRows.Try(r, "PK_Curso")

                            Dim idDisciplina As Integer = Data.DataRows.Try(r, "PK_Disciplina", 0)
                            obj.PK_Disciplina = SharedVars.profissionalPrefixDisciplina & idDisciplina

                            obj.PK_NivelEnsino = Data.DataRows.Try(r, "FK_NivelEnsino", 0)

                            ' From 2023, turma years 14, 15 and 16 become "10", "11" and "12" in
                            ' the code. For example, year 15 with code "P2" and name "B" gives
                            ' prefix + "P2-11B". Other years leave the designation empty.
                            If SharedVars.AnoLetivo >= 2023 Then
                                Dim ano As String = ""
                                If obj.FK_AnoAluno = 14 Then
                                    ano = "10"
                                End If

                                If obj.FK_AnoAluno = 15 Then
                                    ano = "11"
                                End If

                                If obj.FK_AnoAluno = 16 Then
                                    ano = "12"
                                End If

                                obj.CodigoTurma = SharedVars.profissionalPrefixTurma & HashAgrupProf(idt).Item1 & "-" & ano & HashAgrupProf(idt).Item2
                            Else
                                obj.CodigoTurma = SharedVars.profissionalPrefixTurma & HashAgrupProf(idt).Item1
                            End If
                            obj.regular = False
                            obj.profissional = True
                            obj.recorrente = False
                            obj.efa = False
                            obj.tp_crs = "CP"

                            obj.ParametroDisciplinaMISI = Data.DataRows.Try(Of String)(r, "ParametroDisciplinaMISI", "")
                            Dim IdMatrizCurricular As Integer = Data.DataRows.Try(r, "PK_MatrizCurricular", 0)

                            Dim p As DTODisciplinaTurmaMISIAluno_Simple = Nothing
                            HashParametroDisciplinaTurma.TryGetValue(Tuple.Create(idt, IdMatricula, IdMatrizCurricular), p)

                            If p IsNot Nothing AndAlso Trim(p._NomeParametro).Length > 3 Then
                                obj.ParametroDisciplinaMISI = p._NomeParametro
                            End If

                            If p IsNot Nothing AndAlso Not String.IsNullOrEmpty(p._Igefe) Then
                                obj.DisciplinaIgefe = p._Igefe
                            End If

                            Dim parametro2 As String = Nothing
                            If HashParametroMega.TryGetValue(Tuple.Create(Data.DataRows.Try(r, "Pk_LinhaMatricula", 0), 1), parametro2) Then
                                If Not String.IsNullOrEmpty(parametro2) Then
                                    obj.ParametroDisciplinaMISI = parametro2
                                End If
                            End If

                            ' Lines default to "FE", and lines in training component 9 or 13 are
                            ' sent as "FG".
                            obj.FormacaoSecundario = "FE"

                            Dim ComponenteFormacao As Integer = Data.DataRows.Try(r, "FK_ComponenteFormacao", 0)
                            If ComponenteFormacao = 9 OrElse ComponenteFormacao = 13 Then
                                obj.FormacaoSecundario = "FG"
                            End If

                            obj.DataMatriculaSituacaoGlobal = Data.DataRows.Try(Of Date)(r, "DataMatricula", #1/1/1900#)

                            ' Line situation 2 gives "AM" and 4 gives "EF", both dated at
                            ' DataSituacao. Every other exported situation (1 or 3) is "MA", dated
                            ' at the enrolment date.
                            Select Case FK_SituacaoMatricula

                                Case 2
                                    obj.Situacao = "AM"
                                    obj.DataSituacao = Data.DataRows.Try(Of Date)(r, "DataSituacao", #1/1/1900#)
                                Case 4
                                    obj.Situacao = "EF"
                                    obj.DataSituacao = Data.DataRows.Try(Of Date)(r, "DataSituacao", #1/1/1900#)
                                Case Else
                                    obj.Situacao = "MA"
                                    obj.DataSituacao = Data.DataRows.Try(Of Date)(r, "DataMatricula", #1/1/1900#)
                            End Select

                            'SituacaoMatricula

                            If HashSituacao.ContainsKey(IdMatricula) Then
                                ' Select Case takes the first matching branch, so the runtime
                                ' abandono id is used only when it differs from the fixed ids
                                ' above. A lowest id that matches no branch leaves SituacaoGlobal
                                ' Nothing.
                                Select Case HashSituacao(IdMatricula)
                                    Case 1
                                        obj.SituacaoGlobal = "MA"
                                    Case 2
                                        obj.SituacaoGlobal = "AM"
                                    Case 3
                                        obj.SituacaoGlobal = "TR"
                                    Case 4
                                        obj.SituacaoGlobal = "EF"
                                    Case 6
                                        obj.SituacaoGlobal = "MT"
                                    Case 7
                                        obj.SituacaoGlobal = "FA"
                                    Case IdSituacaoAbandonado
                                        obj.SituacaoGlobal = "AB"
                                End Select
                            Else
                                obj.SituacaoGlobal = obj.Situacao
                            End If

                            ' A global date is recorded only for a non-active global situation
                            ' with a real per-line date. Otherwise Generate substitutes 31 August
                            ' of the following year.
                            If obj.SituacaoGlobal <> "MA" Then
                                If obj.DataSituacao.Year > 1900 Then
                                    obj.DataSituacaoGlobal = obj.DataSituacao
                                End If
                            End If

                            obj.NIF_EE = If(ee.NifHasValue, ee.Nif.ToString(), "")

                            obj.ContactoTelefonico_EE = Nothing
                            Dim telefone = 0

                            If Integer.TryParse(ee.Telemovel, telefone) Then
                                obj.ContactoTelemovel_EE = telefone
                            ElseIf Integer.TryParse(ee.Telefone, telefone) Then
                                obj.ContactoTelefonico_EE = telefone
                            End If

                            obj.EMail_EE = Nz(ee.Email)
                            obj.OutroDocIdent_EE = Nz(ee.DocIdent)

                            obj.lAvaliacao = New List(Of registo.Avaliacao)

                            ' For each graded module, the "UFCD"+code search must return an IGEFE
                            ' discipline, or the grade is dropped. Each match also overwrites
                            ' DisciplinaIgefe with that discipline's JSON, so the registo ends up
                            ' carrying the last matched module's discipline.
                            Dim lAv = HashDtoAvaliacao(IdMatricula.ToString() & "#" & idDisciplina.ToString() & "#" & idt.ToString())
                            If lAv.Any() Then
                                For Each avaliacao In lAv
                                    Dim nota = avaliacao.Nota
                                    Dim dtNota = avaliacao.DataNota
                                    If Not String.IsNullOrEmpty(nota) Then
                                        Dim codigoModulo = avaliacao.CodigoModulo
                                        If Not String.IsNullOrEmpty(codigoModulo) Then

                                            Dim lDisc = IgefeLIB.Services.DisciplinasManager.SearchUFCD("UFCD" & codigoModulo)
                                            If lDisc.Any() Then
                                                obj.DisciplinaIgefe = lDisc.First().ToJson()

                                                obj.lAvaliacao.Add(New registo.Avaliacao(nota, dtNota.To_ddmmyyyy_ZeroPadded(), If(IsNumeric(nota), Quantitativa, Qualitativa)))

                                            End If
                                        End If
                                    End If

                                Next
                            End If


                            ' A positive final classification of the line is added as a
                            ' quantitative grade dated at the end of the third term.
                            Dim notaFinal As Integer = Data.DataRows.Try(r, "ClassificacaoFinal", 0)
                            If notaFinal > 0 Then
                                obj.lAvaliacao.Add(New registo.Avaliacao(notaFinal.ToString(), SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded(), Quantitativa))
                            End If

                            result.Add(obj)
                        End If
                    Next


                End If

            End If


        End If

        ' From 2019, a student with several registos keeps only those belonging to the latest
        ' enrolment. The reference is the first registo with the latest date whose Situacao is not
        ' "MT", or failing that the first registo with that date. A registo is removed only when
        ' both its turma and its date differ from the reference.
        If SharedVars.AnoLetivo >= 2019 Then

            'Se aluno tiver mais q uma matricula, nao é enviado ao Igefe
            'Indica-se UI devido a fusao ......
            Dim lAlunosDuplicados = result.GroupBy(Function(f) f.FK_IdentAluno).Where(Function(f) f.Count() > 1)

            Dim HashListaParaRemover As New HashSet(Of registo)

            For Each s In lAlunosDuplicados
                ' Example: turma A lines dated 15/09 and turma B lines dated 10/01 give d = 10/01
                ' and a reference in B, so the A lines are removed. Lines of another turma that
                ' share the date 10/01 are kept.
                Dim d As Date = s.Max(Function(f) f.DataMatriculaSituacaoGlobal)
                Dim r = s.FirstOrDefault(Function(x) x.DataMatriculaSituacaoGlobal = d And x.Situacao <> "MT")
                If r Is Nothing Then
                    r = s.FirstOrDefault(Function(x) x.DataMatriculaSituacaoGlobal = d)
                End If

                For Each l In s
                    If l.CodigoTurma <> r.CodigoTurma And l.DataMatriculaSituacaoGlobal <> d Then
                        HashListaParaRemover.Add(l)
                    End If
                Next

            Next

            If HashListaParaRemover.Any Then
                result.RemoveAll(Function(x) HashListaParaRemover.Contains(x))
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Per-discipline situation. Id 2 gives "AM" and id 4 gives "EF", both dated at the situation
    ''' date. Every other id gives "MA", dated at the enrolment date.
    ''' </summary>
    Private Function GetSituacao(idSit As Integer, dataMatricula As Date, dataSituacao As Date) As Tuple(Of String, Date)
        If idSit = 2 Then 'Anulada
            Return New Tuple(Of String, Date)("AM", dataSituacao)
        ElseIf idSit = 4 Then 'Abandonada
            Return New Tuple(Of String, Date)("EF", dataSituacao)
        Else
            'Inscritas
            Return New Tuple(Of String, Date)("MA", dataMatricula)
        End If
    End Function

    ''' <summary>
    ''' Maps the matricula-level situation id to its global code and dates it at the situation date.
    ''' Unlisted ids give "MA", dated at the enrolment date. For example, 3 gives ("TR",
    ''' dataSituacao) and 1 gives ("MA", dataMatricula).
    ''' </summary>
    Private Function GetSituacaoGlobal(idSit As Integer, dataMatricula As Date, dataSituacao As Date) As Tuple(Of String, Date)
        Dim situacao As String = ""
        Select Case idSit
            Case 2 '"Anulada"
                situacao = "AM"
            Case 3 '"Transferido"
                situacao = "TR"
            Case 4 '"Abandono"
                situacao = "EF"
            Case 7 'Falecido
                situacao = "MT"
            Case 10 '"Anulada por Abandono" ou mobilidade internacional
                situacao = "AB"
            Case 11 'Falta de condicoes fisiologicas, psicologicas ou socioculturais para a prossecucao do percurso
                situacao = "FA"
            Case Else
                'Inscritas
                Return New Tuple(Of String, Date)("MA", dataMatricula)
        End Select
        Return New Tuple(Of String, Date)(situacao, dataSituacao)
    End Function

    ''' <summary>
    ''' A negative final score gives "NC" directly. Otherwise the TransitaExtenso text is matched
    ''' exactly, including case and accents, and unmatched or empty text gives "PA". The result is
    ''' always dated 31 July after the school year: AnoLetivo 2023 gives 31/07/2024.
    ''' </summary>
    Private Function GetAverbamentoBasico(transitaExt As String, negativa As Boolean, admitidoExame As Boolean) As Tuple(Of String, Date)
        If negativa Then
            Return Tuple.Create("NC", New Date(SharedVars.AnoLetivo + 1, 7, 31))
        End If

        Dim averb As String = ""
        Select Case transitaExt
            Case "Concluiu"
                averb = "CO"
            Case "Não concluiu"
                averb = "NC"
            Case "Aprovado"
                averb = "CO"
            Case "Não Aprovado"
                averb = "NC"
            Case "Transita"
                averb = "CO"
            Case "Não Transita"
                averb = "NC"
            Case Else
                averb = "PA"
        End Select

        Return Tuple.Create(averb, New Date(SharedVars.AnoLetivo + 1, 7, 31))
    End Function

    ''' <summary>
    ''' Grade ids 1 and 3 give "CO", ids 2 and 4 give "NC", and any other id gives "PA", all dated
    ''' 31 July of AnoLetivo + 1.
    ''' </summary>
    Private Function GetAverbamentoDisciplinaSecundario(idAverb As Integer) As Tuple(Of String, Date)
        Dim averb As String = ""

        Select Case idAverb
            Case 1, 3
                averb = "CO"
            Case 2, 4
                averb = "NC"
            Case Else
                averb = "PA"
        End Select

        Return Tuple.Create(averb, New Date(SharedVars.AnoLetivo + 1, 7, 31))
    End Function


    ''' <summary>
    ''' Turns Nothing into "", so values passed to the export constructors are never null.
    ''' </summary>
    Private Shared Function Nz(s As String) As String
        Return If(s, "")
    End Function


    ''' <summary>
    ''' Builds the student payload and the enrolment payload from the same registos, and both share
    ''' one header. Records are grouped by school, then by student. Each student contributes at most
    ''' one identity entry and one enrolment entry per school, taken from the highest-year enrolment
    ''' that yields at least one exportable discipline.
    ''' </summary>
    Public Function Generate() As Tuple(Of EXP_Aluno_IGEFE.JS_Aluno_v2, EXP_Aluno_IGEFE.JS_Matricula_v2)
        Dim dataExport As String = SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded()
        ' Default end date for open situations, profiles and consents: 31 August after the school
        ' year, for example 31/08/2024 for AnoLetivo 2023.
        Dim data_situac_glb As String = New Date(SharedVars.AnoLetivo + 1, 8, 31).To_ddmmyyyy_ZeroPadded()
        ' Two-digit year pair. AnoLetivo 2023 gives agno_escolar "23" and ano_letivo_prox "2324".
        Dim agno_escolar As String = SharedVars.AnoLetivo.ToString().Substring(2, 2)
        Dim ano_letivo_prox As String = agno_escolar & (SharedVars.AnoLetivo + 1).ToString().Substring(2, 2)

        Dim jsAluno As EXP_Aluno_IGEFE.JS_Aluno_v2
        Dim jsMatricula As EXP_Aluno_IGEFE.JS_Matricula_v2

        Dim dts = GetDataSource()

        'Ler dados

        Dim listaEscolas As New HashSet(Of Integer),
            listaAlunos As New HashSet(Of Integer),
            idsCodigoPostal As New HashSet(Of Integer),
            idsTurmaPorApp As New HashSet(Of Tuple(Of Integer, AppItem)),
            listaIdsEEAlunos As New List(Of Integer),
            listaIdsEEProfissional As New List(Of Integer),
            hashEscolaFilhos As New Dictionary(Of Integer, List(Of registo))

        ' A single pass collects the ids needed for batch lookups (schools, students, guardian
        ' postal codes, turmas per application, guardians per application) and groups the registos
        ' by school.
        For Each u In dts
            listaEscolas.Add(u.FK_Escola)
            listaAlunos.Add(u.FK_IdentAluno)
            idsCodigoPostal.Add(u.id_cp_ee)
            idsTurmaPorApp.Add(Tuple.Create(u.IdTurma, CType(u.App, AppItem)))
            ' Consents are loaded per application: regular and efa guardians under Regular,
            ' profissional guardians under Profissional. Generate later looks consents up with the
            ' same split.
            If u.regular OrElse u.efa Then listaIdsEEAlunos.Add(u.IdEE)
            If u.profissional Then listaIdsEEProfissional.Add(u.IdEE)

            Dim lFilhos As List(Of registo) = Nothing
            If Not hashEscolaFilhos.TryGetValue(u.FK_Escola, lFilhos) Then
                lFilhos = New List(Of registo)
                hashEscolaFilhos(u.FK_Escola) = lFilhos
            End If
            lFilhos.Add(u)
        Next

        Dim HashAgrupamentoDeEscola = InovarServices.EnsinoBasico.UtilService.HashEscolaAgrupamento(listaEscolas.ToList())

        Dim lAlunos = DaAlunosLite(listaAlunos.ToList())

        ' Student postal codes join the guardian ones, so one LookupCodigoPostal_v2 instance
        ' serves both.
        For Each a In lAlunos.Values
            idsCodigoPostal.Add(a.Id_Codigo_Postal)
        Next

        Dim LookUpCP As New LookupCodigoPostal_v2(idsCodigoPostal.ToList())
        Dim LookupNac As New LookupNacionalidade_v2()

        Dim lookupTurma As New LookupCodigoTurmaME_v2(idsTurmaPorApp.ToList())

        ' Caches the parsed IGEFE discipline per JSON text, so each distinct DisciplinaIgefe
        ' string is deserialized once.
        Dim HashDisciplinaIgefe As New Dictionary(Of String, IgefeLIB.Models.Disciplina)

        Dim HashConsentimento = GetConsentimentos(listaIdsEEAlunos, listaIdsEEProfissional)

        Dim listaEscolas2 As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PEsc_v2)
        Dim lPAln_v2 As New List(Of EXP_Aluno_IGEFE.PAln_v2)
        For Each escola In hashEscolaFilhos
            Dim listaAlunos2 As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PAln_v2)
            Dim lFilhos = escola.Value

            Dim escolaAgrupamento As DALIDENT.EscolasAgrupamento = Nothing
            ' Schools without a grouping record are skipped entirely. When the grouping has no
            ' MISI code, the first registo's CodEscolaFallback is used; only profissional registos
            ' set that fallback.
            If HashAgrupamentoDeEscola.TryGetValue(escola.Key, escolaAgrupamento) Then
                Dim codEscola As String = escolaAgrupamento.CodigoEscolaMISI
                If String.IsNullOrEmpty(codEscola) Then
                    codEscola = lFilhos.First().CodEscolaFallback
                End If

                For Each g In lFilhos.GroupBy(Function(x) x.FK_IdentAluno)
                    ' Keeps one registo per (matricula, application), the one with the highest
                    ' student year and then the highest turma year. These registos give the
                    ' student-level data, while lGruposTurma keeps every line per (application,
                    ' turma, matricula) to build disciplines.
                    Dim lRegistos = g.GroupBy(Function(x) New With {Key x.IdMatricula, Key x.App}) _
                        .Select(Function(gg) gg.OrderByDescending(Function(x) x.FK_AnoAluno).ThenByDescending(Function(x) x.FK_Ano).First()).ToList()
                    Dim lGruposTurma = g.GroupBy(Function(x) New With {Key x.App, Key x.IdTurma, Key x.IdMatricula}).ToList()

                    ' Enrolments are tried from the highest student year down. The Exit For at the
                    ' end stops after the first one that produces a discipline, so lower-year
                    ' enrolments are used only as fallbacks.
                    For Each f In lRegistos.OrderByDescending(Function(x) x.FK_AnoAluno)
                        Dim aluno = lAlunos(f.FK_IdentAluno)
                        Dim dadosLc = LookUpCP.GetCodigoPostal(aluno.Id_Codigo_Postal)


                        Dim escalao = ""
                        ' The ASE tier comes from the last character of EscalaoAse. For example,
                        ' "Escalão B" gives "ASE_B". Text ending in anything other than A, B or C
                        ' gives no ASE profile.
                        If Not String.IsNullOrEmpty(f.Escalao) Then
                            If f.Escalao.EndsWith("A") Then
                                escalao = "ASE_A"
                            ElseIf f.Escalao.EndsWith("B") Then
                                escalao = "ASE_B"
                            ElseIf f.Escalao.EndsWith("C") Then
                                escalao = "ASE_C"
                            End If
                        End If

                        Dim idTipoDoc As String = ""
                        Dim outroDoc As String = (If(aluno.OutroDocIdent Is Nothing, "", aluno.OutroDocIdent)).Replace(" ", "").Trim()
                        Dim suf = ""
                        ' Only document types 3, 4, 5, 6 and 55 produce an identity document. For
                        ' any other type idTipoDoc stays "", and the whole student is skipped at
                        ' this school.
                        If {3, 4, 5, 6, 55}.Contains(aluno.Id_TipoDocIdent) Then
                            idTipoDoc = SharedFunctions.GetTipoIdent(aluno.Id_TipoDocIdent)
                            If Trim(outroDoc) = "0" Then
                                outroDoc = ""
                            End If

                            ' A 12-character type-5 document number is split: its last four
                            ' characters become the suffix and are removed from the number. For
                            ' example, "12345678ABC1" gives number "12345678" and suffix "ABC1".
                            If aluno.Id_TipoDocIdent = 5 And outroDoc.Length = 12 Then
                                suf = outroDoc.Substring(8, 4)
                                outroDoc = outroDoc.Replace(suf, "")
                            End If
                        End If

                        If Not String.IsNullOrEmpty(idTipoDoc) Then
                            ' The issuing country is "PT" for type "AUT"; otherwise it is the
                            ' student's nationality.
                            Dim paisEmissao = "PT"
                            If idTipoDoc <> "AUT" Then
                                paisEmissao = LookupNac.GetNacionalidade(aluno.Id_Nacionalidade)
                            End If

                            Dim nFiscal = If(aluno.NFiscalHasValue, aluno.NFiscal.ToString(), "")
                            Dim lDoc = {New EXP_Aluno_IGEFE.PDi_v2(idTipoDoc, outroDoc, suf, nFiscal,
                                            Nz(aluno.SubsidioNumero), Nz(aluno.N_Benef),
                                            aluno.ValidadeDocIdent.To_ddmmyyyy_ZeroPadded(), paisEmissao)}.ToList()

                            Dim listaTurmas As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPAlu_v2)

                            For Each l In lGruposTurma
                                Dim lDisciplinas As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrm_v2)
                                For Each d In l.GroupBy(Function(x) New With {Key x.DisciplinaIgefe, Key x.DataSituacao, Key x.Situacao, Key x.ParametroDisciplinaMISI, Key x.FormacaoSecundario, Key x.lAvaliacao, Key x.lAvaliacaoModulos, Key x.lUFCD})
                                    ' Lines without a usable IGEFE discipline (empty or "{}")
                                    ' contribute nothing.
                                    If Not String.IsNullOrEmpty(d.Key.DisciplinaIgefe) AndAlso d.Key.DisciplinaIgefe <> "{}" Then

                                        Dim ic As IgefeLIB.Models.Disciplina = Nothing
                                        If Not HashDisciplinaIgefe.TryGetValue(d.Key.DisciplinaIgefe, ic) Then
                                            ic = d.Key.DisciplinaIgefe.FromJson(Of IgefeLIB.Models.Disciplina)()
                                            HashDisciplinaIgefe(d.Key.DisciplinaIgefe) = ic
                                        End If

                                        ' When the discipline is the by-modules code, one
                                        ' discipline entry is emitted for each UFCD that IGEFE
                                        ' search finds, carrying only the module grades tagged
                                        ' with that UFCD. The evaluation list stays Nothing when a
                                        ' module has no grade.
                                        If ic.cod_disciplina = IGEFEAlunosService_v2.DisciplinaPorModulos.cod_disciplina Then
                                            'Vai iterar pela lista de UFCD, e obter a nota de cada ...
                                            For Each uf In d.Key.lUFCD
                                                Dim lavalCP As List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2) = Nothing
                                                If d.Key.lAvaliacaoModulos IsNot Nothing Then
                                                    For Each av In d.Key.lAvaliacaoModulos.FindAll(Function(x) x.UFCD = uf)
                                                        If lavalCP Is Nothing Then
                                                            lavalCP = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2)
                                                        End If
                                                        lavalCP.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2(av.Data, av.TipoAval, av.Nota))

                                                    Next
                                                End If

                                                Dim discList = IgefeLIB.Services.DisciplinasManager.SearchUFCD("UFCD" & uf)

                                                If discList.Any() Then
                                                    lDisciplinas.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrm_v2(discList.First().cod_disciplina, d.Key.DataSituacao.To_ddmmyyyy_ZeroPadded(), d.Key.Situacao, d.Key.ParametroDisciplinaMISI, d.Key.FormacaoSecundario, lavalCP))
                                                End If
                                            Next
                                        Else
                                            ' Ordinary disciplines carry all of the registo's
                                            ' grades in insertion order. The list stays Nothing
                                            ' when there are none.
                                            Dim lavalDisc As List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2) = Nothing
                                            If d.Key.lAvaliacao IsNot Nothing Then
                                                For Each av In d.Key.lAvaliacao
                                                    If lavalDisc Is Nothing Then
                                                        lavalDisc = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2)
                                                    End If
                                                    lavalDisc.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2(av.Data, av.TipoAval, av.Nota))

                                                Next
                                            End If
                                            lDisciplinas.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrm_v2(ic.cod_disciplina, d.Key.DataSituacao.To_ddmmyyyy_ZeroPadded(), d.Key.Situacao, d.Key.ParametroDisciplinaMISI, d.Key.FormacaoSecundario, lavalDisc))
                                        End If
                                    End If
                                Next

                                If lDisciplinas.Any() Then
                                    ' A turma group with disciplines yields one turma entry per
                                    ' distinct course, using the first registo of that course for
                                    ' the year and codes. Enrolment dates and the cycle come from
                                    ' the selected registo f.
                                    For Each f2 In l.GroupBy(Function(x) x.PK_Curso).Select(Function(y) y.First())
                                        Dim ano As Integer = SharedFunctions.RetificaAnoParaExportacao(f2.FK_Ano)

                                        If ano < 0 Then
                                            'Pode acontecer ao usar códigos de curso que nao tenham sido integrados a partir do ficheiro. Ver classe ExportacaoIgefe_Alunos.vb
                                            ano = 0
                                        End If

                                        Dim newCodTurmaME As String = lookupTurma.GetCodigoTurmaME(f2.IdTurma, CType(f2.App, AppItem))
                                        listaTurmas.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPAlu_v2(f2.CodigoTurma, f2.NomeTurma, f.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded(), If(f.DataSituacaoGlobal.HasValue, f.DataSituacaoGlobal.Value.To_ddmmyyyy_ZeroPadded(), data_situac_glb), {New EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPCrs_v2(SharedFunctions.GetCCL(f.PK_NivelEnsino), ano.ToString(), SharedFunctions.GetMdl(f.PK_NivelEnsino, f.profissional, f.recorrente, f.efa), SharedFunctions.Get_tp_crs(f2.FK_Ano, f.regular, f.profissional), f2.PK_Curso)}.ToList(), lDisciplinas, newCodTurmaME))
                                    Next
                                End If
                            Next


                            ' The student is exported only if at least one turma entry carries
                            ' disciplines. Otherwise the loop moves on to the next, lower-year
                            ' enrolment.
                            If listaTurmas.Where(Function(x) x.dscpls_trm.Any()).Any Then

                                'Procura se tem aluno. obter o ano em que esta inscrito
                                'Se ao exportar o ano do aluno é below average, colocamos 0
                                'Exemplo do return é -8
                                Dim ano As Integer = SharedFunctions.RetificaAnoParaExportacao(f.FK_AnoAluno)

                                If ano < 0 Then
                                    'Igual ao comentário indicado anteriormente ...
                                    ano = 0
                                End If

                                'Se ao exportar o ano do aluno é belor average, colocamos 0 mas 
                                'a matricula será para o ano inscrito.... para nao dar erro

                                'Sera alterado ano_letivo_prox em função do tipo de ensino.....
                                'Porem, a matricula será sempre para Ano_letivo_prox......

                                Dim perfis As List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2)
                                perfis = Nothing
                                ' The ASE profile and the NEE profile ("EIC"/"EIC_EIC") both run
                                ' from the enrolment date to 31 August after the school year.
                                ' perfis stays Nothing when neither applies.
                                If Not String.IsNullOrEmpty(escalao) Then

                                    perfis = {New EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2("ASE", escalao, f.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded(), New Date(SharedVars.AnoLetivo + 1, 8, 31).To_ddmmyyyy_ZeroPadded())}.ToList()
                                End If
                                If f.NEE Then
                                    'Incluir NEE
                                    Dim NEE = New EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2("EIC", "EIC_EIC", f.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded(), New Date(SharedVars.AnoLetivo + 1, 8, 31).To_ddmmyyyy_ZeroPadded())
                                    If perfis Is Nothing Then
                                        perfis = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2)
                                    End If
                                    perfis.Add(NEE)
                                End If

                                ' Transferred enrolments are sent without turmas.
                                If f.SituacaoGlobal = "TR" Then
                                    listaTurmas = Nothing
                                End If

                                Dim cal_mdl = SharedFunctions.GetMdl(f.PK_NivelEnsino, f.profissional, f.recorrente, f.efa)

                                Dim area_rch As String = Nothing
                                ' For nível 5, the area and any forced calendar model (EAE or PIP)
                                ' from GetDataSource replace the default from GetMdl.
                                If f.PK_NivelEnsino = 5 Then
                                    If Not String.IsNullOrEmpty(f.area_rch) Then
                                        area_rch = f.area_rch
                                    End If

                                    If Not String.IsNullOrEmpty(f.override_mdl) Then
                                        cal_mdl = f.override_mdl
                                    End If
                                End If


                                listaAlunos2.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.PAln_v2(Nz(aluno.Id_Igefe), f.SituacaoGlobal, f.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded(), data_situac_glb,
                                                   SharedFunctions.GetCCL(f.PK_NivelEnsino), ano.ToString(), cal_mdl, "", "", f.tp_crs, "", area_rch, perfis, listaTurmas))

                                Dim ee = (If(f.OutroDocIdent_EE Is Nothing, "", f.OutroDocIdent_EE)).Replace(" ", "").Trim()
                                Dim suf_ee = ""
                                Dim tipoDocIdEE = SharedFunctions.GetTipoIdentEE(f.idTipoDocEE)

                                ' The guardian document number gets the same 12-character type-5
                                ' suffix split as the student's.
                                If f.idTipoDocEE = 5 And ee.Length = 12 Then
                                    suf_ee = ee.Substring(8, 4)
                                    ee = ee.Replace(suf_ee, "")
                                End If

                                Dim DadosLocalidadeEE = LookUpCP.GetCodigoPostal(f.id_cp_ee)

                                Dim listaContactos_EE As List(Of EXP_Aluno_IGEFE.PConEe_v2) = Nothing
                                Dim listaConsentimentosEE As List(Of EXP_Aluno_IGEFE.PCnsEe_v2) = Nothing

                                ' The contact list stays Nothing when the guardian has neither a
                                ' landline nor a mobile number. Otherwise it holds whichever was
                                ' parsed in GetDataSource.
                                If f.ContactoTelefonico_EE IsNot Nothing OrElse f.ContactoTelemovel_EE IsNot Nothing Then
                                    listaContactos_EE = New List(Of EXP_Aluno_IGEFE.PConEe_v2)
                                    If f.ContactoTelefonico_EE IsNot Nothing Then
                                        listaContactos_EE.Add(New EXP_Aluno_IGEFE.PConEe_v2(TelefoneResidencia, f.ContactoTelefonico_EE.ToString()))
                                    End If

                                    If f.ContactoTelemovel_EE IsNot Nothing Then
                                        listaContactos_EE.Add(New EXP_Aluno_IGEFE.PConEe_v2(Telemovel, f.ContactoTelemovel_EE.ToString()))
                                    End If
                                End If

                                Dim appItemEE As AppItem = AppItem.Regular
                                If f.profissional Then
                                    appItemEE = AppItem.Profissional
                                End If

                                Dim lConsentimentosEE As List(Of String) = Nothing
                                ' Each stored consent code becomes one entry for the guardian's
                                ' platform, valid from the enrolment date to 31 August after the
                                ' school year.
                                If HashConsentimento.TryGetValue(Tuple.Create(f.IdEE, appItemEE), lConsentimentosEE) Then
                                    listaConsentimentosEE = New List(Of EXP_Aluno_IGEFE.PCnsEe_v2)
                                    For Each cons In lConsentimentosEE
                                        listaConsentimentosEE.Add(New EXP_Aluno_IGEFE.PCnsEe_v2(f.PlataformaConsentimento, cons, f.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded(), data_situac_glb))
                                    Next
                                End If

                                ' The guardian's start date is never earlier than 1 September of
                                ' the school year. For example, an enrolment on 20/07/2023 for
                                ' AnoLetivo 2023 gives 01/09/2023, while 15/10/2023 is kept.
                                Dim dataSituacao As Date = If(f.DataMatriculaSituacaoGlobal < New Date(SharedVars.AnoLetivo, 9, 1), New Date(SharedVars.AnoLetivo, 9, 1), f.DataMatriculaSituacaoGlobal)

                                ' The guardian's address and document country both use the
                                ' guardian's nationality, and the address locality comes from the
                                ' guardian's postal code.
                                Dim lEE = {New EXP_Aluno_IGEFE.PEe_v2(f.nome_ee, f.dt_nasc_ee.To_ddmmyyyy_ZeroPadded(),
                                                                      f.sexo_ee, LookupNac.GetNacionalidade(f.NaturalidadeEE),
                                                                      LookupNac.GetNacionalidade(f.NacionalidadeEE),
                                                                      dataSituacao.To_ddmmyyyy_ZeroPadded(), data_situac_glb,
                                                                      SharedFunctions.GetParentesco(f.tipoEE), "",
                                                                      {New EXP_Aluno_IGEFE.PDisEe_v2(tipoDocIdEE, ee, suf_ee, f.NIF_EE, f.NISSEE, f.SNSEE, "", LookupNac.GetNacionalidade(f.NacionalidadeEE))}.ToList(),
                                                                      {New EXP_Aluno_IGEFE.PMorEe_v2("1", LookupNac.GetNacionalidade(f.NacionalidadeEE), f.morada_ee, DadosLocalidadeEE.Item1, DadosLocalidadeEE.Item2, DadosLocalidadeEE.Item3)}.ToList(), listaContactos_EE, listaConsentimentosEE)}.ToList()

                                ' The student has a single address, numbered "1", whose locality
                                ' data comes from the student's postal code.
                                Dim lMoradas = {New EXP_Aluno_IGEFE.PMor_v2("1", LookupNac.GetNacionalidade(aluno.Id_Nacionalidade),
                                                                            Nz(aluno.Residencia), dadosLc.Item1,
                                                                            dadosLc.Item2, dadosLc.Item3)}.ToList()

                                Dim listaContactos As List(Of EXP_Aluno_IGEFE.PCon_v2) = Nothing
                                ' Landline, mobile and e-mail are added only when non-empty. The
                                ' list stays Nothing when all three are empty.
                                If Not String.IsNullOrEmpty(aluno.TELEFONE1) OrElse Not String.IsNullOrEmpty(aluno.Telemovel) OrElse Not String.IsNullOrEmpty(aluno.Email) Then
                                    listaContactos = New List(Of EXP_Aluno_IGEFE.PCon_v2)
                                    If Not String.IsNullOrEmpty(aluno.TELEFONE1) Then
                                        listaContactos.Add(New EXP_Aluno_IGEFE.PCon_v2(TelefoneResidencia, aluno.TELEFONE1))
                                    End If

                                    If Not String.IsNullOrEmpty(aluno.Telemovel) Then
                                        listaContactos.Add(New EXP_Aluno_IGEFE.PCon_v2(Telemovel, aluno.Telemovel))
                                    End If

                                    If Not String.IsNullOrEmpty(aluno.Email) Then
                                        listaContactos.Add(New EXP_Aluno_IGEFE.PCon_v2(Email, aluno.Email))
                                    End If
                                End If

                                ' The identity entry uses the same Id_Igefe as the enrolment
                                ' entry, which ties the two payloads together. AnonimizarIgefe is
                                ' sent as "S" or "N".
                                lPAln_v2.Add(New EXP_Aluno_IGEFE.PAln_v2(Nz(aluno.Id_Igefe), aluno.NumeroProcesso.ToString(),
                                                                         Nz(aluno.Nome),
                                                                         aluno.Nascimento.To_ddmmyyyy_ZeroPadded(),
                                                                         Nz(aluno.Sexo),
                                                                         LookupNac.GetNacionalidade(aluno.Id_NaturalidadePais),
                                                                         LookupNac.GetNacionalidade(aluno.Id_Nacionalidade),
                                                                         If(aluno.AnonimizarIgefe, "S", "N"), lDoc,
                                                                         lEE, lMoradas, listaContactos))

                                ' Stops after the first exportable enrolment, so each student gets
                                ' one entry per school in both payloads.
                                Exit For
                            End If
                        End If

                    Next
                Next

                ' Schools in which no student qualified are omitted from the enrolment payload.
                If listaAlunos2.Any() Then
                    listaEscolas2.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.PEsc_v2(codEscola, listaAlunos2))
                End If

            End If

        Next

        ' Both payloads share the export date, software, version, organic-unit code and the
        ' ano_letivo_prox pair.
        jsAluno = New EXP_Aluno_IGEFE.JS_Aluno_v2(dataExport, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, ano_letivo_prox, lPAln_v2)
        jsMatricula = New EXP_Aluno_IGEFE.JS_Matricula_v2(dataExport, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, ano_letivo_prox, listaEscolas2)

        Return Tuple.Create(jsAluno, jsMatricula)
    End Function

End Class
