' Stand-in for IgefeLIB.Services.AlunosManager, the client that sends the export files to the IGEFE
' web service: each file's JSON is posted to the service's path for it. The setting IGEFE_URL
' points it at this machine (the service stand-in, stubs/IgefeService); unset, the service's own
' URL stays.
Imports System.Net.Http
Imports System.Text
Imports IgefeLIB.Models

Namespace IgefeLIB.Services

    Public Class AlunosManager
        Private Shared ReadOnly cliente As New HttpClient With {.Timeout = TimeSpan.FromMinutes(20)}

        ''' <summary>Posts json to the service's path: whether the service accepted it, and its reply text.</summary>
        Private Shared Function Enviar(caminho As String, json As String) As (aceite As Boolean, resposta As String)
            Dim url = If(Environment.GetEnvironmentVariable("IGEFE_URL"), "https://ws.igefe.mec.pt/").TrimEnd("/"c) & "/" & caminho
            Using r = cliente.PostAsync(url, New StringContent(json, Encoding.UTF8, "application/json")).Result
                Return (r.IsSuccessStatusCode, r.Content.ReadAsStringAsync().Result)
            End Using
        End Function

        ' The first files: msg gets the reply, which carries "STATUS: OK" when the file was accepted.
        Public Sub EnviarAlunos(json As String, ByRef msg As String)
            msg = Enviar("ords/igefe/ent/alunos", json).resposta
        End Sub

        Public Sub EnviarPlanosCurriculares(json As String, ByRef msg As String)
            msg = Enviar("ords/igefe/ent/planos_curriculares", json).resposta
        End Sub

        Public Sub EnviarProfessores(json As String, ByRef msg As String)
            msg = Enviar("ords/igefe/ent/professores", json).resposta
        End Sub

        Public Sub EnviarTurmasSalas(json As String, ByRef msg As String)
            msg = Enviar("ords/igefe/ent/turmas_salas", json).resposta
        End Sub

        Public Function SetAlunosFinalistas(finalistas As AlunosFinalistas, testes As Boolean) As Resultado(Of RespostaEnvio)
            Dim r = Enviar("ords/igefe/ent/alunos_finalistas", ServiceStack.Text.JsonSerializer.SerializeToString(finalistas))
            Return New Resultado(Of RespostaEnvio) With {.Success = r.aceite, .Msg = r.resposta}
        End Function

        ' The v2 files: Msg is empty when the file was accepted, and holds the reply otherwise.
        Public Function SetCalendarioEscolar(json As String, testes As Boolean) As Resultado(Of RespostaEnvio)
            Return EnviarV2("ords/igefe/alunos/calendario_escolar", json)
        End Function

        Public Function MatriculaAluno(json As String, testes As Boolean) As Resultado(Of RespostaEnvio)
            Return EnviarV2("ords/igefe/alunos/matricula_aluno", json)
        End Function

        Public Function AulasEscola(json As String, testes As Boolean) As Resultado(Of RespostaEnvio)
            Return EnviarV2("ords/igefe/alunos/aulas_escola", json)
        End Function

        Public Function SetInstrumentosAvaliacao(json As String, testes As Boolean) As Resultado(Of RespostaEnvio)
            Return EnviarV2("ords/igefe/alunos/instrumentos_avaliacao", json)
        End Function

        Private Shared Function EnviarV2(caminho As String, json As String) As Resultado(Of RespostaEnvio)
            Dim r = Enviar(caminho, json)
            Return New Resultado(Of RespostaEnvio) With {.Success = r.aceite, .Msg = If(r.aceite, "", r.resposta)}
        End Function
    End Class

End Namespace
