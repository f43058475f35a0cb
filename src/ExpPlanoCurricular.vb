' Builds the curricular-plan export object for the school year in AnoLetivo from rows gathered
' across several databases. GetDataSource flattens regular classes, and optionally professional
' and recurrent ones, into one list of registo rows, each tagged with exactly one type flag.
' Generate then groups that list by school MISI code. For each school it builds a discipline list,
' per-course year and discipline lists, and teaching-level groups with their courses. It wraps
' everything with the export date, Versao, CodUnidadeOrganica and a four-digit school-year code.
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared

Public Class ExpPlanoCurricular
    Public Function Generate() As EXP_PlanoCurricular_IGEFE.JS_PlanoCurricular
        Dim data = Dates.To_ddmmyyyy_ZeroPadded(DataExportacao)
        ' Needs AnoLetivo to have at least four digits or Substring throws; for 2023 this gives
        ' "23" and the next line gives "2324".
        Dim aLectivo = AnoLetivo.ToString.Substring(2, 2)
        Dim anoLetivo2d = aLectivo & (AnoLetivo + 1).ToString.Substring(2, 2)

        ' The list is built once and kept in memory, so the repeated queries below rescan it
        ' rather than the databases.
        Dim lst As List(Of registo) = Me.GetDataSource
        ' LINQ to Objects Distinct keeps first-occurrence order, so schools come out in the order
        ' of the source list.
        Dim escolas = (From x In lst Select x.CodigoEscolaMISI).Distinct
        Dim pescs As New List(Of EXP_PlanoCurricular_IGEFE.PEsc)

        For Each codEscola In escolas

            ' This deferred query is re-run each time it is enumerated below; every later query
            ' for this school scans all of lst again.
            Dim dadosEscola = From x In lst
                              Where x.CodigoEscolaMISI = codEscola


            ' A group is one distinct combination of teaching level and the four type flags, so
            ' the same level can appear once as regular and once as professional.
            Dim ciclos = From n In dadosEscola
                         Where n.CodigoEscolaMISI = codEscola
                         Select n.FK_NivelEnsino, n.profissional, n.regular, n.recorrente, n.efa
                         Distinct

            Dim pcls As New List(Of EXP_PlanoCurricular_IGEFE.PCcl)

            Dim pDscpls As New List(Of EXP_PlanoCurricular_IGEFE.PDscpl)

            ' A discipline is listed once per distinct combination of these five values, so one
            ' MISI code can appear twice if its name or key differs between sources.
            For Each di In (From d In dadosEscola
                            Select d.PK_Disciplina, d.NomeExtenso, d.CodigoMisiDisciplina, d.ParametroDisciplinaMISI, d.FormacaoSecundario
                            Distinct
                            )

                pDscpls.Add(New EXP_PlanoCurricular_IGEFE.PDscpl(di.CodigoMisiDisciplina, di.NomeExtenso, di.ParametroDisciplinaMISI, di.FormacaoSecundario))
            Next

            Dim crsDscpls As New List(Of EXP_PlanoCurricular_IGEFE.CrsDscpl)
            ' The regular flag is part of the distinct key but is not passed to GetMod, so only
            ' level, professional, recurrent and efa reach the output.
            For Each c In (From dc In dadosEscola Select dc.PK_Curso, dc.FK_NivelEnsino, dc.regular, dc.recorrente, dc.profissional, dc.efa Distinct)

                Dim paes As New List(Of EXP_PlanoCurricular_IGEFE.PAe)
                ' Only the years in which this course actually has rows are emitted.
                For Each a In (From d In dadosEscola
                               Where d.PK_Curso = c.PK_Curso
                               Select d.FK_Ano Distinct)

                    Dim DscplsPCr As New List(Of EXP_PlanoCurricular_IGEFE.DscplsPCr)
                    ' The course and year filter keeps one entry per MISI code, so several local
                    ' disciplines sharing a code collapse into one.
                    For Each dd In (From dac In dadosEscola
                                    Where dac.PK_Curso = c.PK_Curso And dac.FK_Ano = a
                                    Select dac.CodigoMisiDisciplina Distinct)

                        ' Every entry gets the same second argument, 1.
                        DscplsPCr.Add(New EXP_PlanoCurricular_IGEFE.DscplsPCr(dd, 1))
                    Next

                    Dim anoIGEFE = RetificaAnoParaExportacao(a)
                    ' Negative results from RetificaAnoParaExportacao are clamped to 0 instead of
                    ' being exported.
                    If anoIGEFE < 0 Then anoIGEFE = 0

                    paes.Add(New EXP_PlanoCurricular_IGEFE.PAe(anoIGEFE, DscplsPCr))
                Next
                crsDscpls.Add(New EXP_PlanoCurricular_IGEFE.CrsDscpl(GetCCL(c.FK_NivelEnsino), GetMod(c.FK_NivelEnsino, c.profissional, c.recorrente, c.efa), c.PK_Curso, paes))
            Next

            For Each ne In ciclos
                Dim crs As New List(Of EXP_PlanoCurricular_IGEFE.PCr)
                ' Courses are matched on teaching level and on the type flags of this entry.
                For Each cr In (From c In dadosEscola
                                Where c.FK_NivelEnsino = ne.FK_NivelEnsino And c.regular = ne.regular And c.profissional = ne.profissional And c.recorrente = ne.recorrente And c.efa = ne.efa
                                Select c.PK_Curso, c.Nome Distinct)
                    crs.Add(New EXP_PlanoCurricular_IGEFE.PCr(cr.PK_Curso, cr.Nome))
                Next
                ' Each group holds only the courses found under the same level and flags, matching
                ' the keys used in ciclos.
                pcls.Add(New EXP_PlanoCurricular_IGEFE.PCcl(GetCCL(ne.FK_NivelEnsino), GetMod(ne.FK_NivelEnsino, ne.profissional, ne.recorrente, ne.efa), crs))
            Next

            pescs.Add(New EXP_PlanoCurricular_IGEFE.PEsc(codEscola, pcls, pDscpls, crsDscpls))
        Next
        ' The header uses the export date in zero-padded day-month-year form and the two-digit
        ' school-year pair built at the top.
        Return New EXP_PlanoCurricular_IGEFE.JS_PlanoCurricular(data, Versao, CodUnidadeOrganica, anoLetivo2d, pescs)
    End Function

    ''' <summary>
    ''' Returns regular rows first, then professional rows, then recurrent rows; Generate's output
    ''' order follows this sequence within each school.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)
        Dim cmd As String = ""
        Dim ret As New List(Of registo)

        'regulares e relativas a mais de um curso       
        cmd = "select e.CodigoEscolaMISI, c.PK_Curso, c.Codigo_Interno, c.Nome, d.PK_Disciplina, d.NomeExtenso, t.FK_Ano, " _
                & "c.FK_NivelEnsino, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, cTipoSec.Fk_TipoDisciplina, cTipo.Designacao as TipoDisciplinaSecundario " _
                & "from M_Turma t " _
                & "join M_OfertaCurricular on PK_Turma = FK_Turma " _
                & "join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular " _
                & "join C_Disciplina d on FK_Disciplina = PK_Disciplina " _
                & "join C_Curso c on FK_Curso = PK_Curso " _
                & "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.FK_Escola = PK_EscolaAgrupamento " _
                & "join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma " _
                & "left join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular " _
                & "left join C_TipoDisciplinaSecundario cTipo on cTipo.Pk_TipoDisciplina = cTipoSec.Fk_TipoDisciplina " _
                & "where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1 " _
                & "order by CodigoEscolaMISI, FK_Ano, PK_Curso"

        ' The school year is passed as a query parameter; rows arrive ordered by school, year and
        ' course, and this fixes first-occurrence order downstream.
        For Each row As DataRow In SQL.Q(BdItem.Regular, cmd, SQL.Parameter("AnoLetivo", AnoLetivo)).Rows
            Dim rg As New registo
            rg.CodigoEscolaMISI = DataRows.Try(row, "CodigoEscolaMISI")
            ' Each source adds its own prefix to course and discipline keys, so equal numeric keys
            ' from different databases stay apart as long as the prefixes differ.
            rg.PK_Curso = regularPrefixCurso & DataRows.Try(row, "PK_Curso", 0)
            rg.Codigo_Interno = DataRows.Try(row, "Codigo_Interno")
            rg.Nome = DataRows.Try(row, "Nome")
            rg.PK_Disciplina = regularPrefixDisciplina & DataRows.Try(row, "PK_Disciplina", 0)
            ' A missing MISI code becomes 0, and 0 then takes part in the grouping like any other
            ' code.
            rg.CodigoMisiDisciplina = DataRows.Try(row, "CodigoMISI", 0)
            rg.NomeExtenso = DataRows.Try(row, "NomeExtenso")
            rg.FK_Ano = DataRows.Try(row, "FK_Ano", 0)
            rg.FK_NivelEnsino = DataRows.Try(row, "FK_NivelEnsino", 0)
            ' Exactly one type flag is set per row; Generate's grouping and GetMod rely on these
            ' flags.
            rg.regular = True
            rg.profissional = False
            rg.efa = False
            rg.recorrente = False

            rg.ParametroDisciplinaMISI = DataRows.Try(Of String)(row, "ParametroDisciplinaMISI", "")
            ' FormacaoSecundario is derived only when FK_Ano is 14, 15 or 16; for any other year
            ' it stays empty, and a row without a type joins with an empty designation.
            rg.FormacaoSecundario = If(
                {14, 15, 16}.Contains(rg.FK_Ano),
                GetFormacaoSecundario(DataRows.Try(Of String)(row, "TipoDisciplinaSecundario", ""), rg.CodigoMisiDisciplina),
                ""
                )

            ret.Add(rg)
        Next

        'Profissionais
        If temProfissional Then
            cmd = "select e.CodigoEscolaMISI, c.PK_Curso, c.Nome, d.PK_Disciplina, d.NomeExtenso, t.FK_Ano, " _
                    & "c.FK_NivelEnsino, d.Cod_MISI, d.ParametroDisciplinaMISI from M_Turma t " _
                    & "join M_OfertaCurricular on PK_Turma = FK_Turma " _
                    & "join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular " _
                    & "join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " _
                    & "join C_Curso c on FK_Curso = PK_Curso " _
                    & "join C_Disciplina d on FK_Disciplina = PK_Disciplina " _
                    & "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on FK_EscolaAgrupamento = PK_EscolaAgrupamento " _
                    & "where AnoLectivo = @AnoLetivo and t.ExportarTurmaParaMISI = 1"

            ' The fallback school code comes from the first row of an unordered top(1) query and
            ' defaults to 0 when that query returns nothing.
            Dim EscolaMisi As Integer = DataTables.FirstCell(SQL.Q(BdItem.Profissional, "select top(1) Cod_Escola from D_Escola join " & SQL.GetBdName(BdItem.MISI) & ".dbo.Escolas_MISI on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam), 0)


            For Each row As DataRow In SQL.Q(BdItem.Profissional, cmd, SQL.Parameter("AnoLetivo", AnoLetivo)).Rows
                Dim stringEscola As String = DataRows.Try(row, "CodigoEscolaMISI")
                Dim rg As New registo
                ' The school comes from a left join and may be missing, so empty values take the
                ' fallback code; rows from different schools can end up under one code.
                rg.CodigoEscolaMISI = If(String.IsNullOrEmpty(stringEscola), EscolaMisi.ToString, stringEscola)
                rg.PK_Curso = profissionalPrefixCurso & DataRows.Try(Of Integer)(row, "PK_Curso", 0)
                rg.Nome = DataRows.Try(row, "Nome")
                rg.Codigo_Interno = ""
                rg.PK_Disciplina = profissionalPrefixDisciplina & DataRows.Try(Of Integer)(row, "PK_Disciplina", 0)
                rg.CodigoMisiDisciplina = DataRows.Try(row, "Cod_MISI", 0)
                rg.NomeExtenso = DataRows.Try(row, "NomeExtenso")
                rg.FK_Ano = DataRows.Try(row, "FK_Ano", 0)
                rg.FK_NivelEnsino = DataRows.Try(row, "FK_NivelEnsino", 0)
                rg.regular = False
                rg.profissional = True
                rg.efa = False
                rg.recorrente = False

                rg.ParametroDisciplinaMISI = DataRows.Try(Of String)(row, "ParametroDisciplinaMISI", "")
                ' Professional and recurrent rows never carry a secondary-training value.
                rg.FormacaoSecundario = ""

                ret.Add(rg)
            Next
        End If

        'Recorrente
        If temRecorrente Then
            cmd = "select c.PK_Curso, c.Nome, d.PK_Disciplina, d.NomeExtenso, " _
                & "t.FK_Ano, c.FK_NivelEnsino, d.Cod_MISI, d.ParametroDisciplinaMISI " _
                & "from M_Turma t " _
                & "join M_OfertaCurricular on PK_Turma = FK_Turma " _
                & "join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " _
                & "join C_Curso c on FK_Curso = PK_Curso " _
                & "join C_Disciplina d on FK_Disciplina = PK_Disciplina " _
                & "where AnoLectivo = @AnoLetivo " _
                & "and t.ExportarMISI = 1"

            ' This source has no per-row school, so every recurrent row gets this single code, or
            ' "0" when D_Escola is empty.
            Dim EscolaMisi As Integer = DataTables.FirstCell(SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam), 0)
            Dim CodEscola = EscolaMisi.ToString

            For Each row As DataRow In SQL.Q(BdItem.Recorrente, cmd, SQL.Parameter("AnoLetivo", AnoLetivo)).Rows
                Dim rg As New registo
                rg.CodigoEscolaMISI = CodEscola
                rg.PK_Curso = recorrentePrefixCurso & DataRows.Try(row, "PK_Curso", 0)
                rg.Nome = DataRows.Try(row, "Nome")
                rg.Codigo_Interno = ""
                rg.PK_Disciplina = recorrentePrefixDisciplina & DataRows.Try(row, "PK_Disciplina", 0)
                rg.CodigoMisiDisciplina = DataRows.Try(row, "Cod_MISI", 0)
                rg.NomeExtenso = DataRows.Try(row, "NomeExtenso")
                rg.FK_Ano = DataRows.Try(row, "FK_Ano", 0)
                rg.FK_NivelEnsino = DataRows.Try(row, "FK_NivelEnsino", 0)
                rg.regular = False
                rg.profissional = False
                rg.efa = False
                rg.recorrente = True

                rg.ParametroDisciplinaMISI = DataRows.Try(Of String)(row, "ParametroDisciplinaMISI", "")
                rg.FormacaoSecundario = ""

                ret.Add(rg)
            Next
        End If

        ' An empty list is possible when no class matches the year; Generate then returns a header
        ' with no schools.
        Return ret
    End Function
    ''' <summary>
    ''' One flattened row per class, course and discipline combination; course and discipline keys
    ''' are strings because they carry the source prefix.
    ''' </summary>
    Private Class registo
        Public Property CodigoEscolaMISI As String
        Public Property PK_Curso As String
        Public Property Codigo_Interno As String
        Public Property Nome As String
        Public Property PK_Disciplina As String
        Public Property NomeExtenso As String
        Public Property FK_Ano As Integer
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
