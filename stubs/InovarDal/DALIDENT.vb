' Stand-in for InovarDal.DALIDENT, the generated SubSonic DAL of the ident database (students,
' guardians, schools, school years, year names), with the members the library uses.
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

    ''' <summary>
    ''' EscolasAgrupamento declares a schema and properties but does not inherit ActiveRecord and
    ''' has no constructor or collection, so nothing here loads its rows.
    ''' </summary>
    Public Class EscolasAgrupamento
        Public Shared ReadOnly Schema As New TableSchema.Table(Tables.EscolasAgrupamento, BdItem.Ident)
        Public Class Columns
            Public Const Pk_EscolaAgrupamento As String = "PK_EscolaAgrupamento"
            Public Const CodigoEscolaMISI As String = "CodigoEscolaMISI"
        End Class
        Public Property Pk_EscolaAgrupamento As Integer
        Public Property CodigoEscolaMISI As String
    End Class

    ''' <summary>A student's identity record.</summary>
    Public Class IdentAluno
        Inherits ActiveRecord
        Public Shared ReadOnly Schema As New TableSchema.Table("I_IdentAluno", BdItem.Ident)
        Public Class Columns
            Public Const Pk_IdentAluno As String = "PK_IdentAluno"
            Public Const NumeroProcesso As String = "NumeroProcesso"
        End Class

        Public Sub New(pk As Integer)
            MyBase.New(Schema, Columns.Pk_IdentAluno)
            LoadByKey(pk)
        End Sub

        Public Sub New(column As String, value As Object)
            MyBase.New(Schema, Columns.Pk_IdentAluno)
            LoadByParam(column, value)
        End Sub

        Public Property Pk_IdentAluno As Integer
        Public Property OutroDocIdent As String
        Public Property Id_TipoDocIdent As Integer
        Public Property IdTipoDocPai As Integer
        Public Property IdTipoDocMae As Integer
        Public Property DocIdent_Pai As String
        Public Property DocIdent_Mae As String
        Public Property NFiscal As Integer
        Public Property NFiscalPAI As Integer
        Public Property NFiscalMAE As Integer
        Public Property NissPai As String
        Public Property NissMae As String
        Public Property SubsidioNumero As String
        Public Property SnsPai As String
        Public Property SnsMae As String
        Public Property N_Benef As String
    End Class

    ''' <summary>A student's guardian.</summary>
    Public Class EncarregadoEducacao
        Inherits ActiveRecord
        Public Shared ReadOnly Schema As New TableSchema.Table("D_EncarregadoEducacao", BdItem.Ident)
        Public Class Columns
            Public Const Pk_EncarregadoEducacao As String = "PK_EncarregadoEducacao"
        End Class

        Public Sub New()
            MyBase.New(Schema, Columns.Pk_EncarregadoEducacao)
        End Sub

        Public Sub New(pk As Integer)
            MyClass.New()
            LoadByKey(pk)
        End Sub

        Public Property Pk_EncarregadoEducacao As Integer
        Public Property Nome As String
        Public Property Sexo As String
        Public Property DataNascimento As Date
        Public Property Residencia As String
        Public Property Fk_CodigoPostal As Integer
        Public Property Fk_Naturalidade As Integer
        Public Property Fk_Nacionalidade As Integer
        Public Property Telemovel As String
        Public Property Telefone As String
        Public Property Email As String
        Public Property IdTipoDoc As Integer
        Public Property DocIdent As String
        Public Property Nif As Integer?
        Public Property Niss As String
        Public Property Sns As String
        Public Property Tipo As Integer
        Public Property CodigoEnquadramento As String
        Public Property PlataformaConsentimento As String

        Public ReadOnly Property NifHasValue As Boolean
            Get
                Return Nif.HasValue
            End Get
        End Property
    End Class

    ''' <summary>A school of the group, with its semester settings.</summary>
    Public Class Escola
        Inherits ActiveRecord
        Public Shared ReadOnly Schema As New TableSchema.Table("D_Escola", BdItem.Ident)

        Public Sub New(pk As Integer)
            MyBase.New(Schema, "PK_Escola")
            LoadByKey(pk)
        End Sub

        Public Property Pk_Escola As Integer
        Public Property Nif As Integer
        Public Property CodigoEscola As String
        Public Property UsaSemestres As Boolean
        Public Property AnoInicialSemestres As Integer
    End Class

    ''' <summary>A school year and the end dates of its periods.</summary>
    Public Class AnoLectivo
        Inherits ActiveRecord
        Public Shared ReadOnly Schema As New TableSchema.Table("D_AnoLectivo", BdItem.Ident)
        Public Class Columns
            Public Const Ano As String = "Ano"
        End Class

        Public Sub New(column As String, value As Object)
            MyBase.New(Schema, "PK_AnoLectivo")
            LoadByParam(column, value)
        End Sub

        Public Property Pk_AnoLectivo As Integer
        Public Property P1DataFim As Date
        Public Property P2DataFim As Date
        Public Property P3DataFim As Date
    End Class

End Namespace
