' Builds the class-and-room export (JS_TurmaSala) from the classes and disciplines of the current
' school year. It reads the regular database and, when SharedVars enables them, the professional
' and recurrent databases. GetDataSource flattens each qualifying class/discipline pair into a
' registo row and also fills dicNumMinutosPorTempo with the minutes per teaching period, keyed by
' the composed class id. Generate groups those rows by school code, then by class, then by
' distinct discipline, and reads the same dictionary for each class and discipline. GetDataSource
' must run before any lookup, since only that call creates and fills the dictionary.
Imports System.Data.SqlClient
Imports ExportacaoIGEFE.SharedFunctions
Imports ExportacaoIGEFE.SharedVars
Imports Newtonsoft.Json
Imports ExportacaoIGEFE.EXP_TurmaSala_IGEFE
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DataStructRegular
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.[Shared]
Imports InovarServices

Public Class ExpTurmaSala
    ''' <summary>
    ''' Minutes per teaching period, keyed by the prefixed class id stored in registo.PK_Turma. It
    ''' is recreated on each GetDataSource call and read by Generate for every class and discipline,
    ''' so each exported class id needs an entry.
    ''' </summary>
    Private dicNumMinutosPorTempo As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Returns the whole export tree; an empty source yields an empty school list but still carries
    ''' the header fields.
    ''' </summary>
    Public Function Generate() As JS_TurmaSala
        Dim dataExp As String = Dates.To_ddmmyyyy_ZeroPadded(SharedVars.DataExportacao)
        Dim anoLetivoAnt As String = SharedVars.AnoLetivo.ToString().Substring(2, 2)
        ' Two-digit school-year label, e.g. AnoLetivo 2024 gives "24" & "25" = "2425";
        ' Substring(2, 2) needs a year of at least four digits.
        Dim anoLetivoStr As String = anoLetivoAnt & (SharedVars.AnoLetivo + 1).ToString().Substring(2, 2)

        ' Must run first, because it also rebuilds dicNumMinutosPorTempo, which is read below.
        Dim dataSource As List(Of registo) = GetDataSource()

        ' One export entry per distinct school code, so rows from different sources with the same
        ' code merge under one school.
        Dim codigosEscola = From x In dataSource
                       Select x.CodigoEscolaMISI
                       Distinct


        Dim Escolas As New List(Of PEsc)

        For Each escola In codigosEscola
            Dim Turmas As New List(Of PTrmSl)
            Dim TmpEscola As String = escola  ' para igualar nome
            Dim ListRegistos = dataSource.Where(Function(x) x.CodigoEscolaMISI = TmpEscola)

            ' Distinct over the class fields gives one entry per class even though the source
            ' holds one row per discipline; rows of the same class that differ in any of these
            ' fields would yield two entries.
            Dim registosTurmas = From t In ListRegistos
                                 Select t.PK_Turma, t.PK_Curso, t.NomeTurma, t.FK_Ano, t.FK_NivelEnsino, t.profissional, t.regular, t.recorrente, t.efa
                                 Distinct

            For Each Turma In registosTurmas
                Dim TmpTurma = Turma
                Dim dscpls = New List(Of PDscpl)
                ' Only the discipline rows of this class within the current school.
                Dim ListDiscpls = ListRegistos.Where(Function(d) d.PK_Turma = TmpTurma.PK_Turma)
                ' Distinct on code, parameter and secondary training type, so one MISI code with
                ' two different parameters produces two entries.
                Dim codigosDisciplina = From d In ListDiscpls
                                         Select d.CodigoMisiDisciplina, d.ParametroDisciplinaMISI, d.FormacaoSecundario
                                         Distinct

                For Each discpl In codigosDisciplina
                    ' Each discipline carries its class's minutes per period, looked up by the
                    ' composed class id.
                    dscpls.Add(New PDscpl(CStr(discpl.CodigoMisiDisciplina), dicNumMinutosPorTempo(TmpTurma.PK_Turma), discpl.ParametroDisciplinaMISI, discpl.FormacaoSecundario))
                Next

                ' A negative year from RetificaAnoParaExportacao is clamped to 0.
                Dim anoMISI As Integer = RetificaAnoParaExportacao(TmpTurma.FK_Ano)
                If (anoMISI < 0) Then anoMISI = 0
                ' The display name is the year name, a space and the class designation; the class
                ' minutes are repeated here at class level.
                Turmas.Add(New PTrmSl(TmpTurma.PK_Turma, GetNomeAno(TmpTurma.FK_Ano) & " " & TmpTurma.NomeTurma, GetCCL(TmpTurma.FK_NivelEnsino), GetMod(TmpTurma.FK_NivelEnsino, TmpTurma.profissional, TmpTurma.recorrente, TmpTurma.efa), TmpTurma.PK_Curso, anoMISI, "01", dicNumMinutosPorTempo(TmpTurma.PK_Turma), dscpls))
            Next

            Escolas.Add(New PEsc(escola, Turmas))
        Next

        Return New JS_TurmaSala(dataExp, Versao, CodUnidadeOrganica, anoLetivoStr, Escolas)
    End Function

    ''' <summary>
    ''' Runs one query per enabled source and keeps only rows whose class is the base of its
    ''' grouping. It rewrites ids with source-specific prefixes so ids from different databases do
    ''' not collide in the shared list and dictionary.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)
        ' Reset so minutes from an earlier call do not carry into this export.
        dicNumMinutosPorTempo = New Dictionary(Of String, Integer)

        ' Column and table names come from the data layer's constants; the two left joins add the
        ' secondary discipline type when one is mapped.
        Dim query = "select e." & DALIDENT.EscolasAgrupamento.Columns.CodigoEscolaMISI
        query &= ", c." & Curso.Columns.Pk_Curso
        query &= ", t." & Turma.Columns.Pk_Turma
        query &= ", t." & Turma.Columns.Fk_Ano
        query &= ", t." & Turma.Columns.Designacao
        query &= ", d." & Disciplina.Columns.Pk_Disciplina
        query &= ", c." & Curso.Columns.Fk_NivelEnsino

        query &= ", dtmisi." & DisciplinaTurmaMISI.Columns.CodigoMISI
        query &= ", dtmisi." & DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI

        query &= ", cTipoSec.Fk_TipoDisciplina, cTipo.Designacao as TipoDisciplinaSecundario"

        query &= " from " & Tables.Turma & " t"
        query &= " join " & Tables.OfertaCurricular & " on " & Turma.Columns.Pk_Turma & " = " & OfertaCurricular.Columns.Fk_Turma
        query &= " join " & Tables.MatrizCurricular & " on " & OfertaCurricular.Columns.Fk_MatrizCurricular & " = " & MatrizCurricular.Columns.Pk_MatrizCurricular
        query &= " join " & Tables.Curso & " c on " & MatrizCurricular.Columns.Fk_Curso & " = " & Curso.Columns.Pk_Curso
        query &= " join " & Tables.Disciplina & " d on " & MatrizCurricular.Columns.Fk_Disciplina & " = " & Disciplina.Columns.Pk_Disciplina
        query &= " join " & SQL.GetBdName(BdItem.Ident) & ".dbo." & DALIDENT.Tables.EscolasAgrupamento & " e on t." & Turma.Columns.Fk_Escola & " = " & DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento
        ' Joined on both matrix and class, so each discipline of a class takes its class-specific
        ' MISI code, parameter and export flag.
        query &= " join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma"
        query &= " left join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular"
        query &= " left join C_TipoDisciplinaSecundario cTipo on cTipo.Pk_TipoDisciplina = cTipoSec.Fk_TipoDisciplina"
        ' Only classes of the current school year whose MISI discipline link is flagged for
        ' export.
        query &= " where " & Turma.Columns.AnoLectivo & " = @AnoLetivo"
        query &= " and dtmisi.ExportarParaMISI = 1"

        Dim dataSource As New List(Of registo)

        ' Maps each class id to a tuple: Item1 is the base class of its grouping and Item2 is a
        ' suffix appended to the composed id. Every class id returned by the query must be a key
        ' here, otherwise the lookup below throws.
        Dim dicAgrupamentosRegular As Dictionary(Of Integer, Tuple(Of Integer, String)) = (New SharedFunctions()).GetDicionarioDeAgrupacoesRegular

        ' GET OTHER DATA
        Dim anoEscolar As List(Of DALIDENT.NomeAnoEscolar) = (New DALIDENT.NomeAnoEscolarCollection()).Load().ToList()

        ' Regular classes are read from the regular database, vocational from the professional
        ' one and adult education from the recurrent one.
        For Each row As DataRow In SQL.Q(BdItem.Regular, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
            Dim tmp As New registo
            Dim pkTurmaBase As Integer = Data.DataRows.Try(row, Turma.Columns.Pk_Turma, 0)
            Dim tuplo As Tuple(Of Integer, String) = dicAgrupamentosRegular(pkTurmaBase)

            ' Only the base class of each grouping is exported; rows of the other classes in the
            ' grouping are skipped.
            If (tuplo.Item1 = pkTurmaBase) Then
                tmp.CodigoEscolaMISI = Data.DataRows.Try(row, DALIDENT.EscolasAgrupamento.Columns.CodigoEscolaMISI)
                tmp.PK_Curso = regularPrefixCurso & Data.DataRows.Try(row, Curso.Columns.Pk_Curso, 0)
                tmp.FK_Ano = Data.DataRows.Try(row, Turma.Columns.Fk_Ano, 0)

                ' From 2023 on, the id also holds the year designation, e.g. base 120, designation
                ' "10" and suffix "A" give the prefix & "120-10A", cut to 32 characters.
                If (SharedVars.AnoLetivo >= 2023) Then
                    Dim ano As String = ""
                    Dim anoDesignacao As DALIDENT.NomeAnoEscolar = (From a In anoEscolar
                     Where a.Pk_NomeAnoEscolar = tmp.FK_Ano
                     Select a
                     ).FirstOrDefault()

                    ' If no year name matches FK_Ano, the year part stays empty, giving the prefix
                    ' & "120-" & suffix.
                    If anoDesignacao IsNot Nothing Then ano = anoDesignacao.Designacao

                    tmp.PK_Turma = Left(regularPrefixTurma & tuplo.Item1 & "-" & ano & tuplo.Item2, 32)
                Else
                    ' Truncation to 32 characters applies only to regular ids; the professional
                    ' and recurrent branches do not truncate.
                    tmp.PK_Turma = Left(regularPrefixTurma & tuplo.Item1, 32)
                End If

                tmp.NomeTurma = Data.DataRows.Try(row, Turma.Columns.Designacao)
                tmp.PK_Disciplina = regularPrefixDisciplina & Data.DataRows.Try(row, Disciplina.Columns.Pk_Disciplina, 0)
                tmp.CodigoMisiDisciplina = Data.DataRows.Try(row, "CodigoMISI", 0)
                tmp.FK_NivelEnsino = Data.DataRows.Try(row, Curso.Columns.Fk_NivelEnsino, 0)
                tmp.regular = True
                tmp.profissional = False
                tmp.efa = False
                tmp.recorrente = False
                tmp.ParametroDisciplinaMISI = Data.DataRows.Try(Of String)(row, "ParametroDisciplinaMISI", "")
                ' The secondary training type is computed only for FK_Ano 14, 15 or 16, from the
                ' mapped type name (empty when the left join found none) and the MISI code. All
                ' other years get an empty string.
                tmp.FormacaoSecundario = If(New Integer() {14, 15, 16}.Contains(tmp.FK_Ano), GetFormacaoSecundario(Data.DataRows.Try(Of String)(row, "TipoDisciplinaSecundario", ""), tmp.CodigoMisiDisciplina), "")

                ' Minutes are resolved once per composed id; later rows of the same class reuse
                ' the stored value.
                If (Not dicNumMinutosPorTempo.ContainsKey(tmp.PK_Turma)) Then
                    Dim l As IDadosExtraTurmaService = New InovarServices.DadosExtraTurmaService
                    ' The extra class configuration is looked up by the raw database class id, not
                    ' by the composed id. A missing configuration and a NumMinutos of zero both
                    ' fall back to 45.
                    If (l.Exists(Data.DataRows.Try(row, Turma.Columns.Pk_Turma, 0), IDadosExtraTurmaService.Key.ConfigTurmaSumario) = True) Then
                        Dim cns As ConfigTurmaSumario = l.Get(Of ConfigTurmaSumario)(Data.DataRows.Try(row, Turma.Columns.Pk_Turma, 0))

                        If (cns.NumMinutos <> 0) Then
                            dicNumMinutosPorTempo(tmp.PK_Turma) = cns.NumMinutos
                        Else
                            dicNumMinutosPorTempo(tmp.PK_Turma) = 45
                        End If
                    Else
                        dicNumMinutosPorTempo(tmp.PK_Turma) = 45
                    End If
                End If

                dataSource.Add(tmp)
            End If
        Next


        ' Professional classes use a separate query with fixed table names and a per-class
        ' ExportarTurmaParaMISI flag. The school is left-joined, so a class without a school still
        ' returns a row.
        If (SharedVars.temProfissional = True) Then

            Dim dicAgrupamentos As Dictionary(Of Integer, Tuple(Of Integer, String)) = (New SharedFunctions()).GetDicionarioDeAgrupacoesProfissional

            query = "select e.CodigoEscolaMISI, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, d.Cod_MISI, d.ParametroDisciplinaMISI "
            query &= "from M_Turma t "
            query &= "join M_OfertaCurricular on PK_Turma = FK_Turma "
            query &= "join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular "
            query &= "join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular "
            query &= "join C_Curso c on FK_Curso = PK_Curso "
            query &= "join C_Disciplina d on FK_Disciplina = PK_Disciplina "
            query &= "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on FK_EscolaAgrupamento = PK_EscolaAgrupamento "
            query &= "where AnoLectivo = @AnoLetivo and t.ExportarTurmaParaMISI = 1"

            Dim numMinutosTempo As Integer = 0
            ' Minutes per period come first from the school-year record, read as a Double. The
            ' value is kept only if its text parses as a whole number, e.g. 50 gives "50" and then
            ' 50. Zero or a value that fails to parse falls back to NumMinutosUmTempo in
            ' D_Configuracao, with 0 as the default when no cell is read.
            Dim numMinutosAnoLetivo As Double = Data.DataTables.FirstCell(Of Double)(SQL.Q(BdItem.Profissional, "select NumMinutosTempoLetivo from D_AnoLectivo where Ano = @pAno", New SqlParameter("pAno", CObj(SharedVars.AnoLetivo))), 0D)
            If Not (Integer.TryParse(numMinutosAnoLetivo.ToString, numMinutosTempo)) OrElse (numMinutosTempo = 0) Then
                numMinutosTempo = Data.DataTables.FirstCell(Of Integer)(SQL.Q(BdItem.Profissional, "select NumMinutosUmTempo from D_Configuracao", SQL.EmptyParam), 0)
            End If

            ' School code used for any professional row whose joined school code is null or empty.
            Dim codEscolaPorOmissao As Integer = Data.DataTables.FirstCell(Of Integer)(SQL.Q(BdItem.Profissional,
                                                 "select top(1) Cod_Escola from D_Escola join " & SQL.GetBdName(BdItem.MISI) & ".dbo.Escolas_MISI on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam), 0)

            For Each row As DataRow In SQL.Q(BdItem.Profissional, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                Dim tmp As New registo
                Dim pkTurmaBase As Integer = Data.DataRows.Try(row, "PK_Turma", 0)
                ' Same grouping rule as the regular branch: a class id missing from this
                ' dictionary makes the lookup throw.
                Dim tuplo As Tuple(Of Integer, String) = dicAgrupamentos(pkTurmaBase)

                If (tuplo.Item1 = pkTurmaBase) Then
                    Dim tmpCodEscolaMisi As String = Data.DataRows.Try(row, "CodigoEscolaMISI")
                    tmp.CodigoEscolaMISI = If(String.IsNullOrEmpty(tmpCodEscolaMisi), codEscolaPorOmissao.ToString(), tmpCodEscolaMisi)
                    tmp.PK_Curso = profissionalPrefixCurso & Data.DataRows.Try(row, "PK_Curso", 0)
                    tmp.FK_Ano = Data.DataRows.Try(row, "FK_Ano", 0)
                    If (SharedVars.AnoLetivo >= 2023) Then

                        Dim ano As String = ""
                        ' Year ids 14, 15 and 16 become "10", "11" and "12" in the composed id;
                        ' any other year leaves that part empty, so "-" is followed directly by
                        ' the suffix.
                        If (tmp.FK_Ano = 14) Then ano = "10"
                        If (tmp.FK_Ano = 15) Then ano = "11"
                        If (tmp.FK_Ano = 16) Then ano = "12"

                        tmp.PK_Turma = profissionalPrefixTurma & tuplo.Item1 & "-" & ano & tuplo.Item2
                    Else
                        tmp.PK_Turma = profissionalPrefixTurma & tuplo.Item1
                    End If

                    tmp.NomeTurma = Data.DataRows.Try(row, "Designacao")
                    tmp.PK_Disciplina = profissionalPrefixDisciplina & Data.DataRows.Try(row, "PK_Disciplina", 0)
                    tmp.CodigoMisiDisciplina = Data.DataRows.Try(row, "Cod_MISI", 0)
                    tmp.FK_NivelEnsino = Data.DataRows.Try(row, "FK_NivelEnsino", 0)
                    tmp.regular = False
                    tmp.profissional = True
                    tmp.efa = False
                    tmp.recorrente = False
                    tmp.ParametroDisciplinaMISI = Data.DataRows.Try(Of String)(row, "ParametroDisciplinaMISI", "")
                    tmp.FormacaoSecundario = ""

                    ' All professional classes share the single minutes value computed above;
                    ' assigning by index overwrites on repeated rows instead of throwing.
                    dicNumMinutosPorTempo(tmp.PK_Turma) = numMinutosTempo

                    dataSource.Add(tmp)
                End If
            Next
        End If

        ' Recurrent classes have no school join, so every row takes the single code read from
        ' D_Escola.
        If (SharedVars.temRecorrente = True) Then

            Dim dicAgrupamentos As Dictionary(Of Integer, Tuple(Of Integer, String)) = (New SharedFunctions()).GetDicionarioDeAgrupacoesRecorrente

            query = "select c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, d.Cod_MISI, d.ParametroDisciplinaMISI "
            query &= "from M_Turma t "
            query &= "join M_OfertaCurricular on PK_Turma = FK_Turma "
            query &= "join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular "
            query &= "join C_Curso c on FK_Curso = PK_Curso "
            query &= "join C_Disciplina d on FK_Disciplina = PK_Disciplina "
            query &= "where AnoLectivo = @AnoLetivo and t.ExportarMISI = 1"

            ' The first CodigoEscola in D_Escola, or 0 when none is read, in which case all
            ' recurrent rows fall under school "0".
            Dim CodigoEscola As Integer = Data.DataTables.FirstCell(Of Integer)(SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam), 0)
            Dim CodigoEscolaMISI As String = CodigoEscola.ToString

            For Each row As DataRow In SQL.Q(BdItem.Recorrente, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                Dim tmp As New registo
                Dim pkTurmaBase As Integer = Data.DataRows.Try(row, "PK_Turma", 0)
                Dim tuplo As Tuple(Of Integer, String) = dicAgrupamentos(pkTurmaBase)

                If (tuplo.Item1 = pkTurmaBase) Then
                    tmp.CodigoEscolaMISI = CodigoEscolaMISI
                    tmp.PK_Curso = recorrentePrefixCurso & Data.DataRows.Try(row, "PK_Curso", 0)
                    tmp.FK_Ano = Data.DataRows.Try(row, "FK_Ano", 0)
                    If (SharedVars.AnoLetivo >= 2023) Then
                        Dim ano As String = ""
                        If (tmp.FK_Ano = 14) Then ano = "10"
                        If (tmp.FK_Ano = 15) Then ano = "11"
                        If (tmp.FK_Ano = 16) Then ano = "12"
                        tmp.PK_Turma = recorrentePrefixTurma & tuplo.Item1 & "-" & ano & tuplo.Item2
                    Else
                        tmp.PK_Turma = recorrentePrefixTurma & tuplo.Item1
                    End If
                    tmp.NomeTurma = Data.DataRows.Try(row, "Designacao")
                    tmp.PK_Disciplina = recorrentePrefixDisciplina & Data.DataRows.Try(row, "PK_Disciplina", 0)
                    tmp.CodigoMisiDisciplina = Data.DataRows.Try(row, "Cod_MISI", 0)
                    tmp.FK_NivelEnsino = Data.DataRows.Try(row, "FK_NivelEnsino", 0)
                    tmp.regular = False
                    tmp.profissional = False
                    tmp.recorrente = True
                    tmp.efa = False
                    tmp.ParametroDisciplinaMISI = Data.DataRows.Try(Of String)(row, "ParametroDisciplinaMISI", "")
                    tmp.FormacaoSecundario = ""

                    ' Recurrent classes always use 45 minutes per period.
                    dicNumMinutosPorTempo(tmp.PK_Turma) = 45

                    dataSource.Add(tmp)
                End If
            Next
        End If

        ' Rows come in source order (regular, then professional, then recurrent), and the Distinct
        ' grouping in Generate keeps the first-seen order of schools and classes.
        Return dataSource
    End Function

    ''' <summary>
    ''' One flattened row per class and discipline. The Boolean flags mark the source: each branch
    ''' sets exactly one of regular, profissional or recorrente to True, and efa is always False.
    ''' </summary>
    Private Class registo
        Public Property CodigoEscolaMISI As String
        Public Property PK_Turma As String
        Public Property NomeTurma As String
        Public Property PK_Curso As String
        Public Property FK_Ano As Integer
        Public Property PK_Disciplina As String
        Public Property FK_NivelEnsino As Integer
        Public Property profissional As Boolean
        Public Property efa As Boolean
        Public Property recorrente As Boolean
        Public Property regular As Boolean
        Public Property CodigoMisiDisciplina As Integer
        Public Property ParametroDisciplinaMISI As String
        Public Property FormacaoSecundario As String
    End Class

End Class
