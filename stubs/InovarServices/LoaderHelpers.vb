' Stand-in for InovarServices.LoaderHelpers, the lookups the system loads in one query each; here
' the teachers' tax numbers, from the ident database's D_Professor table.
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
    End Class

End Namespace
