' Stand-in for the identification services of InovarServices: the log of changes to students'
' identity data (D_LogIdentificacao in the ident database) and GLOBAL_.AlunoService, which saves a
' student's identity record.
Imports System.Reflection
Imports InovarDal.DALIDENT
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]

Namespace InovarServices

    Public Class LogIdentificacao

        ''' <summary>
        ''' Logs, one row per field, what a change alters in a student's record and in up to two other
        ''' records changed with it (each given as before and after), with the user and address.
        ''' </summary>
        Public Shared Sub Log(alunoAntes As IdentAluno, alunoDepois As IdentAluno, Optional outroAntes As Object = Nothing, Optional outroDepois As Object = Nothing,
                              Optional outroAntes2 As Object = Nothing, Optional outroDepois2 As Object = Nothing, Optional idUtilizador As Integer = 0, Optional ip As String = "")
            Dim registos() As Object = {alunoAntes, alunoDepois, outroAntes, outroDepois, outroAntes2, outroDepois2}
            For i = 0 To registos.Length - 1 Step 2
                Dim antes = registos(i), depois = registos(i + 1)
                If depois Is Nothing Then Continue For
                For Each p In depois.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    Dim valorAntes = If(antes Is Nothing, Nothing, p.GetValue(antes)), valorDepois = p.GetValue(depois)
                    If Equals(valorAntes, valorDepois) Then Continue For
                    SQL.X(BdItem.Ident, "insert into D_LogIdentificacao (FK_IdentAluno, Registo, Campo, ValorAntes, ValorDepois, IdUtilizador, IP, CreatedOn) " &
                          "values (@aluno, @registo, @campo, @antes, @depois, @idUtilizador, @ip, now())",
                          SQL.Parameter("aluno", alunoDepois.Pk_IdentAluno), SQL.Parameter("registo", depois.GetType().Name), SQL.Parameter("campo", p.Name),
                          SQL.Parameter("antes", valorAntes?.ToString()), SQL.Parameter("depois", valorDepois?.ToString()),
                          SQL.Parameter("idUtilizador", idUtilizador), SQL.Parameter("ip", ip))
                Next
            Next
        End Sub

    End Class

End Namespace

Namespace InovarServices.GLOBAL_

    Public Class AlunoService

        ''' <summary>
        ''' Saves the changed fields of a student's identity record, after logging the record as it
        ''' was (under guid; loaded from the database when alunoAntes is not given) and the change.
        ''' </summary>
        Public Sub GravaAlunoBasico(aluno As IdentAluno, Optional alunoAntes As IdentAluno = Nothing, Optional idUtilizador As Integer = 0,
                                    Optional utilizador As String = "", Optional ip As String = "", Optional guid As String = "")
            If alunoAntes Is Nothing Then alunoAntes = New IdentAluno(aluno.Pk_IdentAluno)
            Call New EnsinoBasico.LogService(utilizador, ip).SetLog(guid, alunoAntes)
            LogIdentificacao.Log(alunoAntes, aluno, idUtilizador:=idUtilizador, ip:=ip)
            aluno.Save(EnsinoBasico.UtilService.BuildBySubSonic(utilizador, ip))
        End Sub

    End Class

End Namespace
