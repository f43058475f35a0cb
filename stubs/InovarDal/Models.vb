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

End Namespace
