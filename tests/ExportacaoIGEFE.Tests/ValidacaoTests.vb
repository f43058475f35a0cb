Imports Xunit

''' <summary>The identity-number validations, on the students of DadosValidacao.</summary>
Public Class ValidacaoTests

    Private Shared ReadOnly Anos As New List(Of Integer) From {2023}

    Private Shared Function Processos(Of T)(lista As IEnumerable(Of T), processo As Func(Of T, Integer)) As Integer()
        Return lista.Select(processo).OrderBy(Function(p) p).ToArray()
    End Function

    <Fact>
    Public Sub NID_AnalisesAchamOsDocumentosErradosEDuplicados()
        DadosValidacao.Carregar()
        Dim proc = Function(l As List(Of ValidacaoNID.ObjValidacaoNID)) Processos(l, Function(x) x.Processo)

        ' Bruno's card number and Carla's passport are one number once spaces and case are set aside.
        Assert.Equal({102, 103}, proc(ValidacaoNID.AnalisaDuplicados(Anos, False)))
        Assert.Equal({102}, proc(ValidacaoNID.AnalisaNID(Anos, False)))
        Assert.Equal({103}, proc(ValidacaoNID.AnalisaNID(Anos, True)))
        ' Bruno's mother and Carla's father share a tax number under two document types.
        Assert.Equal({102, 103}, proc(ValidacaoNID.AnalisaTipoIdentEE_Dif(Anos)))
    End Sub

    <Fact>
    Public Sub NID_AtualizacoesGravamODocumentoEACopiaDoPaiOuDaMae()
        DadosValidacao.Carregar()
        Dim bruno = ValidacaoNID.AnalisaNID(Anos, False).Single()
        Dim carla = ValidacaoNID.AnalisaNID(Anos, True).Single()

        ValidacaoNID.UpdateDocIdent(5, "123456789ZZ1", bruno, "ana", "10.0.0.1")
        ValidacaoNID.UpdateDocIdentEE(3, "PAS1", bruno, 7, "ana", "10.0.0.1", "g1")
        ValidacaoNID.UpdateDocIdentEE(5, "154203556ZX9", carla, 7, "ana", "10.0.0.1", "g2")

        Assert.Equal("5|123456789ZZ1|3|PAS1", Ler("select ID_TipoDocIdent, OutroDocIdent, IdTipoDocMae, DocIdent_Mae from ident.I_IdentAluno where PK_IdentAluno = 2"))
        Assert.Equal("3|PAS1", Ler("select IdTipoDoc, DocIdent from ident.D_EncarregadoEducacao where PK_EncarregadoEducacao = 2"))
        Assert.Equal("5|154203556ZX9", Ler("select IdTipoDoc, DocIdent from profissional.D_EncarregadoEducacao where PK_EncarregadoEducacao = 10"))
        Assert.Equal("5|154203556ZX9", Ler("select IdTipoDocPai, DocIdent_Pai from ident.I_IdentAluno where PK_IdentAluno = 3"))
        Assert.Empty(ValidacaoNID.AnalisaNID(Anos, False))
    End Sub

    <Fact>
    Public Sub NIF_AnalisesAchamOsNumerosErradosEDuplicados()
        DadosValidacao.Carregar()
        Dim proc = Function(l As List(Of ValidacaoNIFs.ObjValidacaoNif)) Processos(l, Function(x) x.Processo)

        Assert.Equal({101, 104}, proc(ValidacaoNIFs.AnalisaNIFs(Anos, True, True)))
        ' Carla has no tax number: it reads as 0, which is not valid.
        Assert.Equal({102, 103}, proc(ValidacaoNIFs.AnalisaNIFs(Anos, True, False)))
        ' One wrong guardian number in each database; Ana's father's is right.
        Assert.Equal({102, 103, 104}, proc(ValidacaoNIFs.AnalisaNIFs(Anos, False, False)))
    End Sub

    <Fact>
    Public Sub NIF_AtualizacoesGravamONumeroEACopiaDoPaiOuDaMae()
        DadosValidacao.Carregar()
        For Each ee In ValidacaoNIFs.AnalisaNIFs(Anos, False, False)
            ValidacaoNIFs.UpdateNIF(100000070, ee, 7, "ana", "10.0.0.1", "g")
        Next
        ValidacaoNIFs.UpdateNIFAluno(100000070, ValidacaoNIFs.AnalisaNIFs(Anos, True, False).First(Function(x) x.Processo = 102), 7, "ana", "10.0.0.1", "g")

        Assert.Equal("100000070|100000070", Ler("select NIF, (select NIF from profissional.D_EncarregadoEducacao) from recorrente.D_EncarregadoEducacao"))
        Assert.Equal("100000070|123456789", Ler("select string_agg(NIF::text, '|' order by PK_EncarregadoEducacao desc) from ident.D_EncarregadoEducacao"))
        Assert.Equal("100000070|100000070|100000070|100000070", Ler("select (select NFiscal from ident.I_IdentAluno where PK_IdentAluno = 2), " &
            "string_agg(coalesce(NFiscalPAI, NFiscalMAE)::text, '|' order by PK_IdentAluno) from ident.I_IdentAluno where PK_IdentAluno > 1"))
        Assert.Equal({103}, ValidacaoNIFs.AnalisaNIFs(Anos, True, False).Select(Function(x) x.Processo))
    End Sub

    <Fact>
    Public Sub NifCartaoEBilhete_ValidamOFormatoEOsDigitosDeControlo()
        Assert.Equal({True, True, False, False, False, False}, {123456789, 100000070, 123456780, 111111111, 12345678, 0}.Select(Function(n) ValidacaoNIFs.ValidaNIF(n)))
        Assert.Equal({True, True, True, False, False, False}, {"00000000 0 ZZ4", "154203556zx9", "123456789ZZ1", "123456789ZZ2", "00000000 0 ZZ", Nothing}.Select(Function(n) ValidacaoNID.ValidaCC(n)))
        Assert.Equal({True, True, False, False, False}, {"12345678", " 123456789 ", "1234567", "1234567890", "1234567A"}.Select(Function(n) ValidacaoNID.ValidaBI(n)))
    End Sub

End Class
