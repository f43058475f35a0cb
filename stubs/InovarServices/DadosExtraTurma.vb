' Stand-in for InovarServices' class extra data: each class keeps typed entries (settings stored as
' JSON under a key), here in the D_DadosExtraTurma table of its application's database.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Public Interface IDadosExtraTurmaService
        ''' <summary>The entries a class can hold; each is stored under the name of its type.</summary>
        Enum Key
            ConfigTurmaSumario = 9
            ConfigTurmaAvaliacao = 10
            ConfigTurmaAvaliacaoSemestres = 11
        End Enum

        Function Exists(idTurma As Integer, key As Key) As Boolean
        Function [Get](Of T)(idTurma As Integer) As T
        Function GetMany(Of T)(ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, T)
    End Interface

    Public Class DadosExtraTurmaService
        Implements IDadosExtraTurmaService

        Private Const Leitura As String = "select Valor from D_DadosExtraTurma where FK_Turma = @idTurma and Chave = @chave"
        Private ReadOnly bd As BdItem = BdItem.Regular

        Public Sub New()
        End Sub

        Public Sub New(bd As BdItem)
            Me.bd = bd
        End Sub

        Public Function Exists(idTurma As Integer, key As IDadosExtraTurmaService.Key) As Boolean Implements IDadosExtraTurmaService.Exists
            Return SQL.Q(bd, Leitura, SQL.Parameter("idTurma", idTurma), SQL.Parameter("chave", CInt(key))).Rows.Count > 0
        End Function

        Public Function [Get](Of T)(idTurma As Integer) As T Implements IDadosExtraTurmaService.Get
            Dim key = [Enum].Parse(Of IDadosExtraTurmaService.Key)(GetType(T).Name)
            Dim json = SQL.Q(bd, Leitura, SQL.Parameter("idTurma", idTurma), SQL.Parameter("chave", CInt(key))).FirstCell("")
            Return If(json = "", Nothing, ServiceStack.Text.JsonSerializer.DeserializeFromString(Of T)(json))
        End Function

        ''' <summary>The entry of type T of each of the classes that has one, by class id.</summary>
        Public Function GetMany(Of T)(ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, T) Implements IDadosExtraTurmaService.GetMany
            Dim key = [Enum].Parse(Of IDadosExtraTurmaService.Key)(GetType(T).Name)
            Dim dt = SQL.Q(bd, "select FK_Turma, Valor from D_DadosExtraTurma where Chave = @chave and FK_Turma = any(@ids)",
                           SQL.Parameter("chave", CInt(key)), SQL.Parameter("ids", ids.Distinct().ToArray()))
            Return dt.Rows.Cast(Of DataRow)().ToDictionary(Function(r) r.Try("FK_Turma", 0), Function(r) ServiceStack.Text.JsonSerializer.DeserializeFromString(Of T)(r.Try("Valor")))
        End Function
    End Class

    Public Class DadosExtraTurmaFactory
        ''' <summary>The extra data service of an application: professional classes live in the professional database.</summary>
        Public Shared Function GetService(app As AppItem) As IDadosExtraTurmaService
            Return New DadosExtraTurmaService(If(app = AppItem.Profissional, BdItem.Profissional, BdItem.Regular))
        End Function
    End Class

End Namespace
