' Stand-in for the enums of InovarMais.Core.Shared. BdItem names the system's databases; the
' library calls each database by several names, so every name it uses is a member with the value
' of its database's role: 1 professional, 2 regular, 9 ident, 10 MISI, 14 recurrent.
Namespace InovarMais.Core.[Shared]

    Public Enum BdItem
        Profissional = 1
        EnsinoBasicoProfissional = 1
        DBProfissional = 1
        Principal = 1
        GESTAO_ESCOLAR_ALUNOS_PROFISSIONAL = 1
        BD_DOC = 1
        InovarProfissional = 1
        InovarPlusProfissional = 1
        Igefe = 1
        BdProfissional = 1
        GESTPROF = 1
        M_Matricula = 1
        Regular = 2
        DBMivilio = 2
        Alunos = 2
        DALIDB = 2
        GESTAO_GERAL = 2
        Mainline = 2
        BD_MISI = 2
        Inovar = 2
        InovarMotor = 2
        InovarPlus = 2
        IgefeMt = 2
        BdMais = 2
        ENSINOSECUND = 2
        Novo = 2
        I_ESCOLA = 2
        Missi = 2
        Ident = 9
        ENSINOBASICO = 9
        DBMega = 9
        GesCl = 9
        Comum = 9
        GESTAO_ESCOLAR_ALUNOS = 9
        Geral = 9
        BD_IDT = 9
        Ciclos = 9
        InovarPortal = 9
        Migration = 9
        BdIdent = 9
        I_ALUNO = 9
        Contagens = 9
        DBMISI = 10
        MISI = 10
        GESTAO_GERAL_ALUNOS_DADOS_MESTRE = 10
        T_Meio = 10
        Corporate = 10
        EnsinoRecorrente = 14
        DBExportação = 14
        Gestao = 14
        Recorrente = 14
        Igefe14 = 14
        M_Recorrente = 14
    End Enum

    ''' <summary>The application a row belongs to: 1 professional, 2 regular.</summary>
    Public Enum AppItem
        Profissional = 1
        Regular = 2
        InovarMais = 2
        MIVILIO = 2
        Mais = 2
        GESTAO = 2
        NOVO = 2
        InovarProfissional = 3
    End Enum

End Namespace
