' Builds the teacher export tree for IGEFE from the school databases. GetDataSource always reads
' the regular database. When the matching SharedVars flags are set, it also reads the profissional
' and recorrente databases. Each row becomes a flat registo whose discipline, class and course
' keys carry a prefix for its source. Generate then groups those rows four levels deep: school
' code, teacher NIF, distinct discipline assignment and distinct class. It nests the groups as
' PEsc, PPrf, PTl and PTrmSl objects inside a JS_Professor header with the export date, version,
' unit code and a four-digit school-year code.
Imports InovarDal
Imports InovarDal.InovarDB
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data

Public Class ExpProfessor


    ''' <summary>
    ''' Loads every row once, then builds each level of the tree by filtering the in-memory list
    ''' again for every parent key, so the cost grows with rows times groups.
    ''' </summary>
    Public Function Generate() As EXP_Professor_IGEFE.JS_Professor
        Dim datadeExportacao = SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded()
        ' Joins the last two digits of the year and of the next year, so AnoLetivo 2023 gives "23"
        ' & "24" = "2324"; Substring(2, 2) needs a year of at least four digits.
        Dim anoLectivoIGEFE = SharedVars.AnoLetivo.ToString.Substring(2, 2) & (SharedVars.AnoLetivo + 1).ToString.Substring(2, 2)
        Dim registos = GetDataSource()

        ' Each distinct school code becomes one PEsc node, and rows from all three sources with
        ' the same code are merged under it.
        Dim ReferenciasEscola = registos.Select(Function(x) x.codEscola).Distinct

        Dim Escolas As New List(Of EXP_Professor_IGEFE.PEsc)

        For Each codEscola In ReferenciasEscola
            ''''''''''''' construir o Nodo da escola
            ' filtrar dados desta escola
            Dim dataEscola = registos.Where(Function(x) x.codEscola = codEscola)

            ' Professores desta escola
            Dim professores As New List(Of EXP_Professor_IGEFE.PPrf)

            ' selecionar os NIF distintos dos professores para criar nodo a partir deles
            Dim nifs = dataEscola.Select(Function(t) t.NIF).Distinct

            ' One PPrf node per distinct NIF within the current school, so a teacher working in
            ' two schools appears once under each.
            For Each nif In nifs

                Dim NodoPrfDoc = dataEscola.Where(Function(d) d.NIF = nif)

                Dim Turmas As New List(Of EXP_Professor_IGEFE.PTl)
                ' Anonymous types with Key fields compare by value, so Distinct yields one entry
                ' per combination of load, discipline, dates, MISI code, MISI parameter and
                ' secondary formation; each becomes one PTl node.
                Dim ReferenciasTurma = NodoPrfDoc.Select(Function(d) New With {Key d.Carga, Key d.PK_Disciplina, Key d.Inicio, Key d.Fim, Key d.CodigoMisiDisciplina, Key d.ParametroDisciplinaMISI, Key d.FormacaoSecundario}).Distinct

                For Each turma In ReferenciasTurma

                    ' Matches only on NIF, discipline, load and dates, not on the MISI code,
                    ' parameter or formation. Two keys that differ only in those fields therefore
                    ' receive the same class list. The NIF test is already guaranteed by
                    ' NodoPrfDoc.
                    Dim turmasPrfDiscTurno = NodoPrfDoc.Where(Function(dtp) dtp.NIF = nif And dtp.PK_Disciplina = turma.PK_Disciplina And dtp.Carga = turma.Carga And dtp.Inicio = turma.Inicio And dtp.Fim = turma.Fim)

                    Dim l = New List(Of EXP_Professor_IGEFE.PTrmSl)
                    ' Distinct classes taught under this assignment; the regular flag is part of
                    ' the key but is not passed to PTrmSl.
                    Dim Referencias = turmasPrfDiscTurno.Select(Function(dtp) New With {Key dtp.PK_Turma, Key dtp.FK_NivelEnsino, Key dtp.PK_Curso, Key dtp.FK_Ano, Key dtp.regular, Key dtp.recorrente, Key dtp.profissional, Key dtp.efa}).Distinct
                    For Each t1 In Referencias

                        ' A negative result marks a year that cannot be mapped, which the next
                        ' lines turn into 0 rather than exporting a negative year.
                        Dim anoExp = SharedFunctions.RetificaAnoParaExportacao(t1.FK_Ano)
                        If (anoExp < 0) Then
                            ' 202404 ano desconhecido (escola extinta)
                            anoExp = 0
                        End If
                        ' The CCL code comes from the teaching level alone, while the modality
                        ' code also depends on the profissional, recorrente and efa flags set by
                        ' the source loop in GetDataSource.
                        l.Add(New EXP_Professor_IGEFE.PTrmSl(t1.PK_Turma, SharedFunctions.GetCCL(t1.FK_NivelEnsino), SharedFunctions.GetMod(t1.FK_NivelEnsino, t1.profissional, t1.recorrente, t1.efa), t1.PK_Curso, anoExp))
                    Next

                    ' Start and end dates use the same dd/mm/yyyy zero-padded format as the export
                    ' date; the second argument is always the literal "S".
                    Turmas.Add(New EXP_Professor_IGEFE.PTl(turma.Carga, "S", turma.CodigoMisiDisciplina, turma.Inicio.To_ddmmyyyy_ZeroPadded, turma.Fim.To_ddmmyyyy_ZeroPadded, l, turma.ParametroDisciplinaMISI, turma.FormacaoSecundario))
                Next

                ' criar o Nodo do Professor
                professores.Add(New EXP_Professor_IGEFE.PPrf(nif, Turmas))
            Next

            ' criar o Nodo das Escolas
            Escolas.Add(New EXP_Professor_IGEFE.PEsc(codEscola, professores))
        Next

        ' The school list keeps the order in which codes were first met, so regular-source schools
        ' come before those seen only in the other sources.
        Return New EXP_Professor_IGEFE.JS_Professor(datadeExportacao, SharedVars.Versao, SharedVars.CodUnidadeOrganica, anoLectivoIGEFE, Escolas)
    End Function


    ''' <summary>
    ''' One flattened teacher assignment row, filled by GetDataSource and read only by Generate; the
    ''' boolean flags record which source the row came from.
    ''' </summary>
    Private Class registo
        Public Property codEscola As String
        Public Property NIF As String
        Public Property Carga As Integer
        Public Property Inicio As Date
        Public Property Fim As Date
        Public Property PK_Disciplina As String
        Public Property PK_Turma As String
        Public Property FK_NivelEnsino As Integer
        Public Property FK_Ano As Integer
        Public Property PK_Curso As String
        Public Property regular As Boolean
        Public Property profissional As Boolean
        Public Property recorrente As Boolean
        Public Property efa As Boolean
        Public Property CodigoMisiDisciplina As Integer
        Public Property ParametroDisciplinaMISI As String
        Public Property FormacaoSecundario As String
    End Class

    ''' <summary>
    ''' Concatenates rows from the regular source and, depending on SharedVars.temProfissional and
    ''' SharedVars.temRecorrente, from the profissional and recorrente sources, in that order.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)

        ' Only disciplines marked ExportarParaMISI in the current year are read; the left joins
        ' leave the secondary type null when no correspondence exists, which later reads as "".
        Dim query = "select e.CodigoEscolaMISI, p.NumeroContribuinte, " &
            "oc.CargaHorariaSemanal, op.Inicio, op.Fim, " &
            "d.PK_Disciplina, t.PK_Turma, c.FK_NivelEnsino, t.FK_Ano, c.PK_Curso, " &
            "dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, cTipoSec.Fk_TipoDisciplina, cTipo.Designacao as TipoDisciplinaSecundario " &
            "from " &
            "M_OfertaProfessor op join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
            "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
            "join M_Turma t on FK_Turma = PK_Turma " &
            "join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
            "join C_Curso c on FK_Curso = PK_Curso " &
            "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_Professor p on FK_Professor = PK_Professor " &
            "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.FK_Escola = PK_EscolaAgrupamento " &
            "join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma " &
            "left join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular " &
            "left join C_TipoDisciplinaSecundario cTipo on cTipo.Pk_TipoDisciplina = cTipoSec.Fk_TipoDisciplina " &
            "where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1"

        Dim data As New List(Of registo)

        ' Maps a class primary key to the two parts of its exported class code; the lookups below
        ' use Item and throw if a class is missing from the map.
        Dim agr As Dictionary(Of Integer, Tuple(Of Integer, String)) = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()

        ' 202310 -> MISI ano letivo 2023/2024
        ' The year names are loaded once and searched in memory for each row.
        Dim ListaAnos = New DALIDENT.NomeAnoEscolarCollection().Load().ToList()

        For Each oRecord As DataRow In SQL.Q(BdItem.Regular, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
            Dim r = New registo()
            ' The raw integer key is kept for the map lookup, while r.PK_Turma later holds the
            ' prefixed export code.
            Dim PK_Turma = DataRows.Try(oRecord, "PK_Turma", 0)
            Dim mapTurma = agr.Item(PK_Turma)
            r.codEscola = DataRows.Try(oRecord, "CodigoEscolaMISI")
            r.NIF = DataRows.Try(oRecord, "NumeroContribuinte")
            r.Carga = DataRows.Try(oRecord, "CargaHorariaSemanal", 0)
            r.Inicio = DataRows.Try(oRecord, "Inicio", New Date(1900, 1, 1))
            r.Fim = DataRows.Try(oRecord, "Fim", New Date(1900, 1, 1))
            ' The source prefix is concatenated with the integer key, so the same discipline
            ' number from another source gives a different key.
            r.PK_Disciplina = SharedVars.regularPrefixDisciplina & DataRows.Try(oRecord, "PK_Disciplina", 0)
            r.CodigoMisiDisciplina = DataRows.Try(oRecord, "CodigoMISI", 0)
            r.FK_Ano = DataRows.Try(oRecord, "FK_Ano", 0)
            ' 202310 -> MISI ano letivo 2023/2024
            If SharedVars.AnoLetivo >= 2023 Then
                Dim ano As String = ""
                'Get the nome do ano lectivo
                Dim nomeanoLectivo = (From na As DALIDENT.NomeAnoEscolar In ListaAnos Where na.Pk_NomeAnoEscolar = r.FK_Ano).FirstOrDefault
                If nomeanoLectivo IsNot Nothing Then ano = nomeanoLectivo.Designacao
                ' From 2023 the year name sits between the two map parts; with Item1 "7", year
                ' "10" and Item2 "" the code is prefix & "7-10".
                r.PK_Turma = SharedVars.regularPrefixTurma & mapTurma.Item1 & "-" & ano & mapTurma.Item2
            Else
                ' Before 2023 only the first map part is used, with no year or separator.
                r.PK_Turma = SharedVars.regularPrefixTurma & mapTurma.Item1
            End If
            r.FK_NivelEnsino = DataRows.Try(oRecord, "FK_NivelEnsino", 0)
            r.PK_Curso = SharedVars.regularPrefixCurso & DataRows.Try(oRecord, "PK_Curso", 0)
            r.regular = True
            r.profissional = False
            r.efa = False
            r.recorrente = False
            r.ParametroDisciplinaMISI = DataRows.Try(Of String)(oRecord, "ParametroDisciplinaMISI", "")
            ' Secondary formation is only computed for FK_Ano 14, 15 and 16, from the type
            ' designation and MISI code; every other year gets "".
            r.FormacaoSecundario = If(New Integer() {14, 15, 16}.Contains(r.FK_Ano), SharedFunctions.GetFormacaoSecundario(DataRows.Try(Of String)(oRecord, "TipoDisciplinaSecundario", ""), r.CodigoMisiDisciplina), "")
            data.Add(r)
        Next

        ' profissional
        If SharedVars.temProfissional Then
            ' The map is replaced with the profissional one, so class keys from here on resolve
            ' against that source.
            agr = New SharedFunctions().GetDicionarioDeAgrupacoesProfissional()
            ' Loads the weekly load from CargaHoraria and the MISI code from the discipline
            ' itself. The school join is a left join, so CodigoEscolaMISI can be empty.
            query = "select e.CodigoEscolaMISI, p.NumeroContribuinte, " &
                "oc.CargaHoraria, op.Inicio, op.Fim, " &
                "d.PK_Disciplina, t.PK_Turma, c.FK_NivelEnsino, t.FK_Ano, c.PK_Curso, " &
                "d.Cod_MISI, d.ParametroDisciplinaMISI " &
                "from " &
                "M_ProfessorTurno op join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                "join M_Turma t on FK_Turma = PK_Turma " &
                "join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular " &
                "join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular " &
                "join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
                "join C_Curso c on FK_Curso = PK_Curso " &
                "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_Professor p on FK_Professor = PK_Professor " &
                "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.FK_EscolaAgrupamento = PK_EscolaAgrupamento " &
                "where AnoLectivo = @AnoLetivo and t.ExportarTurmaParaMISI = 1"

            ' Fallback school code: the first Cod_Escola that has a matching MISI school, or 0
            ' when the query returns nothing.
            Dim p_def_escola = DataTables.FirstCell(Of Integer)(SQL.Q(BdItem.Profissional, "select top(1) Cod_Escola from D_Escola " &
                                                                    "join " & SQL.GetBdName(BdItem.MISI) & ".dbo.Escolas_MISI on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam), 0)

            For Each oRecord As DataRow In SQL.Q(BdItem.Profissional, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                Dim r = New registo()
                Dim PK_Turma = DataRows.Try(oRecord, "PK_Turma", 0)
                Dim mapTurma = agr.Item(PK_Turma)
                Dim CodigoEscolaMISI = DataRows.Try(oRecord, "CodigoEscolaMISI")
                ' Rows without their own school code are filed under the fallback school, and so
                ' join that school's PEsc node in Generate.
                r.codEscola = If(String.IsNullOrEmpty(CodigoEscolaMISI), p_def_escola.ToString(), CodigoEscolaMISI)
                r.NIF = DataRows.Try(oRecord, "NumeroContribuinte")
                r.Carga = DataRows.Try(oRecord, "CargaHoraria", 0)
                r.Inicio = DataRows.Try(oRecord, "Inicio", New Date(1900, 1, 1))
                r.Fim = DataRows.Try(oRecord, "Fim", New Date(1900, 1, 1))
                r.PK_Disciplina = SharedVars.profissionalPrefixDisciplina & DataRows.Try(oRecord, "PK_Disciplina", 0)
                r.CodigoMisiDisciplina = DataRows.Try(Of Integer)(oRecord, "Cod_MISI", 0)
                r.FK_Ano = DataRows.Try(oRecord, "FK_Ano", 0)
                ' 202310 -> MISI ano letivo 2023/2024
                If SharedVars.AnoLetivo >= 2023 Then
                    Dim ano = ""
                    ' FK_Ano values 14, 15 and 16 map to "10", "11" and "12"; any other year
                    ' leaves ano empty, giving prefix & Item1 & "-" & Item2.
                    If r.FK_Ano = 14 Then
                        ano = "10"
                    End If
                    If r.FK_Ano = 15 Then
                        ano = "11"
                    End If
                    If r.FK_Ano = 16 Then
                        ano = "12"
                    End If
                    r.PK_Turma = SharedVars.profissionalPrefixTurma & mapTurma.Item1 & "-" & ano & mapTurma.Item2
                Else
                    r.PK_Turma = SharedVars.profissionalPrefixTurma & mapTurma.Item1
                End If
                r.FK_NivelEnsino = DataRows.Try(oRecord, "FK_NivelEnsino", 0)
                r.PK_Curso = SharedVars.profissionalPrefixCurso & DataRows.Try(oRecord, "PK_Curso", 0)
                r.regular = False
                r.profissional = True
                r.efa = False
                r.recorrente = False
                r.ParametroDisciplinaMISI = DataRows.Try(Of String)(oRecord, "ParametroDisciplinaMISI", "")
                ' This source never fills secondary formation, so its PTl nodes always carry "".
                r.FormacaoSecundario = ""
                data.Add(r)
            Next
        End If

        If SharedVars.temRecorrente Then
            ' This query selects no school column, so every row from this source is assigned the
            ' single code read below.
            agr = New SharedFunctions().GetDicionarioDeAgrupacoesRecorrente()
            query = "select  p.NumeroContribuinte, " &
                "oc.CargaHoraria, op.Inicio, op.Fim, " &
                "d.PK_Disciplina, t.PK_Turma, c.FK_NivelEnsino, t.FK_Ano, c.PK_Curso, " &
                "d.Cod_MISI, d.ParametroDisciplinaMISI " &
                "from " &
                "M_ProfessorTurno op join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                "join M_Turma t on FK_Turma = PK_Turma " &
                "join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular " &
                "join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
                "join C_Curso c on FK_Curso = PK_Curso " &
                "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_Professor p on FK_Professor = PK_Professor " &
                "where AnoLectivo = @AnoLetivo and t.ExportarMISI = 1"

            ' The first CodigoEscola in D_Escola, or "0" when the table is empty.
            Dim codigoEscola = DataTables.FirstCell(Of Integer)(SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam), 0).ToString()

            For Each oRecord As DataRow In SQL.Q(BdItem.Recorrente, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).Rows
                Dim r = New registo()
                Dim PK_Turma = DataRows.Try(oRecord, "PK_Turma", 0)
                Dim mapTurma = agr.Item(PK_Turma)
                r.codEscola = codigoEscola
                r.NIF = DataRows.Try(oRecord, "NumeroContribuinte")
                r.Carga = DataRows.Try(oRecord, "CargaHoraria", 0)
                r.Inicio = DataRows.Try(oRecord, "Inicio", New Date(1900, 1, 1))
                r.Fim = DataRows.Try(oRecord, "Fim", New Date(1900, 1, 1))
                r.PK_Disciplina = SharedVars.recorrentePrefixDisciplina & DataRows.Try(oRecord, "PK_Disciplina", 0)
                r.CodigoMisiDisciplina = DataRows.Try(oRecord, "Cod_MISI", 0)
                r.FK_Ano = DataRows.Try(oRecord, "FK_Ano", 0)
                ' 202310 -> MISI ano letivo 2023/2024
                If SharedVars.AnoLetivo >= 2023 Then
                    Dim ano = ""
                    ' Same year mapping as the profissional loop: 14, 15 and 16 become "10", "11"
                    ' and "12", and anything else gives "".
                    If r.FK_Ano = 14 Then
                        ano = "10"
                    End If
                    If r.FK_Ano = 15 Then
                        ano = "11"
                    End If
                    If r.FK_Ano = 16 Then
                        ano = "12"
                    End If
                    r.PK_Turma = SharedVars.recorrentePrefixTurma & mapTurma.Item1 & "-" & ano & mapTurma.Item2
                Else
                    r.PK_Turma = SharedVars.recorrentePrefixTurma & mapTurma.Item1
                End If

                r.FK_NivelEnsino = DataRows.Try(oRecord, "FK_NivelEnsino", 0)
                r.PK_Curso = SharedVars.recorrentePrefixCurso & DataRows.Try(oRecord, "PK_Curso", 0)
                r.regular = False
                r.profissional = False
                r.efa = False
                r.recorrente = True
                r.ParametroDisciplinaMISI = DataRows.Try(Of String)(oRecord, "ParametroDisciplinaMISI", "")
                r.FormacaoSecundario = ""
                data.Add(r)
            Next
        End If

        ' Rows are returned in source order: regular, then profissional, then recorrente.
        ' Generate's first-seen grouping depends on that order.
        Return data
    End Function

End Class
