' Stand-in for InovarServices.LoaderHelpers, the lookups the system loads in one query each: the
' teachers' tax numbers (ident D_Professor) and the nationalities (MISI Nacionalidade_Misi).
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Partial Public Class LoaderHelpers
        ''' <summary>The tax number (NIF, as text) of each of the given teachers, by teacher id.</summary>
        Public Shared Function GetHashProfessoresNif(ids As List(Of Integer)) As Dictionary(Of Integer, String)
            Return SQL.Q(BdItem.Ident, "select PK_Professor, NumeroContribuinte from D_Professor where PK_Professor = any(@ids)",
                         SQL.Parameter("ids", ids.ToArray())).ToDictionary(Of Integer, String)("PK_Professor", "NumeroContribuinte")
        End Function

        ''' <summary>Each ministry nationality's id and code (MISI Nacionalidade_Misi).</summary>
        Public Shared Function GetNacionalidades() As IEnumerable(Of KeyValuePair(Of Integer, String))
            Return SQL.Q(BdItem.MISI, "select PK_NacionalidadeMISI, Sigla from " & InovarDal.DALMISI.Tables.Nacionalidade_Misi).Rows.Cast(Of DataRow)().
                Select(Function(r) New KeyValuePair(Of Integer, String)(r.Try("PK_NacionalidadeMISI", 0), r.Try("Sigla")))
        End Function

    End Class

End Namespace
