' Stand-in for IgefeLIB's subject catalogue: the IGEFE subjects (Disciplina) and their search,
' over the catalogue rows of the MISI database (Disciplinas_Igefe).
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace IgefeLIB.Models

    ''' <summary>An IGEFE subject, kept as JSON in D_DisciplinaTurmaMISI.Igefe.</summary>
    Public Class Disciplina
        Public Property cod_disciplina As String
        Public Property des_disciplina As String
    End Class

End Namespace

Namespace IgefeLIB.Services

    Public Class DisciplinasManager

        ''' <summary>The catalogue's training units (UFCD) whose name starts with the text ("UFCD0349"), by code.</summary>
        Public Shared Function SearchUFCD(texto As String) As IEnumerable(Of Models.Disciplina)
            Return SQL.Q(BdItem.MISI, "select cod_disciplina, des_disciplina from Disciplinas_Igefe where upper(des_disciplina) like upper(@texto) || '%' order by cod_disciplina",
                         SQL.Parameter("texto", texto)).ToTypedList(Of Models.Disciplina)()
        End Function

    End Class

End Namespace
