' Stand-in for InovarServices' class extra data: each class keeps typed entries (settings stored as
' JSON under a key), here in the regular database's D_DadosExtraTurma table.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Public Interface IDadosExtraTurmaService
        ''' <summary>The entries a class can hold; each is stored under the name of its type.</summary>
        Enum Key
            ConfigTurmaSumario = 9
        End Enum

        Function Exists(idTurma As Integer, key As Key) As Boolean
        Function [Get](Of T)(idTurma As Integer) As T
    End Interface

    Public Class DadosExtraTurmaService
        Implements IDadosExtraTurmaService

        Private Const Leitura As String = "select Valor from D_DadosExtraTurma where FK_Turma = @idTurma and Chave = @chave"

        Public Function Exists(idTurma As Integer, key As IDadosExtraTurmaService.Key) As Boolean Implements IDadosExtraTurmaService.Exists
            Return SQL.Q(BdItem.Regular, Leitura, SQL.Parameter("idTurma", idTurma), SQL.Parameter("chave", CInt(key))).Rows.Count > 0
        End Function

        Public Function [Get](Of T)(idTurma As Integer) As T Implements IDadosExtraTurmaService.Get
            Dim key = [Enum].Parse(Of IDadosExtraTurmaService.Key)(GetType(T).Name)
            Dim json = SQL.Q(BdItem.Regular, Leitura, SQL.Parameter("idTurma", idTurma), SQL.Parameter("chave", CInt(key))).FirstCell("")
            Return If(json = "", Nothing, ServiceStack.Text.JsonSerializer.DeserializeFromString(Of T)(json))
        End Function
    End Class

End Namespace
