' Stand-in for InovarDal.DALMISI, the generated SubSonic DAL of the MISI database (postal codes,
' nationalities), with the members the library uses.
Imports InovarMais.Core.[Shared]
Imports SubSonic

Namespace InovarDal.DALMISI

    Public Class Tables
        Public Const T_Codigos_Postai As String = "T_Codigos_Postais"
        Public Const Nacionalidade_Misi As String = "Nacionalidade_Misi"
    End Class

    Public Class T_Codigos_Postai
        Public Shared ReadOnly Schema As New TableSchema.Table(Tables.T_Codigos_Postai, BdItem.MISI)
        Public Class Columns
            Public Const Id As String = "Id"
            Public Const Codigo As String = "Codigo"
            Public Const CP3 As String = "CP3"
        End Class
        Public Property Id As Integer
        Public Property Codigo As String
        Public Property CP3 As String
        Public Property Localidade As String
    End Class

    ''' <summary>
    ''' This class has column names only and no Schema field, so DB.Update(Of T) throws for it.
    ''' </summary>
    Public Class Nacionalidade_Misi
        Public Class Columns
            Public Const Pk_NacionalidadeMISI As String = "PK_NacionalidadeMISI"
            Public Const Sigla As String = "Sigla"
        End Class
    End Class

End Namespace
