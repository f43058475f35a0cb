' Stand-in for the model classes of InovarDal (IdentOrmModel, DataStructRegular) that the library
' reads, with the members it uses.
Namespace InovarDal.IdentOrmModel

    ''' <summary>One assessment period of a school year's organisation.</summary>
    Public Class OrganizacaoPeriodo
    End Class

End Namespace

Namespace InovarDal.DataStructRegular

    ''' <summary>A class's summary settings, stored as one of its extra data entries.</summary>
    Public Class ConfigTurmaSumario
        Public Property NumMinutos As Integer
    End Class

End Namespace
