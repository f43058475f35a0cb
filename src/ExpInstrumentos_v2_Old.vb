' Builds a JS_Instrumento tree of assessment instruments. GetDataSource gathers flat registo rows
' from up to three queries. Generate nests them by school, then by class, then by discipline
' payload and teacher number, and turns each instrument description into a short code through
' GetTipoInstrumento. Classes and schools left with no exportable discipline are dropped, so only
' non-empty branches reach the result. The code reads SharedVars (AnoLetivo, temProfissional,
' prefixes, export metadata) throughout, so those must be set before Generate runs.
Imports ExportacaoIGEFE.EXP_Aluno_IGEFE
Imports IgefeLIB.Models
Imports InovarDal
Imports InovarDal.DALIDENT
Imports InovarDal.DataAcessFactorys
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports ServiceStack.Text
Public Class ExpInstrumentos_v2_Old

    Public Function Generate() As JS_Instrumento

        Dim registos = GetDataSource()
        Dim infoTurmasRegulares = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()
        ' The professional lookup stays empty unless temProfissional is set, which matches
        ' GetDataSource querying the professional database only in that case.
        Dim infoTurmasProfissionais = New Dictionary(Of Integer, Tuple(Of Integer, String))

        If SharedVars.temProfissional Then
            infoTurmasProfissionais = New SharedFunctions().GetDicionarioDeAgrupacoesProfissional()
        End If
        Dim niveis = New DALIDENT.NomeAnoEscolarCollection().Load().ToList()

        Dim _pesc As New List(Of JS_Instrumento.pesc)

        For Each escola In registos.GroupBy(Function(x) x.CodigoEscolaMISI)
            Dim _ptrm As New List(Of JS_Instrumento.ptrm)

            ' Key fields make the anonymous type compare by value, so rows with equal origin,
            ' class and year fall into one group.
            For Each Turma In escola.GroupBy(Function(x) New With {Key x.AplicacaoOrigem, Key x.PK_Turma, Key x.FK_Ano})
                Dim codTurma As String = ""
                Dim CodTurmaEscola = DataAcessFactorys.TurmasIgefeFactory.GetCodigoDGEstE(Turma.Key.PK_Turma, Turma.Key.AplicacaoOrigem)

                If Turma.Key.AplicacaoOrigem = AppItem.Regular Then
                    ' The indexer throws KeyNotFoundException if the class is missing from the
                    ' dictionary.
                    Dim InfoTurma = infoTurmasRegulares(Turma.Key.PK_Turma)
                    Dim ano = niveis.FirstOrDefault(Function(x) x.Pk_NomeAnoEscolar = Turma.Key.FK_Ano)
                    Dim anoTurma = ""
                    If ano IsNot Nothing Then
                        anoTurma = ano.Designacao
                    End If

                    ' With Item1 = 5, a year Designacao of "7" and Item2 = "A", the code is the
                    ' regular prefix followed by "5-7A". If no year matches, it becomes prefix +
                    ' "5-A".
                    codTurma = $"{SharedVars.regularPrefixTurma}{InfoTurma.Item1}-{anoTurma}{InfoTurma.Item2}"
                Else
                    Dim infoTurma = infoTurmasProfissionais(Turma.Key.PK_Turma)
                    Dim anoTurma = ""
                    ' Only FK_Ano 14, 15 and 16 map to "10", "11" and "12". Any other value leaves
                    ' the year empty, giving prefix + Item1 + "-" + Item2.
                    If Turma.Key.FK_Ano = 14 Then
                        anoTurma = "10"
                    End If
                    If Turma.Key.FK_Ano = 15 Then
                        anoTurma = "11"
                    End If
                    If Turma.Key.FK_Ano = 16 Then
                        anoTurma = "12"
                    End If
                    codTurma = $"{SharedVars.profissionalPrefixTurma}{infoTurma.Item1}-{anoTurma}{infoTurma.Item2}"
                End If
                Dim _pdscpl As New List(Of JS_Instrumento.pdscpl)
                ' Each distinct pair of discipline JSON and teacher number becomes its own pdscpl,
                ' so one discipline taught by two teachers yields two entries.
                For Each grupoDisciplina In Turma.GroupBy(Function(x) New With {Key x.Igefe, Key x.NumeroContribuinte})
                    ' Null, empty or "{}" payloads are skipped, and their instruments are not
                    ' exported.
                    If Not String.IsNullOrEmpty(grupoDisciplina.Key.Igefe) AndAlso grupoDisciplina.Key.Igefe <> "{}" Then
                        ' Only cod_disciplina is read from the deserialized payload.
                        Dim dis As Disciplina = grupoDisciplina.Key.Igefe.FromJson(Of Disciplina)()
                        Dim _pinstr As New List(Of JS_Instrumento.pinstr)

                        For Each instrument In grupoDisciplina
                            ' Descriptions that match no known option give an empty type, but the
                            ' instrument is still added.
                            Dim tipoInstrumento = GetTipoInstrumento(instrument.Instrumento)
                            _pinstr.Add(New JS_Instrumento.pinstr(tipoInstrumento, instrument.Instrumento, instrument.Data.To_ddmmyyyy_ZeroPadded))
                        Next
                        ' CInt throws InvalidCastException if NumeroContribuinte holds non-numeric
                        ' text.
                        _pdscpl.Add(New JS_Instrumento.pdscpl(dis.cod_disciplina, CInt(grupoDisciplina.Key.NumeroContribuinte), _pinstr))
                    End If
                Next
                If _pdscpl.Any() Then
                    _ptrm.Add(New JS_Instrumento.ptrm(codTurma, CodTurmaEscola, _pdscpl))
                End If
            Next
            If _ptrm.Any() Then
                _pesc.Add(New JS_Instrumento.pesc(escola.Key, _ptrm))
            End If
        Next
        ' For AnoLetivo = 2023 this yields "23" + "24" = "2324". Substring(2, 2) needs the year's
        ' text to have at least four characters.
        Dim codigoAnoLetivo = SharedVars.AnoLetivo.ToString().Substring(2, 2) + (SharedVars.AnoLetivo + 1).ToString().Substring(2, 2)
        Return New JS_Instrumento(SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded(), SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, codigoAnoLetivo, _pesc)

    End Function
    ''' <summary>
    ''' Both sides are lowercased and stripped of accents, so "QUESTIONARIO" and "Questionário" both
    ''' give "QST". Matching is on the whole string, so "Teste 1" returns "". A Nothing description
    ''' throws at ToLower.
    ''' </summary>
    Private Function GetTipoInstrumento(descricao As String) As String
        Dim descricaoNormalizada = descricao.ToLower.StripAccents()

        Dim opcaoTeste = "Teste".ToLower.StripAccents()
        Dim opcaoExame = "Exame".ToLower.StripAccents()
        Dim opcaoTrabalho = "Trabalho".ToLower.StripAccents()
        Dim opcaoProjetoInd = "projeto individual".ToLower.StripAccents()
        Dim opcaoProjetoGrupo = "projeto em grupo".ToLower.StripAccents()
        Dim opcaoApresentacao = "Apresentação oral".ToLower.StripAccents()
        Dim opcaoFicha = "Ficha de trabalho".ToLower.StripAccents()
        Dim opcaoQuestionário = "Questionário".ToLower.StripAccents()
        Dim opcaoPortefolio = "Portefólio".ToLower.StripAccents()
        Dim opcaoQuestaoAula = "Questão de aula".ToLower.StripAccents()
        Dim opcaoRelatório = "Relatório".ToLower.StripAccents()
        ' Teste and Exame share "TES"; Trabalho and both project options share "TRA". Each
        ' remaining option has its own code.
        If descricaoNormalizada.IsIn(opcaoTeste, opcaoExame) Then
            Return "TES"
        End If
        If descricaoNormalizada.IsIn(opcaoTrabalho, opcaoProjetoInd, opcaoProjetoGrupo) Then
            Return "TRA"
        End If
        If descricaoNormalizada = opcaoApresentacao Then
            Return "APR"
        End If
        If descricaoNormalizada = opcaoFicha Then
            Return "FIC"
        End If
        If descricaoNormalizada = opcaoQuestionário Then
            Return "QST"
        End If
        If descricaoNormalizada = opcaoPortefolio Then
            Return "PRT"
        End If
        If descricaoNormalizada = opcaoQuestaoAula Then
            Return "QAL"
        End If
        If descricaoNormalizada = opcaoRelatório Then
            Return "REL"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Concatenates up to three result sets, each filtered by the AnoLetivo parameter and
    ''' ExportarParaMISI = 1. Database names are interpolated into the text, while the year is
    ''' passed as a parameter. Columns are aliased to registo's property names for ToTypedList.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)
        ' Instruments come from the V2 criteria tables, with AplicacaoOrigem fixed at 2.
        ' Class-discipline rows match when fk_nivel equals the class year or is null/0. isnull
        ' makes a missing discipline type on both sides compare equal as 0.
        Dim result = SQL.Q(BdItem.Regular, $"select distinct CodigoEscolaMISI, PK_Turma, FK_Ano, dtmisi.Igefe, p.NumeroContribuinte, Data, i.Instrumento, 2 AplicacaoOrigem
from M_Turma t
join M_OfertaCurricular oc on PK_Turma = oc.FK_Turma
join C_MatrizCurricular mc on oc.FK_MatrizCurricular = mc.PK_MatrizCurricular
join {SQL.GetBdName(BdItem.Ident)}.dbo.D_EscolasAgrupamento e On t.fk_escola= PK_EscolaAgrupamento 

Left Join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular 

join D_DisciplinaTurmaMISI dtmisi on 
	PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and 
	PK_Turma = dtmisi.FK_Turma and 
	dtmisi.AppItem = 2 and (dtmisi.fk_nivel = t.FK_Ano or isnull(dtmisi.fk_nivel, 0) = 0)

join {SQL.GetBdName(BdItem.Ident)}.dbo.D_CriteriosAvalV2Avaliacao c on 
	PK_Turma = c.IdTurma and 
	FK_Disciplina = IdDisciplina and 
	FK_GrupoOpcaoDisciplinar = IdGrupo and 
	isnull(cTipoSec.Fk_TipoDisciplina, 0) = isnull(IdTipo, 0)
join {SQL.GetBdName(BdItem.Ident)}.dbo.D_CriteriosAvalV2Instrumentos i on c.IdInstrumento = i.Id
join {SQL.GetBdName(BdItem.Ident)}.dbo.D_Professor p on c.IdProfessor = PK_Professor

where T.AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registo)()

        ' Same joins as above, but the description and origin come straight from p_professorteste,
        ' limited to origin 2.
        result.AddRange(SQL.Q(BdItem.Regular, $"select distinct CodigoEscolaMISI, PK_Turma, t.FK_Ano, dtmisi.Igefe, p.NumeroContribuinte, Data, c.DescricaoInstrumento Instrumento, c.AplicacaoOrigem
from M_Turma t
join M_OfertaCurricular oc on PK_Turma = oc.FK_Turma
join C_MatrizCurricular mc on oc.FK_MatrizCurricular = mc.PK_MatrizCurricular
join {SQL.GetBdName(BdItem.Ident)}.dbo.D_EscolasAgrupamento e On t.fk_escola= PK_EscolaAgrupamento 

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

join {SQL.GetBdName(BdItem.Ident)}.dbo.D_Professor p on c.FK_Professor = PK_Professor

where T.AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registo)())

        If SharedVars.temProfissional Then
            ' Runs against the professional database and reaches the regular database's tables by
            ' qualified name. The matrix is found through C_DistribuicaoCurricular, AppItem and
            ' origin are 1, and a null group option on both sides counts as equal.
            result.AddRange(SQL.Q(BdItem.Profissional, $"select distinct CodigoEscolaMISI, PK_Turma, t.FK_Ano, dtmisi.Igefe, p.NumeroContribuinte, Data, c.DescricaoInstrumento Instrumento, c.AplicacaoOrigem
from M_Turma t
join M_OfertaCurricular oc on PK_Turma = oc.FK_Turma
join C_DistribuicaoCurricular dc on oc.FK_DistribuicaoCurricular = dc.PK_DistribuicaoCurricular
join C_MatrizCurricular mc on dc.FK_MatrizCurricular = mc.PK_MatrizCurricular
join {SQL.GetBdName(BdItem.Ident)}.dbo.D_EscolasAgrupamento e On t.FK_EscolaAgrupamento = PK_EscolaAgrupamento 

join {SQL.GetBdName(BdItem.Regular)}.dbo.D_DisciplinaTurmaMISI dtmisi on 
	PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and 
	PK_Turma = dtmisi.FK_Turma and 
	dtmisi.AppItem = 1 

join {SQL.GetBdName(BdItem.Regular)}.dbo.p_professorteste c on 
	PK_Turma = c.FK_Turma and 
	mc.FK_Disciplina = c.FK_Disciplina and 
	isnull(mc.FK_GrupoOpcaoDisciplinar, 0) = isnull(c.FK_GrupoOpcaoDisciplinar, 0) and 
	c.AplicacaoOrigem = 1

join {SQL.GetBdName(BdItem.Ident)}.dbo.D_Professor p on c.FK_Professor = PK_Professor

where T.AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1 ", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registo)())
        End If

        ' DISTINCT applies within each query only, so identical rows from different queries can
        ' both appear here and later produce repeated instruments.
        Return result
    End Function

    ''' <summary>
    ''' One flat row per instrument occurrence. Generate's grouping and the JS_Instrumento
    ''' constructors rebuild the hierarchy from it.
    ''' </summary>
    Public Class registo
        Property CodigoEscolaMISI As String
        Property PK_Turma As Integer
        Property FK_Ano As Integer
        Property Igefe As String
        Property NumeroContribuinte As String
        Property Data As Date
        Property Instrumento As String
        Property AplicacaoOrigem As Integer
    End Class
End Class
