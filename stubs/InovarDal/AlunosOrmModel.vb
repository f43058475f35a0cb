' Stand-in for InovarDal.AlunosOrmModel, the OrmLite models of the students' (regular) database:
' its connection factory and the log of the secondary finalists sent to IGEFE.
Imports InovarMais.Core.[Shared]
Imports ServiceStack.OrmLite

Namespace InovarDal.AlunosOrmModel

    Public Class AlunosDataConnection
        Public Shared ReadOnly Property DBFactory As New OrmLiteConnectionFactory(BdItem.Regular)
    End Class

    ''' <summary>One send of the secondary finalists file: how it went, the zipped data and the service's reply.</summary>
    Public Class ExportacaoFinalistasIGEFELog
        Public Property Id As Integer
        Public Property IdEscola As Integer
        Public Property AnoLetivo As Integer
        Public Property VersaoSoftware As String
        Public Property Enviou As Boolean
        Public Property EnviouComSucesso As Boolean
        Public Property RelatorioEnvioFicheiro As String
        Public Property Erro As String
        Public Property Dados As Byte()
        Public Property RelatorioEnvio As Byte()
        Public Property Utilizador As String
        Public Property IP As String
        Public Property DeletedOn As Date?
    End Class

End Namespace
