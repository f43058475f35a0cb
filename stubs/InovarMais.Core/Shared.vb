' Stand-in for the enums of InovarMais.Core.Shared. BdItem names the system's databases, each
' with the value of its role: 1 professional, 2 regular, 9 ident, 10 MISI, 14 recurrent.
Namespace InovarMais.Core.[Shared]

    Public Enum BdItem
        Profissional = 1
        Regular = 2
        Ident = 9
        MISI = 10
        Recorrente = 14
    End Enum

    ''' <summary>The application a row belongs to: 1 professional, 2 regular.</summary>
    Public Enum AppItem
        Profissional = 1
        Regular = 2
    End Enum

End Namespace
