' Holds process-wide mutable state for the export: the school year, flags for which teaching
' branches exist, period end dates, lookup dictionaries and the fixed prefixes used to build
' identifiers. Only the dictionaries and prefix strings start with values, so callers must fill
' the remaining fields before SharedFunctions reads them.
Imports InovarDal


Public Class SharedVars

    Public Shared DataExportacao As Date
    Public Shared Versao As String
    Public Shared Software As String
    Public Shared CodUnidadeOrganica As String
    Public Shared NIFUnidadeOrganica As String


    Public Shared AnoLetivo As Integer

    Public Shared temProfissional As Boolean
    Public Shared temRecorrente As Boolean
    Public Shared temEFA As Boolean
    Public Shared semestres As Boolean

    Public Shared dataFim1P, dataFim2P, dataFim3P As Date
    Public Shared momentosAvaliacao As List(Of InovarDal.IdentOrmModel.OrganizacaoPeriodo)

    'exportacao regular

    Public Shared TurmasAgrupadasRegular As New Dictionary(Of Integer, Tuple(Of Integer, String))
    ''' <summary>
    ''' BuildCodigoTurma indexes this map and the regular one directly, so a class id missing from
    ''' either throws.
    ''' </summary>
    Public Shared TurmasAgrupadasProfissional As New Dictionary(Of Integer, Tuple(Of Integer, String))
    Public Shared AnosEscolares As New Dictionary(Of Integer, DALIDENT.NomeAnoEscolar)

    Public Shared regularPrefixTurma As String = "REG_"
    Public Shared profissionalPrefixTurma As String = "PRO_"
    Public Shared recorrentePrefixTurma As String = "REC_"
    Public Shared efaPrefixTurma As String = "EFA_"
    Public Shared regularPrefixCurso As String = "REG_CURSO_"
    Public Shared profissionalPrefixCurso As String = "PRO_CURSO_"
    Public Shared recorrentePrefixCurso As String = "REC_CURSO_"
    Public Shared efaPrefixCurso As String = "EFA_CURSO_"
    Public Shared regularPrefixDisciplina As String = "REG_DISCIPLINA_"
    Public Shared profissionalPrefixDisciplina As String = "PRO_DISCIPLINA_"
    Public Shared recorrentePrefixDisciplina As String = "REC_DISCIPLINA_"
    Public Shared efaPrefixDisciplina As String = "EFA_DISCIPLINA_"
End Class
