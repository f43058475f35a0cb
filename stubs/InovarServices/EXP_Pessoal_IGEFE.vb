' Stand-in for InovarServices.EXP_Pessoal_IGEFE: the IGEFE export records and their send logs, as
' the export screens receive them.
Namespace InovarServices.EXP_Pessoal_IGEFE

    ''' <summary>The service of the IGEFE export files (its callers only create it).</summary>
    Public Class FicheiroIGEFEService
    End Class

    ''' <summary>A school's export of a year, with the log of its sends.</summary>
    Public Class DTOExpPessoalIGEFE
        Public Property IdExportacao As Integer
        Public Property CodEscola As String
        Public Property Data As String
        Public Property Ano As Integer
        Public Property AnoLetivo As String
        Public Property Mes As Integer
        Public Property Logs As List(Of DTOExpPessoalIGEFELOG)

        Public Sub New(idExportacao As Integer, codEscola As String, data As String, ano As Integer, anoLetivo As String, mes As Integer, logs As List(Of DTOExpPessoalIGEFELOG))
            Me.IdExportacao = idExportacao
            Me.CodEscola = codEscola
            Me.Data = data
            Me.Ano = ano
            Me.AnoLetivo = anoLetivo
            Me.Mes = mes
            Me.Logs = logs
        End Sub
    End Class

    ''' <summary>One send of an export: what was sent, how it went, and whether the zip and error report are stored.</summary>
    Public Class DTOExpPessoalIGEFELOG
        Public Property Id As Integer
        Public Property VersaoSoftware As String
        Public Property EnviouFicheiro As Boolean
        Public Property EnvioComSucesso As Boolean
        Public Property TemRelatorioErros As Boolean
        Public Property RelatorioErros As Byte()
        Public Property TemFicheiro As Boolean
        Public Property Ficheiro As Byte()
        Public Property NomeFicheiro As String
        Public Property DataEnvio As String
        Public Property EnderecoIP As String
        Public Property Utilizador As String
        Public Property RelatorioEnvioFicheiro As String
        Public Property Enviados As List(Of DTOExpPIGEFELogPessoalEnviado)

        Public Sub New(id As Integer, versaoSoftware As String, enviouFicheiro As Boolean, envioComSucesso As Boolean, temRelatorioErros As Boolean,
                       relatorioErros As Byte(), temFicheiro As Boolean, ficheiro As Byte(), nomeFicheiro As String, dataEnvio As String,
                       enderecoIP As String, utilizador As String, relatorioEnvioFicheiro As String, enviados As List(Of DTOExpPIGEFELogPessoalEnviado))
            Me.Id = id
            Me.VersaoSoftware = versaoSoftware
            Me.EnviouFicheiro = enviouFicheiro
            Me.EnvioComSucesso = envioComSucesso
            Me.TemRelatorioErros = temRelatorioErros
            Me.RelatorioErros = relatorioErros
            Me.TemFicheiro = temFicheiro
            Me.Ficheiro = ficheiro
            Me.NomeFicheiro = nomeFicheiro
            Me.DataEnvio = dataEnvio
            Me.EnderecoIP = enderecoIP
            Me.Utilizador = utilizador
            Me.RelatorioEnvioFicheiro = relatorioEnvioFicheiro
            Me.Enviados = enviados
        End Sub
    End Class

    ''' <summary>A staff member a send carried (the students' export lists none).</summary>
    Public Class DTOExpPIGEFELogPessoalEnviado
    End Class

End Namespace
