Imports InovarMais.Core

''' <summary>
''' Four students of 2023 for the identity-number validations: Ana and Bruno in a regular class,
''' Carla in the professional class and Duarte in the recurrent one, each with a guardian in the
''' database of the enrolment (Ana's father and Carla's father, Bruno's and Duarte's mothers).
''' Ana's and her father's numbers are right; each of the others has wrong ones.
''' </summary>
Public Module DadosValidacao

    Public Sub Carregar()
        Db.Reset()
        SharedVars.AnoLetivo = 2023
        SharedVars.temProfissional = True
        SharedVars.temRecorrente = True
        Const aluno = "PK_IdentAluno, NumeroProcesso, NOME, ID_TipoDocIdent, OutroDocIdent, NFiscal, SubsidioNumero, N_BENEF"
        Db.Row("ident.I_IdentAluno", aluno, 1, 101, "Ana", 5, "00000000 0 ZZ4", 123456789, "12345678901", "123456789")
        Db.Row("ident.I_IdentAluno", aluno, 2, 102, "Bruno", 5, "123456789ZZ2", 123456780, "123", "000000001")
        Db.Row("ident.I_IdentAluno", aluno, 3, 103, "Carla", 3, "123456789 zz2", Nothing, Nothing, Nothing)
        Db.Row("ident.I_IdentAluno", aluno, 4, 104, "Duarte", 3, "P77", 123456789, Nothing, Nothing)
        Const ee = "PK_EncarregadoEducacao, Nome, Tipo, IdTipoDoc, DocIdent, NIF, niss, sns"
        Db.Row("ident.D_EncarregadoEducacao", ee, 1, "Pai da Ana", 1, 5, "00000000 0 ZZ4", 123456789, "12345678901", "123456789")
        Db.Row("ident.D_EncarregadoEducacao", ee, 2, "Mãe do Bruno", 2, 1, "12345678", 111111111, "1", "1")
        Db.Row("profissional.D_EncarregadoEducacao", ee.Replace("IdTipoDoc", "TipoDocumentoIdentificacao"), 10, "Pai da Carla", 1, 5, "00000000 0 ZZ5", 111111111, "12", "00000001234")
        Db.Row("recorrente.D_EncarregadoEducacao", "PK_EncarregadoEducacao, Nome, Tipo, IdTipoDoc, NIF", 20, "Mãe do Duarte", 2, 1, 111111111)

        Db.Row("regular.M_Turma", "PK_Turma, AnoLectivo", 1, 2023)
        For Each m In {(1, 1), (2, 2)}
            Db.Row("regular.M_Matricula", "PK_Matricula, FK_Aluno, FK_Turma, FK_EncarregadoEducacao, FK_SituacaoDaMatricula", m.Item1, m.Item1, 1, m.Item2, 1)
        Next
        ' Schema, class, offer, student (and enrolment), guardian.
        For Each s In {("profissional", 50, 60, 3, 10), ("recorrente", 70, 80, 4, 20)}
            Db.Row(s.Item1 & ".M_Turma", "PK_Turma, AnoLectivo", s.Item2, 2023)
            Db.Row(s.Item1 & ".M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma", s.Item3, s.Item2)
            Db.Row(s.Item1 & ".M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", s.Item3, s.Item3)
            Db.Row(s.Item1 & ".M_Matricula", "PK_Matricula, FK_Aluno, EncarregadoEducacao", s.Item4, s.Item4, s.Item5)
            Db.Row(s.Item1 & ".M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", s.Item4, s.Item4, s.Item3, 1)
        Next
    End Sub

    ''' <summary>The first row sql selects, its values joined with "|".</summary>
    Public Function Ler(sql As String) As String
        Return String.Join("|", InovarMais.Core.SQL.Q([Shared].BdItem.Ident, sql).Rows(0).ItemArray)
    End Function

End Module
