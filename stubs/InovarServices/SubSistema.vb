' Stand-in for InovarServices.SubSistema: which teaching subsystems the installation runs besides
' the regular one, seen from the databases that hold their classes.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Public Class SubSistema

        ''' <summary>The professional database holds classes (only those exported to the ministry, when asked).</summary>
        Public Shared Function TemProfissional(soExportadas As Boolean) As Boolean
            Return TemTurmas(BdItem.Profissional, If(soExportadas, " where ExportarTurmaParaMISI = 1", ""))
        End Function

        Public Shared Function TemRecorrente() As Boolean
            Return TemTurmas(BdItem.Recorrente, "")
        End Function

        ''' <summary>No database of the system holds EFA (adult education) classes, so there is no such subsystem.</summary>
        Public Shared Function TemEfa() As Boolean
            Return False
        End Function

        Private Shared Function TemTurmas(bd As BdItem, filtro As String) As Boolean
            Return SQL.Q(bd, "select count(*) from M_Turma" & filtro).FirstCell(0) > 0
        End Function

    End Class

End Namespace
