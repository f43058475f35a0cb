' Stand-in for InovarDal.DALIDENT, the generated SubSonic DAL of the ident database (students,
' guardians, schools, year names), with the members the library uses.
Imports InovarMais.Core.[Shared]
Imports SubSonic

Namespace InovarDal.DALIDENT

    Public Class Tables
        Public Const NomeAnoEscolar As String = "D_NomeAnoEscolar"
        Public Const EscolasAgrupamento As String = "D_EscolasAgrupamento"
    End Class

    Public Class NomeAnoEscolar
        Public Shared ReadOnly Schema As New TableSchema.Table(Tables.NomeAnoEscolar, BdItem.Ident)
        Public Class Columns
            Public Const Pk_NomeAnoEscolar As String = "PK_NomeAnoEscolar"
            Public Const NomeAbreviadoParaTurma As String = "NomeAbreviadoParaTurma"
        End Class
        Public Property Pk_NomeAnoEscolar As Integer
        Public Property Designacao As String
    End Class

    Public Class NomeAnoEscolarCollection
        Inherits ActiveList(Of NomeAnoEscolar, NomeAnoEscolarCollection)
        Public Sub New()
            MyBase.New(NomeAnoEscolar.Schema)
        End Sub
    End Class

    Public Class EscolasAgrupamento
        Public Class Columns
            Public Const Pk_EscolaAgrupamento As String = "PK_EscolaAgrupamento"
            Public Const CodigoEscolaMISI As String = "CodigoEscolaMISI"
        End Class
    End Class

End Namespace
