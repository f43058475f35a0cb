' Stand-in for InovarServices.LoaderHelpers: reference lists the exports load whole.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Partial Public Class LoaderHelpers

        ''' <summary>Each ministry nationality's id and code (MISI Nacionalidade_Misi).</summary>
        Public Shared Function GetNacionalidades() As IEnumerable(Of KeyValuePair(Of Integer, String))
            Return SQL.Q(BdItem.MISI, "select PK_NacionalidadeMISI, Sigla from " & InovarDal.DALMISI.Tables.Nacionalidade_Misi).Rows.Cast(Of DataRow)().
                Select(Function(r) New KeyValuePair(Of Integer, String)(r.Try("PK_NacionalidadeMISI", 0), r.Try("Sigla")))
        End Function

    End Class

End Namespace
