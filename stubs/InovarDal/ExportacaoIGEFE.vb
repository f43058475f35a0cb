' Stand-in for the IGEFE export tables of InovarDal.DALENSINOBASICO (regular database): a school's
' export of a year and the log of each send, as SubSonic active records, and DB.Update.
Imports InovarMais.Core.[Shared]
Imports SubSonic

Namespace InovarDal.DALENSINOBASICO

    Partial Public Class DB
        ''' <summary>An update of T's table.</summary>
        Public Shared Function Update(Of T)() As SubSonic.Update
            ' T's table comes from a public shared field named Schema, read by reflection. A type
            ' without such a field gets Nothing from GetField, and the call then throws. So only
            ' classes that declare Schema as a field can be updated here.
            Return New SubSonic.Update(CType(GetType(T).GetField("Schema").GetValue(Nothing), TableSchema.Table))
        End Function
    End Class

    Public Class ExportacaoIGEFE
        Inherits ActiveRecord
        Public Shared ReadOnly Schema As New TableSchema.Table("ExportacaoIGEFE", BdItem.Regular)
        Public Class Columns
            Public Const Pk_ExportacaoIGEFE As String = "Pk_ExportacaoIGEFE"
            Public Const Fk_Escola As String = "Fk_Escola"
            Public Const Ano As String = "Ano"
            Public Const CodigoEscolaAgrupamento As String = "CodigoEscolaAgrupamento"
            Public Const ModifiedOn As String = "ModifiedOn"
            Public Const ModifiedBy As String = "ModifiedBy"
        End Class

        Public Sub New(pk As Integer)
            MyBase.New(Schema, Columns.Pk_ExportacaoIGEFE)
            LoadByKey(pk)
        End Sub

        Public Property Pk_ExportacaoIGEFE As Integer
        Public Property Fk_Escola As Integer
        Public Property Ano As Integer
        Public Property CodigoEscolaAgrupamento As String
    End Class

    Public Class ExportacaoIGEFELog
        Inherits ActiveRecord
        Public Shared ReadOnly Schema As New TableSchema.Table("ExportacaoIGEFELog", BdItem.Regular)
        Public Class Columns
            Public Const Pk_ExportacaoIGEFELog As String = "Pk_ExportacaoIGEFELog"
            Public Const Fk_ExportacaoIGEFE As String = "Fk_ExportacaoIGEFE"
            Public Const VersaoSoftware As String = "VersaoSoftware"
            Public Const NomeFicheiro As String = "NomeFicheiro"
            Public Const EnderecoIP As String = "EnderecoIP"
            Public Const Utilizador As String = "Utilizador"
            Public Const EnviouFicheiro As String = "EnviouFicheiro"
            Public Const EnvioComSucesso As String = "EnvioComSucesso"
            Public Const RelatorioEnvioFicheiro As String = "RelatorioEnvioFicheiro"
            Public Const CreatedOn As String = "CreatedOn"
            Public Const Ficheiro As String = "Ficheiro"
            Public Const RelatorioErros As String = "RelatorioErros"
        End Class

        Public Sub New(pk As Integer)
            MyBase.New(Schema, Columns.Pk_ExportacaoIGEFELog)
            LoadByKey(pk)
        End Sub

        Public Property Pk_ExportacaoIGEFELog As Integer
        Public Property Fk_ExportacaoIGEFE As Integer
        Public Property VersaoSoftware As String
        Public Property NomeFicheiro As String
        Public Property EnderecoIP As String
        Public Property Utilizador As String
        Public Property RelatorioEnvioFicheiro As String
        Public Property EnviouFicheiro As Boolean
        Public Property EnvioComSucesso As Boolean
        Public Property Ficheiro As Byte()
        Public Property RelatorioErros As Byte()
    End Class

End Namespace
