' Stand-in for InovarDal's assessment criteria (v2) data access: the instruments named in the
' ident database's D_CriteriosAvalV2Instrumentos table.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarDal.IdentOrmModel

    ''' <summary>An assessment instrument of the criteria: its id and description.</summary>
    Public Class CriteriosAvalV2Instrumento
        Public Property Id As Integer
        Public Property Instrumento As String
    End Class

End Namespace

Namespace InovarDal.DataAcessFactorys

    Public Class CriteriosV2Factory
        ''' <summary>The instruments with the given ids.</summary>
        Public Shared Function GetInstrumentosByIds(ids As List(Of Integer)) As IEnumerable(Of IdentOrmModel.CriteriosAvalV2Instrumento)
            Return SQL.Q(BdItem.Ident, "select Id, Instrumento from D_CriteriosAvalV2Instrumentos where Id = any(@ids)",
                         SQL.Parameter("ids", ids.ToArray())).ToTypedList(Of IdentOrmModel.CriteriosAvalV2Instrumento)()
        End Function
    End Class

End Namespace
