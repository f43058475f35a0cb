Imports InovarDal
Imports Xunit

''' <summary>The code rules every export rests on.</summary>
Public Class SharedFunctionsTests

    <Fact>
    Public Sub CicloEModalidade_SeguemONivelEAPrioridadeDosTipos()
        ' GetCCL maps 1 to 5 to P, B1, B2, B3, S and 14, 31, 35 to B2, B3, S; the unmapped 99
        ' gives an empty string rather than an error.
        Assert.Equal({"P", "B1", "B2", "B3", "S", "B2", "B3", "S", ""}, {1, 2, 3, 4, 5, 14, 31, 35, 99}.Select(Function(n) SharedFunctions.GetCCL(n)))
        ' The three flags come before the level: the first True flag gives CP, then ESR, then EFA,
        ' whatever the level.
        Assert.Equal("CP", SharedFunctions.GetMod(5, True, True, True))
        Assert.Equal("ESR", SharedFunctions.GetMod(5, False, True, True))
        Assert.Equal("EFA", SharedFunctions.GetMod(5, False, False, True))
        ' With every flag False the level alone decides, and 99 again gives an empty string.
        Assert.Equal({"PER", "RCH", "BRG", "CEF", "EBV", "ESV", ""}, {1, 5, 3, 16, 30, 33, 99}.Select(Function(n) SharedFunctions.GetMod(n, False, False, False)))
        ' Vocational levels: basic (28 to 32) and secondary (33 to 35).
        Assert.Equal({"EBV", "ESV"}, {28, 35}.Select(Function(n) SharedFunctions.GetMdl(n, False, False, False)))
    End Sub

    <Fact>
    Public Sub TipoDeCursoEAno_MapeiamOsAnosCEF()
        ' With only the second flag True, years 19, 22, 23, 47, 43 and 44 give CEF1 to CEF6, and
        ' 11 gives REG.
        Assert.Equal({"CEF1", "CEF2", "CEF3", "CEF4", "CEF5", "CEF6", "REG"}, {19, 22, 23, 47, 43, 44, 11}.Select(Function(a) SharedFunctions.Get_tp_crs(a, True, False)))
        ' The third flag overrides the CEF mapping and gives CP even for year 19.
        Assert.Equal("CP", SharedFunctions.Get_tp_crs(19, True, True))
        ' With both flags False the type is empty.
        Assert.Equal("", SharedFunctions.Get_tp_crs(19, False, False))
        ' For example 18 gives 5, 19 and 20 give 6, 16 gives 12 and 11 gives 7; 2 gives -2, a
        ' negative value rather than an exception.
        Assert.Equal({5, 6, 6, 8, 9, 11, 12, 9, 12, 7, -2}, {18, 19, 20, 21, 23, 42, 44, 47, 16, 11, 2}.Select(Function(a) SharedFunctions.RetificaAnoParaExportacao(a)))
    End Sub

    <Fact>
    Public Sub DocumentosEParentesco_TemCodigosSoParaOsIdsConhecidos()
        ' GetTipoIdentEE has codes for 1 and 3 to 6, with 55 sharing CCE with 6; 2 and 0 give an
        ' empty string.
        Assert.Equal({"BII", "", "PAS", "AUT", "CAC", "CCE", "CCE", ""}, {1, 2, 3, 4, 5, 6, 55, 0}.Select(Function(i) SharedFunctions.GetTipoIdentEE(i)))
        ' GetTipoIdent returns empty for 1 and 2, while 3 and 55 give the same codes as the
        ' guardian version.
        Assert.Equal({"", "", "PAS", "CCE"}, {1, 2, 3, 55}.Select(Function(i) SharedFunctions.GetTipoIdent(i)))
        Assert.Equal({"PAI", "MAE", "TUT", "OTR", ""}, {1, 2, 10, 11, 0}.Select(Function(i) SharedFunctions.GetParentesco(i)))
    End Sub

    <Fact>
    Public Sub FormacaoSecundario_GeralComumOuVaziaEFG()
        ' Empty text and Nothing both give FG, even with a nonzero second argument such as 22309.
        Assert.Equal("FG", SharedFunctions.GetFormacaoSecundario("", 0))
        Assert.Equal("FG", SharedFunctions.GetFormacaoSecundario(Nothing, 22309))
        Assert.Equal("FG", SharedFunctions.GetFormacaoSecundario("Formação GERAL", 1))
        Assert.Equal("FG", SharedFunctions.GetFormacaoSecundario("LeArtistica", 1))
        Assert.Equal("FG", SharedFunctions.GetFormacaoSecundario("Componente Comum", 1))
        Assert.Equal("FE", SharedFunctions.GetFormacaoSecundario("Formação Específica", 22309))
    End Sub

    <Fact>
    Public Sub BuildCodigoTurma_UsaATurmaPrincipalEOAno()
        ' BuildCodigoTurma reads these shared dictionaries, so they must be filled before calling
        ' it; assigning them replaces what any other code had stored.
        SharedVars.TurmasAgrupadasRegular = New Dictionary(Of Integer, Tuple(Of Integer, String)) From {{57, Tuple.Create(12, "A")}}
        SharedVars.TurmasAgrupadasProfissional = New Dictionary(Of Integer, Tuple(Of Integer, String)) From {{5, Tuple.Create(5, "TP")}}
        SharedVars.AnosEscolares = New Dictionary(Of Integer, DALIDENT.NomeAnoEscolar) From {{14, New DALIDENT.NomeAnoEscolar With {.Designacao = "10"}}}

        ' App 2 gives the REG_ prefix; class 57 maps to (12, "A"), and year 14's designation "10"
        ' goes before the letter: REG_12-10A.
        Assert.Equal("REG_12-10A", SharedFunctions.BuildCodigoTurma(2, 57, 14))
        ' Year 15 has no AnosEscolares entry, so the regular code has no year part: REG_12-A.
        Assert.Equal("REG_12-A", SharedFunctions.BuildCodigoTurma(2, 57, 15))
        ' For app 1, year 15 gives "11" without any AnosEscolares entry (PRO_5-11TP), while year
        ' 17 gives no year part.
        Assert.Equal("PRO_5-11TP", SharedFunctions.BuildCodigoTurma(1, 5, 15))
        Assert.Equal("PRO_5-TP", SharedFunctions.BuildCodigoTurma(1, 5, 17))
        ' A class missing from the dictionary throws KeyNotFoundException instead of giving an
        ' empty code.
        Assert.Throws(Of KeyNotFoundException)(Function() SharedFunctions.BuildCodigoTurma(2, 58, 14))
    End Sub

    <Fact>
    Public Sub IsValidJson_SoAceitaObjetosEListasQueSeLeem()
        ' Surrounding spaces are accepted; a mistyped element or an unclosed object fails, and a
        ' scalar such as 42 or a blank string is rejected.
        Assert.True(SharedFunctions.IsValidJson(Of Dictionary(Of String, Integer))("  {""a"": 1} "))
        Assert.True(SharedFunctions.IsValidJson(Of List(Of Integer))("[1, 2]"))
        Assert.False(SharedFunctions.IsValidJson(Of List(Of Integer))("[1, ""x""]"))
        Assert.False(SharedFunctions.IsValidJson(Of Dictionary(Of String, Integer))("{""a"": 1"))
        Assert.False(SharedFunctions.IsValidJson(Of Integer)("42"))
        Assert.False(SharedFunctions.IsValidJson(Of Integer)(" "))
    End Sub

End Class
