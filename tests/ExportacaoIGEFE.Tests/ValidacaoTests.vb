Imports Xunit

''' <summary>The identity-number validations, on the students of DadosValidacao, and the class-code check.</summary>
Public Class ValidacaoTests

    ''' <summary>
    ''' Every analysis here reads school year 2023, unless a test passes its own list.
    ''' </summary>
    Private Shared ReadOnly Anos As New List(Of Integer) From {2023}

    ''' <summary>
    ''' Projects process numbers and sorts them, so the assertions do not depend on the order the
    ''' analyses return rows.
    ''' </summary>
    Private Shared Function Processos(Of T)(lista As IEnumerable(Of T), processo As Func(Of T, Integer)) As Integer()
        Return lista.Select(processo).OrderBy(Function(p) p).ToArray()
    End Function

    <Fact>
    Public Sub NID_AnalisesAchamOsDocumentosErradosEDuplicados()
        DadosValidacao.Carregar()
        Dim proc = Function(l As List(Of ValidacaoNID.ObjValidacaoNID)) Processos(l, Function(x) x.Processo)

        ' Bruno's card number and Carla's passport are one number once spaces and case are set aside.
        Assert.Equal({102, 103}, proc(ValidacaoNID.AnalisaDuplicados(Anos, False)))
        ' Each flag value gives a different single process (102 for False, 103 for True); the
        ' update test below relies on this through Single().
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

        ' Type 5 and the card number go into the pupil's own ID_TipoDocIdent and OutroDocIdent, as
        ' the first read-back shows.
        ValidacaoNID.UpdateDocIdent(5, "123456789ZZ1", bruno, "ana", "10.0.0.1")
        ' The guardian update writes the guardian row and also copies type and document into the
        ' pupil's mother columns, because the guardian matched is Bruno's mother.
        ValidacaoNID.UpdateDocIdentEE(3, "PAS1", bruno, 7, "ana", "10.0.0.1", "g1")
        ' Carla's father's citizen card becomes a passport.
        ValidacaoNID.UpdateDocIdentEE(3, "PAS2", carla, 7, "ana", "10.0.0.1", "g2")

        Assert.Equal("5|123456789ZZ1|3|PAS1", Ler("select ID_TipoDocIdent, OutroDocIdent, IdTipoDocMae, DocIdent_Mae from ident.I_IdentAluno where PK_IdentAluno = 2"))
        Assert.Equal("3|PAS1", Ler("select IdTipoDoc, DocIdent from ident.D_EncarregadoEducacao where PK_EncarregadoEducacao = 2"))
        ' Carla's guardian is in the professional D_EncarregadoEducacao, where the type column is
        ' TipoDocumentoIdentificacao; the copy goes to the pupil's father columns.
        Assert.Equal("3|PAS2", Ler("select TipoDocumentoIdentificacao, DocIdent from profissional.D_EncarregadoEducacao where PK_EncarregadoEducacao = 10"))
        Assert.Equal("3|PAS2", Ler("select IdTipoDocPai, DocIdent_Pai from ident.I_IdentAluno where PK_IdentAluno = 3"))
        ' After the three updates, neither analysis finds anything.
        Assert.Empty(ValidacaoNID.AnalisaNID(Anos, False))
        Assert.Empty(ValidacaoNID.AnalisaNID(Anos, True))
    End Sub

    <Fact>
    Public Sub NIF_AnalisesAchamOsNumerosErradosEDuplicados()
        DadosValidacao.Carregar()
        Dim proc = Function(l As List(Of ValidacaoNIFs.ObjValidacaoNif)) Processos(l, Function(x) x.Processo)

        ' The second and third flags change which numbers are checked; with True, True the wrong
        ' ones are 101 and 104.
        Assert.Equal({101, 104}, proc(ValidacaoNIFs.AnalisaNIFs(Anos, True, True)))
        ' Carla has no tax number: it reads as 0, which is not valid.
        Assert.Equal({102, 103}, proc(ValidacaoNIFs.AnalisaNIFs(Anos, True, False)))
        ' One wrong guardian number in each database; Ana's father's is right.
        Assert.Equal({102, 103, 104}, proc(ValidacaoNIFs.AnalisaNIFs(Anos, False, False)))
    End Sub

    <Fact>
    Public Sub NIF_AtualizacoesGravamONumeroEACopiaDoPaiOuDaMae()
        DadosValidacao.Carregar()
        ' Every guardian flagged in any database gets 100000070, a number ValidaNIF accepts in the
        ' check test below.
        For Each ee In ValidacaoNIFs.AnalisaNIFs(Anos, False, False)
            ValidacaoNIFs.UpdateNIF(100000070, ee, 7, "ana", "10.0.0.1", "g")
        Next
        ' Only Bruno's own number is fixed, so Carla (103) remains flagged in the last assertion.
        ValidacaoNIFs.UpdateNIFAluno(100000070, ValidacaoNIFs.AnalisaNIFs(Anos, True, False).First(Function(x) x.Processo = 102), 7, "ana", "10.0.0.1", "g")

        ' Both the recurrent and the professional guardian got the new number.
        Assert.Equal("100000070|100000070", Ler("select NIF, (select NIF from profissional.D_EncarregadoEducacao) from recorrente.D_EncarregadoEducacao"))
        ' In ident only the guardian with the higher key changed; the other keeps 123456789.
        Assert.Equal("100000070|123456789", Ler("select string_agg(NIF::text, '|' order by PK_EncarregadoEducacao desc) from ident.D_EncarregadoEducacao"))
        ' coalesce takes whichever of the father or mother holds a number, so each pupil above key
        ' 1 must show the copied new NIF.
        Assert.Equal("100000070|100000070|100000070|100000070", Ler("select (select NFiscal from ident.I_IdentAluno where PK_IdentAluno = 2), " &
            "string_agg(coalesce(NFiscalPAI, NFiscalMAE)::text, '|' order by PK_IdentAluno) from ident.I_IdentAluno where PK_IdentAluno > 1"))
        Assert.Equal({103}, ValidacaoNIFs.AnalisaNIFs(Anos, True, False).Select(Function(x) x.Processo))
    End Sub

    <Fact>
    Public Sub NifCartaoEBilhete_ValidamOFormatoEOsDigitosDeControlo()
        ' 123456789 and 100000070 pass; changing the last digit (123456780) fails, and so do
        ' 111111111, an eight-digit number and 0.
        Assert.Equal({True, True, False, False, False, False}, {123456789, 100000070, 123456780, 111111111, 12345678, 0}.Select(Function(n) ValidacaoNIFs.ValidaNIF(n)))
        ' Spaces and letter case in the card number do not matter; a different final digit or a
        ' missing one fails, and Nothing gives False rather than throwing.
        Assert.Equal({True, True, True, False, False, False}, {"00000000 0 ZZ4", "154203556zx9", "123456789ZZ1", "123456789ZZ2", "00000000 0 ZZ", Nothing}.Select(Function(n) ValidacaoNID.ValidaCC(n)))
        ' After trimming, eight or nine digits pass; seven, ten or a letter fail.
        Assert.Equal({True, True, False, False, False}, {"12345678", " 123456789 ", "1234567", "1234567890", "1234567A"}.Select(Function(n) ValidacaoNID.ValidaBI(n)))
    End Sub

    <Fact>
    Public Sub NISS_AnalisesListamOsInvalidosEAsAtualizacoesGravamNosENoPaiOuMae()
        DadosValidacao.Carregar()
        Dim bruno = ValidacaoNISS.AnalisaNISSs(Anos, True).Single()
        Dim carla = ValidacaoNISS.AnalisaNISSs(Anos, False).Single()
        ' Only numbers under document type 5 are checked: Bruno's mother's "1" (type 1) is not listed.
        Assert.Equal((102, 103), (bruno.Processo, carla.Processo))

        ' UpdateNISSAluno writes the pupil's SubsidioNumero; UpdateNISS writes the guardian's niss
        ' and copies it to the pupil's mother column for Bruno and father column for Carla.
        ValidacaoNISS.UpdateNISSAluno("12345678902", bruno, 7, "ana", "10.0.0.1", "g")
        ValidacaoNISS.UpdateNISS("12345678903", bruno, 7, "ana", "10.0.0.1", "g")
        ValidacaoNISS.UpdateNISS("12345678904", carla, 7, "ana", "10.0.0.1", "g")

        Assert.Equal("12345678902|12345678903|12345678903", Ler("select SubsidioNumero, NissMae, (select niss from ident.D_EncarregadoEducacao where PK_EncarregadoEducacao = 2) from ident.I_IdentAluno where PK_IdentAluno = 2"))
        Assert.Equal("12345678904|12345678904", Ler("select NissPai, (select Niss from profissional.D_EncarregadoEducacao) from ident.I_IdentAluno where PK_IdentAluno = 3"))
        ' Concat checks both analyses together, and both must now be empty.
        Assert.Empty(ValidacaoNISS.AnalisaNISSs(Anos, True).Concat(ValidacaoNISS.AnalisaNISSs(Anos, False)))
    End Sub

    <Fact>
    Public Sub SNS_AnalisesListamOsInvalidosEAsAtualizacoesGravamNosENoPaiOuMae()
        DadosValidacao.Carregar()
        ' Bruno's number starts with eight zeros, Carla's father's with seven.
        Dim bruno = ValidacaoSNS.AnalisaSNSs(Anos, True).Single()
        Dim carla = ValidacaoSNS.AnalisaSNSs(Anos, False).Single()
        Assert.Equal((102, 103), (bruno.Processo, carla.Processo))

        ' Same pattern as NISS: the pupil's own number goes to N_BENEF, and the guardian's goes to
        ' the guardian row and to SnsMae or SnsPai.
        ValidacaoSNS.UpdateSNSAluno("223456789", bruno, 7, "ana", "10.0.0.1", "g")
        ValidacaoSNS.UpdateSNS("323456789", bruno, 7, "ana", "10.0.0.1", "g")
        ValidacaoSNS.UpdateSNS("423456789", carla, 7, "ana", "10.0.0.1", "g")

        Assert.Equal("223456789|323456789|323456789", Ler("select N_BENEF, SnsMae, (select sns from ident.D_EncarregadoEducacao where PK_EncarregadoEducacao = 2) from ident.I_IdentAluno where PK_IdentAluno = 2"))
        Assert.Equal("423456789|423456789", Ler("select SnsPai, (select Sns from profissional.D_EncarregadoEducacao) from ident.I_IdentAluno where PK_IdentAluno = 3"))
        ' Both analyses are empty once the three numbers are replaced.
        Assert.Empty(ValidacaoSNS.AnalisaSNSs(Anos, True).Concat(ValidacaoSNS.AnalisaSNSs(Anos, False)))
    End Sub

    <Fact>
    Public Sub Analises_LeemOsAnosPedidosTambemNasOutrasBases()
        DadosValidacao.Carregar()
        ' Only the professional and recurrent classes are of 2022, a year other than the current one.
        Db.Run("update profissional.M_Turma set AnoLectivo = 2022")
        Db.Run("update recorrente.M_Turma set AnoLectivo = 2022")
        Dim anos2022 As New List(Of Integer) From {2022}

        ' Under 2022, 103 is still found through her professional guardian, and for NIFs 104 as
        ' well; pupils reached only through regular classes drop out.
        Assert.Equal({103}, ValidacaoNID.AnalisaNID(anos2022, True).Select(Function(x) x.Processo))
        Assert.Equal({103, 104}, Processos(ValidacaoNIFs.AnalisaNIFs(anos2022, False, False), Function(x) x.Processo))
        Assert.Equal({103}, ValidacaoNISS.AnalisaNISSs(anos2022, False).Select(Function(x) x.Processo))
        Assert.Equal({103}, ValidacaoSNS.AnalisaSNSs(anos2022, False).Select(Function(x) x.Processo))
    End Sub

    <Fact>
    Public Sub Turmas_ListaAsTurmasSemCodigoIgefeESoltaAsLinhasSemCodigoRepetidas()
        Db.Reset()
        ' The shared flag is set before the analysis; professional classes 51 and 52 then show up
        ' in the result.
        SharedVars.temProfissional = True
        ' Regular: 1 coded, 2 uncoded, 3 with no row, 4 uncoded only at level 0 beside a coded level, 5 of another year.
        For Each t In {1, 2, 3, 4, 5}
            Db.Row("regular.M_Turma", "PK_Turma, AnoLectivo", t, If(t = 5, 2022, 2023))
        Next
        Const misi = "FK_Turma, FK_MatrizCurricular, AppItem, FK_Nivel, Igefe, ExportarParaMISI"
        ' Tuples are (class, matrix, AppItem, FK_Nivel, Igefe); AppItem 2 rows belong to regular
        ' classes and AppItem 1 rows to professional ones.
        For Each r In {(1, 0, 2, 5, "{""c"":1}"), (2, 0, 2, 5, Nothing), (4, 0, 2, Nothing, "{}"), (4, 0, 2, 5, "{""c"":4}"),
                       (50, 2000, 1, 0, "{""c"":50}"), (50, 2000, 1, 0, ""), (51, 2001, 1, 0, "{}")}
            Db.Row("regular.D_DisciplinaTurmaMISI", misi, r.Item1, r.Item2, r.Item3, r.Item4, r.Item5, 1)
        Next
        ' Professional: 50 coded with an uncoded twin, 51 uncoded, 52 with no row, 53 with no hours.
        For Each t In {50, 51, 52, 53}
            Db.Row("profissional.M_Turma", "PK_Turma, AnoLectivo", t, 2023)
            ' Class t gets distribution t on matrix t + 1950, so class 50 maps to 2000 and 51 to
            ' 2001, matching the code rows above.
            Db.Row("profissional.C_DistribuicaoCurricular", "PK_DistribuicaoCurricular, FK_MatrizCurricular", t, t + 1950)
            ' Class 53 has CargaHoraria 0 and is not reported, although it has no code row.
            Db.Row("profissional.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_DistribuicaoCurricular, CargaHoraria", t, t, t, If(t = 53, 0, 100))
        Next

        Dim turmas = ValidacaoTurmas.Analisa(New List(Of Integer) From {2023})

        ' Reported as class:App are regular 2 (null Igefe) and 3 (no row), and professional 51
        ' ("{}") and 52 (no row); class 4 passes through its coded level, and class 5 is of 2022.
        Assert.Equal({"2:2", "3:2", "51:1", "52:1"}, turmas.Select(Function(x) $"{x.IdTurma}:{CInt(x.App)}").OrderBy(Function(x) x))
        ' Among AppItem 1 rows, class 50's uncoded twin gets FK_Turma -50 and ModifiedBY set to
        ' the analysis name, while 51's only row is kept.
        Assert.Equal("50|-50|51|ValidacaoTurmas - Analisa", Ler("select string_agg(FK_Turma::text, '|' order by PK_DisciplinaTurmaMISI), max(ModifiedBY) from regular.D_DisciplinaTurmaMISI where AppItem = 1"))
    End Sub

End Class
