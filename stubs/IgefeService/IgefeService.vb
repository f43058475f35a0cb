' Stand-in for the IGEFE web service. It serves on 127.0.0.1 the paths the library posts to: the
' student registrations of PreExportacao.vb (v1) and PreExportacao_v2.vb (v2) and their relay, and
' the export files IgefeLIB.Services.AlunosManager sends. It parses each JSON body and answers from
' it, in the reply shapes the callers parse. Tests start it in-process (IgefeService.Start); as a
' program it serves until stopped (README).
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Class IgefeService
    Implements IDisposable

    Private Shared ReadOnly Registos As String() = {"ords/igefe/ent/registo_alunos", "ords/igefe/alunos/registo_aluno", "igefe/registo_alunos"}
    Private Shared ReadOnly Ficheiros As String() = {"ords/igefe/ent/alunos", "ords/igefe/ent/planos_curriculares", "ords/igefe/ent/professores",
        "ords/igefe/ent/turmas_salas", "ords/igefe/ent/alunos_finalistas", "ords/igefe/alunos/calendario_escolar",
        "ords/igefe/alunos/matricula_aluno", "ords/igefe/alunos/aulas_escola", "ords/igefe/alunos/instrumentos_avaliacao"}
    ''' <summary>The fields a student's registration cannot go without.</summary>
    Private Shared ReadOnly Obrigatorios As String() = {"num_al_ext", "nome", "dt_nasc", "nac"}
    ''' <summary>A v2 registration (JS_Aluno_v2) also needs the student's sex and country of birth.</summary>
    Private Shared ReadOnly ObrigatoriosV2 As String() = {"sexo", "pais_nasc"}

    Private ReadOnly listener As New HttpListener
    ''' <summary>The code of each registered student, by school (uo) and process number.</summary>
    Private ReadOnly codigos As New ConcurrentDictionary(Of String, String)
    Private ultimoCodigo As Integer

    ''' <summary>The address to give IGEFE_URL, with its closing slash.</summary>
    Public ReadOnly Property Url As String

    ''' <summary>Starts serving on the given port, or on a free one when it is 0.</summary>
    Public Shared Function Start(Optional port As Integer = 0) As IgefeService
        If port = 0 Then
            Dim livre As New TcpListener(IPAddress.Loopback, 0)
            livre.Start()
            port = CType(livre.LocalEndpoint, IPEndPoint).Port
            livre.Stop()
        End If
        Return New IgefeService($"http://127.0.0.1:{port}/")
    End Function

    Private Sub New(url As String)
        Me.Url = url
        listener.Prefixes.Add(url)
        listener.Start()
        Task.Run(AddressOf Servir)
    End Sub

    Private Sub Servir()
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception When Not listener.IsListening
                Return
            End Try
            Dim caminho = ctx.Request.Url.AbsolutePath.Trim("/"c)
            Dim corpo As JsonNode = Nothing
            Try
                corpo = JsonNode.Parse(New IO.StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd())
            Catch ex As JsonException
            End Try
            Dim resposta = If(Registos.Contains(caminho), Registar(corpo, If(caminho = Registos(1), Obrigatorios.Concat(ObrigatoriosV2), Obrigatorios)), If(Ficheiros.Contains(caminho), Receber(caminho, corpo), (404, "")))
            Dim bytes = Encoding.UTF8.GetBytes(resposta.Item2)
            ctx.Response.StatusCode = resposta.Item1
            ctx.Response.ContentType = If(resposta.Item2.StartsWith("{"), "application/json", "text/plain") & "; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' A registration: per student, its code (the one it was registered with, or a new one) or the
    ''' fields it lacks; an error reply for a body that is not a list of students.
    ''' </summary>
    Private Function Registar(corpo As JsonNode, campos As IEnumerable(Of String)) As (Integer, String)
        If TypeOf corpo?("p_alns") IsNot JsonArray Then
            Return (400, New JsonObject From {{"ws_id", 1}, {"messages", New JsonArray(New JsonObject From {{"cod_msg", "400"}, {"msg", "JSON inválido: falta a lista p_alns"}})}}.ToJsonString())
        End If
        Dim uo = Texto(corpo, "uo"), alunos As New JsonArray
        For Each a In corpo("p_alns").AsArray()
            Dim num = Texto(a, "num_al_ext"), dado = Texto(a, "cod_al_me")
            Dim aluno As New JsonObject From {{"seq", alunos.Count + 1}, {"num_al_ext", num}, {"nome", Texto(a, "nome")}}
            Dim emFalta = campos.Where(Function(c) Texto(a, c) = "").ToList()
            If emFalta.Any() Then
                aluno("res") = 1
                aluno("msg1") = "Campos obrigatórios em falta: " & String.Join(", ", emFalta)
            Else
                Dim existia = dado <> "" OrElse codigos.ContainsKey(uo & "/" & num)
                aluno("res") = 0
                aluno("cod_al_me") = codigos.GetOrAdd(uo & "/" & num, If(dado <> "", dado, "ME" & Threading.Interlocked.Increment(ultimoCodigo).ToString("D8")))
                aluno("msg1") = If(existia, "Registo atualizado", "Registo inserido")
            End If
            alunos.Add(aluno)
        Next
        Return (200, New JsonObject From {{"ws_id", "1"}, {"ws_name", "registo_alunos"}, {"ws_version", "1"}, {"ws_date_stamp", Now.ToString("yyyyMMddHHmmss")}, {"alunos", alunos}}.ToJsonString())
    End Function

    ''' <summary>An export file: accepted when its body is JSON, refused otherwise.</summary>
    Private Shared Function Receber(caminho As String, corpo As JsonNode) As (Integer, String)
        If corpo Is Nothing Then Return (400, "STATUS: ERRO - o ficheiro não é JSON válido")
        Return (200, $"STATUS: OK - {caminho.Substring(caminho.LastIndexOf("/"c) + 1)} da UO {Texto(corpo, "uo")} recebido")
    End Function

    Private Shared Function Texto(no As JsonNode, campo As String) As String
        Return If(TryCast(no, JsonObject)?(campo)?.ToString(), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

End Class

Module Programa
    ''' <summary>Serves on the port given (or a free one) until the process is stopped.</summary>
    Sub Main(args As String())
        Dim servico = IgefeService.Start(If(args.Length > 0, CInt(args(0)), 0))
        Console.WriteLine("IGEFE service stand-in: IGEFE_URL=" & servico.Url)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
