' Builds the evaluation-instrument export (`EXP_Aluno_IGEFE.JS_Instrumento`) for the current
' school year from teacher evaluation records. `GetDataSource` gathers raw rows from two queries
' on the regular database and, when `SharedVars.temProfissional` is set, a third on the
' professional one. `Generate` then swaps school ids for MISI codes, professor ids for tax numbers
' and instrument ids for names, dropping rows that cannot be resolved. It nests the result as
' school > class > discipline/teacher > instrument. The shared `TiposInstrumento` table turns
' normalized instrument descriptions into type codes.
Imports InovarDal
Imports InovarDal.DALIDENT
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports IgefeLIB
Imports IgefeLIB.Models
Imports ServiceStack.Text

Public Class ExpInstrumentos_v2
    ''' <summary>
    ''' Built once for the whole class by `ConstruirTiposInstrumento`. Its keys are lower-cased and
    ''' accent-stripped, so `GetTipoInstrumento` must normalize its input the same way before
    ''' looking it up.
    ''' </summary>
    Private Shared ReadOnly TiposInstrumento As Dictionary(Of String, String) = ConstruirTiposInstrumento()

    Public Function Generate() As EXP_Aluno_IGEFE.JS_Instrumento

        Dim bruto = GetDataSource()

        ' Maps each `FK_Escola` to a record whose `CodigoEscolaMISI` is exported. Rows whose
        ' school is missing here are skipped in the loop below.
        Dim escolas = InovarServices.EnsinoBasico.UtilService.HashEscolaAgrupamento(bruto.Select(Function(x) x.FK_Escola).Distinct.ToList)
        ' Maps professor id to tax number (NIF). This value later becomes the grouping key and is
        ' passed through `CInt`.
        Dim profs = InovarServices.LoaderHelpers.GetHashProfessoresNif(bruto.Select(Function(x) x.FK_Professor).Distinct.ToList)

        ' Precaução, acontece ter instrumento, mas não ter ID do instrumento por causa de uma versão antiga que isso não existia
        Dim Instrumentos As Dictionary(Of Integer, String)
        ' Only the criteria-v2 query selects `IdInstrumento`. Rows from the `p_professorteste`
        ' queries leave it empty and carry the description in `Instrumento` instead.
        Dim resListaInstrumentos = bruto.Where(Function(x) x.IdInstrumento.HasValue).Select(Function(x) x.IdInstrumento.Value).Distinct.ToList
        ' With no ids, the lookup call is skipped and an empty dictionary is used, so every row
        ' keeps its own `Instrumento`.
        If resListaInstrumentos.Any = False Then
            Instrumentos = New Dictionary(Of Integer, String)
        Else
            ' The ids are already distinct, so `ToDictionary` gets no duplicate keys from the
            ' input list.
            Instrumentos = InovarDal.DataAcessFactorys.CriteriosV2Factory.GetInstrumentosByIds(resListaInstrumentos).ToDictionary(
                Function(x) x.Id,
                Function(v) v.Instrumento
                )
        End If

        Dim registos As New List(Of registo)

        For Each reg In bruto

            If Not escolas.ContainsKey(reg.FK_Escola) Then Continue For
            If Not profs.ContainsKey(reg.FK_Professor) Then Continue For

            Dim instr = reg.Instrumento
            If reg.IdInstrumento.HasValue Then
                ' A row whose id has no matching instrument is dropped rather than exported with
                ' an empty name.
                If Not Instrumentos.ContainsKey(reg.IdInstrumento.Value) Then Continue For
                instr = Instrumentos(reg.IdInstrumento.Value)
            End If

            ' The flattened row keeps only resolved values: the MISI school code and the NIF
            ' replace the database ids.
            registos.Add(New registo With {
                         .CodigoEscolaMISI = escolas(reg.FK_Escola).CodigoEscolaMISI,
                         .PK_Turma = reg.PK_Turma,
                         .FK_Ano = reg.FK_Ano,
                         .Igefe = reg.Igefe,
                         .NumeroContribuinte = profs(reg.FK_Professor),
                         .Data = reg.Data,
                         .Instrumento = instr,
                         .AplicacaoOrigem = reg.AplicacaoOrigem
                         })
        Next

        ' Indexed directly by `PK_Turma` further down, so every regular class in the data must be
        ' present or the indexer throws.
        Dim Agr_regular = (New SharedFunctions).GetDicionarioDeAgrupacoesRegular
        ' Stays empty unless professional data is enabled. Origin-1 rows come only from the third
        ' query, which runs under the same flag.
        Dim Agr_profissional As New Dictionary(Of Integer, Tuple(Of Integer, String))
        If SharedVars.temProfissional Then Agr_profissional = (New SharedFunctions).GetDicionarioDeAgrupacoesProfissional

        ' Year designations are only needed for regular classes. Professional years use the
        ' fixed mapping below.
        Dim DictNomeAnoEscolar = InovarServices.EnsinoBasico.UtilService.HashNomeAnoEscolar(registos.Where(Function(x) x.AplicacaoOrigem = AppItem.Regular).Select(Function(x) x.FK_Ano).Distinct.ToList)
        ' Every distinct class/origin pair is handed to the lookup up front so `GetCodigoTurmaME`
        ' can answer for each class group.
        Dim listaTurmaApp = registos.Select(Function(x) Tuple.Create(x.PK_Turma, CType(x.AplicacaoOrigem, AppItem))).Distinct.ToList

        Dim TurmaLookup As New LookupCodigoTurmaME_v2(listaTurmaApp)

        ' Acumular a disciplina Igefe contida no campo "Igefe" das turmas para posteriormente a deserializar apenas uma vez
        Dim IgefeDisciplinasDict As New Dictionary(Of String, Disciplina)

        Dim pescLst As New List(Of EXP_Aluno_IGEFE.JS_Instrumento.pesc)

        ' Three nested `GroupBy` levels mirror the output tree. An inner group that produces
        ' nothing is not added to its parent.
        For Each gx In registos.GroupBy(Function(x) x.CodigoEscolaMISI)

            Dim ptrmLst As New List(Of EXP_Aluno_IGEFE.JS_Instrumento.ptrm)

            ' `Key` fields make the anonymous type compare by value, so rows sharing origin, class
            ' and year fall into one group.
            For Each gy In gx.GroupBy(Function(x) New With {Key x.AplicacaoOrigem, Key x.PK_Turma, Key x.FK_Ano})

                Dim turmaEI = ""
                Dim turmaME = TurmaLookup.GetCodigoTurmaME(gy.Key.PK_Turma, gy.Key.AplicacaoOrigem)

                If gy.Key.AplicacaoOrigem = AppItem.Regular Then
                    Dim atupla = Agr_regular(gy.Key.PK_Turma)
                    Dim anoL = ""
                    Dim notAno As NomeAnoEscolar = Nothing
                    If DictNomeAnoEscolar.TryGetValue(gy.Key.FK_Ano, notAno) Then
                        anoL = notAno.Designacao
                    End If
                    ' For example, if `Item1` is "X", the year designation is "7" and `Item2` is
                    ' "B", the result is the prefix followed by "X-7B". A year missing from the
                    ' dictionary leaves that middle part empty.
                    turmaEI = SharedVars.regularPrefixTurma & atupla.Item1 & "-" & anoL & atupla.Item2

                Else

                    Dim atupla = Agr_profissional(gy.Key.PK_Turma)
                    Dim ano = ""
                    ' Only `FK_Ano` 14, 15 and 16 map to "10", "11" and "12". Any other value
                    ' leaves the year part empty, giving prefix & `Item1` & "-" & `Item2`.
                    If gy.Key.FK_Ano = 14 Then ano = "10"
                    If gy.Key.FK_Ano = 15 Then ano = "11"
                    If gy.Key.FK_Ano = 16 Then ano = "12"

                    turmaEI = SharedVars.profissionalPrefixTurma & atupla.Item1 & "-" & ano & atupla.Item2

                End If

                Dim pdscplLst As New List(Of EXP_Aluno_IGEFE.JS_Instrumento.pdscpl)
                ' One discipline node per distinct `Igefe` JSON and teacher. The same discipline
                ' taught by two teachers yields two nodes.
                For Each gz In gy.GroupBy(Function(x) New With {Key x.Igefe, Key x.NumeroContribuinte})
                    ' Rows with no discipline JSON, or an empty object, are left out entirely.
                    If String.IsNullOrEmpty(gz.Key.Igefe) Then Continue For
                    If gz.Key.Igefe = "{}" Then Continue For

                    Dim aDisc As Disciplina = Nothing
                    ' Parsed disciplines are cached by their raw JSON text, so identical strings
                    ' across all classes are deserialized only once.
                    If Not IgefeDisciplinasDict.TryGetValue(gz.Key.Igefe, aDisc) Then
                        aDisc = gz.Key.Igefe.FromJson(Of Disciplina)
                        IgefeDisciplinasDict(gz.Key.Igefe) = aDisc
                    End If

                    Dim pinstrLst As New List(Of EXP_Aluno_IGEFE.JS_Instrumento.pinstr)

                    For Each item In gz

                        ' Descriptions not in the table get an empty type code, but the instrument
                        ' is still exported with its name and date.
                        Dim tipo As String = GetTipoInstrumento(item.Instrumento)

                        pinstrLst.Add(New EXP_Aluno_IGEFE.JS_Instrumento.pinstr(tipo, item.Instrumento, item.Data.To_ddmmyyyy_ZeroPadded))

                    Next

                    ' `CInt` throws if the NIF text is not numeric.
                    pdscplLst.Add(New EXP_Aluno_IGEFE.JS_Instrumento.pdscpl(aDisc.cod_disciplina, CInt(gz.Key.NumeroContribuinte), pinstrLst))

                Next

                If pdscplLst.Any Then ptrmLst.Add(New EXP_Aluno_IGEFE.JS_Instrumento.ptrm(turmaEI, turmaME, pdscplLst))
            Next

            If ptrmLst.Any Then pescLst.Add(New EXP_Aluno_IGEFE.JS_Instrumento.pesc(gx.Key, ptrmLst))

        Next

        ' For example, `AnoLetivo` 2023 gives "23" & "24" = "2324". `Substring(2, 2)` needs at
        ' least four characters, so the year must be four digits.
        Dim codigoAnoLetivo = SharedVars.AnoLetivo.ToString.Substring(2, 2) & (SharedVars.AnoLetivo + 1).ToString.Substring(2, 2)

        Return New EXP_Aluno_IGEFE.JS_Instrumento(SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, codigoAnoLetivo, pescLst)
    End Function

    ''' <summary>
    ''' Each key is normalized exactly as `GetTipoInstrumento` normalizes its input. Repeating a key
    ''' would simply overwrite the earlier code.
    ''' </summary>
    Private Shared Function ConstruirTiposInstrumento() As Dictionary(Of String, String)
        Dim rv As New Dictionary(Of String, String)

        For Each item In {"Teste", "Exame"}
            rv(item.ToLower.StripAccents) = "TES"
        Next
        For Each item In {"Trabalho", "projeto individual", "projeto em grupo"}
            rv(item.ToLower.StripAccents) = "TRA"
        Next

        rv("Apresentação oral".ToLower.StripAccents) = "APR"
        rv("Ficha de trabalho".ToLower.StripAccents) = "FIC"
        rv("Questionário".ToLower.StripAccents) = "QST"
        rv("Portefólio".ToLower.StripAccents) = "PRT"
        rv("Questão de aula".ToLower.StripAccents) = "QAL"
        rv("Relatório".ToLower.StripAccents) = "REL"

        Return rv

    End Function
    ''' <summary>
    ''' Returns an empty string for `Nothing` or for any description not in the table, so callers
    ''' never receive `Nothing`.
    ''' </summary>
    Private Function GetTipoInstrumento(descricao As String) As String
        If descricao Is Nothing Then Return ""
        Dim AnsiDesc = descricao.ToLower.StripAccents
        Dim rv As String = Nothing
        If TiposInstrumento.TryGetValue(AnsiDesc, rv) Then Return rv
        Return ""
    End Function


    ''' <summary>
    ''' Appends the results of up to three queries in turn. Each query applies `distinct` on its
    ''' own, but rows repeated across queries are not merged.
    ''' </summary>
    Private Function GetDataSource() As List(Of registoBruto)
        Dim DBName = SQL.GetBdName(BdItem.Ident)
        ' Reads criteria-v2 evaluations from the `Ident` database by its qualified name, with
        ' origin fixed at 2. The left join plus the `isnull(..., 0)` comparison lets classes with
        ' no secondary discipline type match evaluations whose type is null. The MISI mapping must
        ' match the class year or have no level at all.
        Dim rv As List(Of registoBruto) = SQL.Q(BdItem.Regular, $"select distinct t.fk_escola FK_Escola, PK_Turma, FK_Ano, dtmisi.Igefe, c.IdProfessor FK_Professor, Data, c.IdInstrumento, 2 AplicacaoOrigem
from M_Turma t
join M_OfertaCurricular oc on PK_Turma = oc.FK_Turma
join C_MatrizCurricular mc on oc.FK_MatrizCurricular = mc.PK_MatrizCurricular

Left Join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular

join D_DisciplinaTurmaMISI dtmisi on
	PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and
	PK_Turma = dtmisi.FK_Turma and
	dtmisi.AppItem = 2 and (dtmisi.fk_nivel = t.FK_Ano or isnull(dtmisi.fk_nivel, 0) = 0)

join {DBName}.dbo.D_CriteriosAvalV2Avaliacao c on
	PK_Turma = c.IdTurma and
	FK_Disciplina = IdDisciplina and
	FK_GrupoOpcaoDisciplinar = IdGrupo and
	isnull(cTipoSec.Fk_TipoDisciplina, 0) = isnull(IdTipo, 0)

where T.AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1",
                                       SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registoBruto)


        ' Same joins as the first query, but the source is `p_professorteste` in the regular
        ' database. It yields a description instead of an id, so these rows are not resolved
        ' through `Instrumentos`.
        rv.AddRange(SQL.Q(BdItem.Regular, "select distinct t.fk_escola FK_Escola, PK_Turma, t.FK_Ano, dtmisi.Igefe, c.FK_Professor, Data, c.DescricaoInstrumento Instrumento, c.AplicacaoOrigem
from M_Turma t
join M_OfertaCurricular oc on PK_Turma = oc.FK_Turma
join C_MatrizCurricular mc on oc.FK_MatrizCurricular = mc.PK_MatrizCurricular

Left Join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular

join D_DisciplinaTurmaMISI dtmisi on
	PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and
	PK_Turma = dtmisi.FK_Turma and
	dtmisi.AppItem = 2 and (dtmisi.fk_nivel = t.FK_Ano or isnull(dtmisi.fk_nivel, 0) = 0)

join p_professorteste c on
	PK_Turma = c.FK_Turma and
	mc.FK_Disciplina = c.FK_Disciplina and
	mc.FK_GrupoOpcaoDisciplinar = c.FK_GrupoOpcaoDisciplinar and
	c.AplicacaoOrigem = 2 and
	isnull(cTipoSec.Fk_TipoDisciplina, 0) = isnull(c.FK_TipoDisciplina, 0)

where T.AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1",
                        SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registoBruto))

        ' Professional classes come from the professional database with origin 1. The school
        ' comes from FK_EscolaAgrupamento.
        If SharedVars.temProfissional Then
            ' Runs only for professional data. The matrix is reached through
            ' `C_DistribuicaoCurricular`, and the MISI mapping and evaluations are read from the
            ' regular database with origin 1. Unlike the regular queries, there is no level
            ' filter, and the group option matches when both sides are null.
            rv.AddRange(SQL.Q(BdItem.Profissional,
                              $"select distinct t.FK_EscolaAgrupamento FK_Escola, PK_Turma, t.FK_Ano, dtmisi.Igefe, c.FK_Professor, Data, c.DescricaoInstrumento Instrumento, c.AplicacaoOrigem
from M_Turma t
join M_OfertaCurricular oc on PK_Turma = oc.FK_Turma
join C_DistribuicaoCurricular dc on oc.FK_DistribuicaoCurricular = dc.PK_DistribuicaoCurricular
join C_MatrizCurricular mc on dc.FK_MatrizCurricular = mc.PK_MatrizCurricular

join {SQL.GetBdName(BdItem.Regular)}.dbo.D_DisciplinaTurmaMISI dtmisi on
	PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and
	PK_Turma = dtmisi.FK_Turma and
	dtmisi.AppItem = 1

join {SQL.GetBdName(BdItem.Regular)}.dbo.p_professorteste c on
	PK_Turma = c.FK_Turma and
	mc.FK_Disciplina = c.FK_Disciplina and
	isnull(mc.FK_GrupoOpcaoDisciplinar, 0) = isnull(c.FK_GrupoOpcaoDisciplinar, 0) and
	c.AplicacaoOrigem = 1

where T.AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1 ",
                              SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registoBruto))
        End If

        Return rv

    End Function

    ''' <summary>
    ''' One resolved evaluation row: the MISI school code and teacher NIF as text, plus the final
    ''' instrument name.
    ''' </summary>
    Public Class registo
        Public Property CodigoEscolaMISI As String
        Public Property PK_Turma As Integer
        Public Property FK_Ano As Integer
        Public Property Igefe As String
        Public Property NumeroContribuinte As String
        Public Property Data As Date
        Public Property Instrumento As String
        Public Property AplicacaoOrigem As Integer
    End Class

    ''' <summary>
    ''' Raw query row. Its property names match the column aliases so `ToTypedList` can fill them,
    ''' and `IdInstrumento` is nullable because only one query supplies it.
    ''' </summary>
    Private Class registoBruto
        Public Property FK_Escola As Integer
        Public Property PK_Turma As Integer
        Public Property FK_Ano As Integer
        Public Property Igefe As String
        Public Property FK_Professor As Integer
        Public Property Data As Date
        Public Property Instrumento As String
        Public Property IdInstrumento As Integer?
        Public Property AplicacaoOrigem As Integer
    End Class

End Class
