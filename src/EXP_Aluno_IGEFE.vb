' Builds the IGEFE export data from three lookup caches and a façade. The cache classes load their
' tables once when constructed and then answer lookups from dictionaries, using fixed defaults
' when an id is missing. Exportacao_v2's constructor writes all export parameters into the shared
' SharedVars state and loads the school years and grouped classes. Its Get methods then create a
' new generator object for each call and return either the typed result or its ServiceStack JSON
' text.
Imports InovarDal.IdentOrmModel
Imports InovarServices.EnsinoBasico
Imports InovarServices
Imports InovarMais.Core.Extensions.Collections
Imports ServiceStack.Text

Public Class LookupCodigoTurmaME_v2

    ''' <summary>
    ''' Keys have the form "idTurma#appItem", so the same class id under different apps keeps
    ''' separate codes. A repeated key keeps the last code returned.
    ''' </summary>
    Private _hash As New Dictionary(Of String, String)

    Public Sub New(idsTurmaPorApp As List(Of Tuple(Of Int32, InovarMais.Core.Shared.AppItem)))

        ' Ids are grouped by app so that GetCodigosDGEstE runs once per app. For example, ids 5
        ' and 7 in one app and id 9 in another need two queries.
        For Each g In idsTurmaPorApp.GroupBy(Function(x) x.Item2)
            Dim listaIds = g.[Select](Function(x) x.Item1).ToList()
            Dim lista = InovarDal.DataAcessFactorys.TurmasIgefeFactory.GetCodigosDGEstE(listaIds, g.Key)
            For Each item In lista
                _hash(GetKey(item.IdTurma, g.Key)) = item.Codigo
            Next
        Next
    End Sub

    Private Function GetKey(idTurma As Int32, appItem As InovarMais.Core.Shared.AppItem) As String
        Return idTurma & "#" & appItem
    End Function

    Public Function GetCodigoTurmaME(idTurma As Int32, appItem As InovarMais.Core.Shared.AppItem) As String
        ' A class with no loaded code falls back to Nothing rather than throwing.
        Return _hash.Try(GetKey(idTurma, appItem), Nothing)
    End Function

End Class


Public Class LookupCodigoPostal_v2

    Private _hash As Dictionary(Of Int32, InovarDal.DALMISI.T_Codigos_Postai)

    Public Sub New(idsCP As List(Of Int32))
        _hash = UtilService.HashCodigoPostal(idsCP)
    End Sub

    Public Function GetCodigoPostal(idCP As Int32) As Tuple(Of String, String, String)

        Dim cp As InovarDal.DALMISI.T_Codigos_Postai = Nothing

        ' An unknown postal id yields the zero-filled placeholder ("0000", "000", "").
        If Not _hash.TryGetValue(idCP, cp) Then
            Return Tuple.Create("0000", "000", "")
        Else
            ' Null fields become empty strings, then get left-padded with zeros. For example,
            ' Codigo "123" becomes "0123" and CP3 "5" becomes "005". Values already long enough
            ' are left unchanged.
            Return Tuple.Create((If(cp.Codigo, "")).PadLeft(4, "0"c), (If(cp.CP3, "")).PadLeft(3, "0"c), If(cp.Localidade, ""))
        End If
    End Function

End Class

Public Class LookupNacionalidade_v2

    Private _hash As Dictionary(Of Int32, String)

    Public Sub New()
        _hash = LoaderHelpers.GetNacionalidades().ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.Trim())

        ' Dropping id 0 makes it resolve to the "PT" default below, like any unmapped id. Remove
        ' simply returns False when the key is absent.
        Call _hash.Remove(0)
    End Sub

    Public Function GetNacionalidade(id As Int32) As String
        Return _hash.Try(id, "PT")
    End Function

End Class

Public Class Exportacao_v2


    ''' <summary>
    ''' Every argument goes into SharedVars, so a later Exportacao_v2 overwrites the values set by
    ''' an earlier one.
    ''' </summary>
    Public Sub New(anoLetivo As Int32, codUnidadeOrganica As String, dataExportacao As DateTime, versao As String, temProfissional As Boolean, temRecorrente As Boolean, temEFA As Boolean, software As String, fim1P As Date, fim2P As Date, fim3P As Date, usaSemestres As Boolean, listaMomentos As List(Of OrganizacaoPeriodo), nifEscola As String)
        SharedVars.AnoLetivo = anoLetivo
        SharedVars.CodUnidadeOrganica = codUnidadeOrganica
        SharedVars.DataExportacao = dataExportacao
        SharedVars.Versao = versao
        SharedVars.temProfissional = temProfissional
        SharedVars.temRecorrente = temRecorrente
        SharedVars.temEFA = temEFA
        SharedVars.Software = software
        SharedVars.semestres = usaSemestres
        SharedVars.dataFim1P = fim1P
        SharedVars.dataFim2P = fim2P
        SharedVars.dataFim3P = fim3P
        SharedVars.momentosAvaliacao = listaMomentos
        SharedVars.NIFUnidadeOrganica = nifEscola

        'Carrega as variáveis partilhadas com os anos escolares
        SharedVars.AnosEscolares = SharedFunctions.GetAnosEscolaresAsDictionary()

        'Carrega as variáveis partilhada com as turmas agrupadas/rodízio
        SharedVars.TurmasAgrupadasRegular = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()
        ' The profissional grouping is loaded only when that flag is set. Otherwise SharedVars
        ' keeps whatever value it already had.
        If temProfissional Then
            SharedVars.TurmasAgrupadasProfissional = New SharedFunctions().GetDicionarioDeAgrupacoesProfissional()
        End If
    End Sub


#Region "Alunos e Matrícula"
    ''' <summary>
    ''' A single Generate call produces both results. GetAluno and GetMatricula each run a full
    ''' generation and discard the other half, so callers needing both should use this method.
    ''' </summary>
    Public Function GetAlunoEMatriculas() As Tuple(Of EXP_Aluno_IGEFE.JS_Aluno_v2, EXP_Aluno_IGEFE.JS_Matricula_v2)
        Return New ExpAluno_v2().Generate()
    End Function

    Public Function GetAluno() As EXP_Aluno_IGEFE.JS_Aluno_v2
        Return New ExpAluno_v2().Generate().Item1
    End Function
    Public Function GetAluno_JSON() As String
        ' ToJson comes from ServiceStack.Text and serializes the object returned by the generator.
        Return GetAluno().ToJson()
    End Function

    Public Function GetMatricula() As EXP_Aluno_IGEFE.JS_Matricula_v2
        Return New ExpAluno_v2().Generate().Item2
    End Function
    Public Function GetMatricula_JSON() As String
        Return GetMatricula().ToJson()
    End Function
#End Region

#Region "Sumários"
    ''' <summary>
    ''' The date is passed unchanged to the sumários generator, and each call builds a new
    ''' generator.
    ''' </summary>
    Public Function GetSumarios(d As DateTime) As EXP_Aluno_IGEFE.JS_Aulas_v2
        Return New ExpSumarios_v2().Generate(d)
    End Function

    Public Function GetSumarios_JSON(d As DateTime) As String
        Return GetSumarios(d).ToJson()
    End Function
#End Region

#Region "Calendário"
    Public Function GetCalendario() As EXP_Aluno_IGEFE.JS_Calendario
        Return New ExpCanlendarioEscolar_v2().Generate()
    End Function

    Public Function GetCalendario_JSON() As String
        Return GetCalendario().ToJson()
    End Function
#End Region


    ''' <summary>
    ''' Like the other exports, this creates a new generator on each call and caches nothing between
    ''' calls.
    ''' </summary>
    Public Function GetInstrumentos() As EXP_Aluno_IGEFE.JS_Instrumento
        Return New ExpInstrumentos_v2().Generate()
    End Function
    Public Function GetInstrumentos_JSON() As String
        Return GetInstrumentos().ToJson()
    End Function

End Class
