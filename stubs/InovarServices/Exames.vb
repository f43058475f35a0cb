' Stand-in for InovarServices.EnsinoBasico.ExamesService: a basic-school student's final grade in a
' subject after the exams (M_Exame in the regular database).
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices.EnsinoBasico

    ''' <summary>A final grade; NotaFinal is "" when the subject has none.</summary>
    Public Class NotaFinalExame
        Public Property NotaFinal As String = ""
    End Class

    Public Class ExamesService

        Public Function GetFinalScore(idMatricula As Integer, idDisciplina As Integer) As NotaFinalExame
            Return New NotaFinalExame With {
                .NotaFinal = SQL.Q(BdItem.Regular, "select NotaFinal from M_Exame where FK_Matricula = @idMatricula and FK_Disciplina = @idDisciplina",
                                   SQL.Parameter("idMatricula", idMatricula), SQL.Parameter("idDisciplina", idDisciplina)).FirstCell("")}
        End Function

    End Class

End Namespace
