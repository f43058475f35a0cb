' Stand-in for InovarDal.SubSonicHelper: the names of the databases behind the SubSonic providers.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]

Namespace InovarDal.SubSonicHelper.DataBaseName

    Public Class SubsonicProviderHelpers

        ''' <summary>The regular database's name, as spliced before ".dbo.".</summary>
        Public Shared ReadOnly Property Basico As String
            Get
                Return SQL.GetBdName(BdItem.Regular)
            End Get
        End Property

    End Class

End Namespace
