' Stand-in for the model classes of InovarDal (IdentOrmModel, DataStructRegular) that the library
' reads, with the members it uses.
Namespace InovarDal.IdentOrmModel

    ''' <summary>One assessment period of a school year's organisation.</summary>
    Public Class OrganizacaoPeriodo
        Public Property Id As Integer
        ''' <summary>An interim assessment moment rather than one of the year's periods.</summary>
        Public Property Intercalar As Boolean
        ''' <summary>The classic period (1, 2 or 3) it stands for.</summary>
        Public Property PeriodoClassico As Integer
        Public Property Inicio As Date
        Public Property Fim As Date
    End Class

End Namespace

Namespace InovarDal.DataStructRegular

    ''' <summary>A class's summary settings, stored as one of its extra data entries.</summary>
    Public Class ConfigTurmaSumario
        Public Property NumMinutos As Integer
    End Class

    ''' <summary>A class's assessment settings in three periods: the start and end of each.</summary>
    Public Class ConfigTurmaAvaliacao
        Public Property Inicio1P As Date
        Public Property Fim1P As Date
        Public Property Inicio2P As Date
        Public Property Fim2P As Date
        Public Property Inicio3P As Date
        Public Property Fim3P As Date
    End Class

    ''' <summary>A class's assessment settings under a configurable organisation of the year's periods.</summary>
    Public Class ConfigTurmaAvaliacaoSemestres
        Public Property IdOrganizacao As Integer
        Public Property Periodos As List(Of IdentOrmModel.OrganizacaoPeriodo)
    End Class

End Namespace
