''' <summary>
''' One school year (2023) of rows in the five schemas, shared by the export tests: regular classes
''' in two schools (class 2 grouped under class 1), a professional and a recurrent class, their
''' teachers and students.
''' </summary>
Public Module Dados

    ''' <summary>
    ''' Loads the shared rows, then builds the v1 export whose header values (2023, "123456", 15
    ''' January 2024, "1.0", "SW") the tests assert.
    ''' </summary>
    Public Function Exportacao() As Exportacao
        Carregar()
        Return New Exportacao(2023, "123456", New Date(2024, 1, 15), "1.0", True, True, False, "SW")
    End Function

    Private Sub Carregar()
        ' Truncates all five schemas, so every call starts from these rows only.
        Db.Reset()
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 10, "401234")
        Db.Row("ident.D_EscolasAgrupamento", "PK_EscolaAgrupamento, CodigoEscolaMISI", 20, "405678")
        ' Tuples are year id, designation and short name. Year 11 gives ano_esc 7 and class codes
        ' such as "REG_1-7A".
        For Each a In {(11, "7", "7ºano"), (12, "8", "8ºano"), (14, "10", "10ºano")}
            Db.Row("ident.D_NomeAnoEscolar", "PK_NomeAnoEscolar, Designacao, NomeAbreviadoParaTurma", a.Item1, a.Item2, a.Item3)
        Next
        Db.Row("ident.D_Professor", "PK_Professor, NumeroContribuinte, Nome", 900, "123456789", "Professora")
        Db.Row("ident.D_Professor", "PK_Professor, NumeroContribuinte, Nome", 901, "987654321", "Professor")
        Db.Row("ident.D_AnoLectivo", "FK_Escola, Ano, P3DataFim", 1, 2023, New Date(2024, 6, 30))

        ' Regular: classes 1, 2 (grouped under 1) and 4 in school 10, class 3 in school 20.
        For Each t In {(1, 10, 11, "A"), (2, 10, 11, "B"), (3, 20, 14, "C"), (4, 10, 12, "D")}
            Db.Row("regular.M_Turma", "PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo", t.Item1, t.Item2, t.Item3, t.Item4, 2023)
        Next
        ' Courses 100 and 102 (level 4) are expected as cycle B3, and course 101 (level 5) as S.
        For Each c In {(100, 4, "Básico"), (101, 5, "Ciências"), (102, 4, "Básico B")}
            Db.Row("regular.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", c.Item1, c.Item2, c.Item3)
        Next
        For Each d In {500, 501, 502}
            Db.Row("regular.C_Disciplina", "PK_Disciplina, NomeExtenso", d, "Disciplina " & d)
        Next
        ' Subject 500 is reached through matrix rows 1000 and 1003, yet the curricular plan must
        ' list it once.
        For Each m In {(1000, 100, 500), (1001, 100, 501), (1002, 101, 502), (1003, 102, 500)}
            Db.Row("regular.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", m.Item1, m.Item2, m.Item3)
        Next
        ' Offer (and its shift) id, class, matrix row, ministry subject code, weekly load.
        For Each o In {(1, 1, 1000, 2001, 4), (2, 1, 1001, 2002, 2), (3, 2, 1000, 2001, 4), (4, 3, 1002, 3001, 3), (5, 4, 1003, 2001, 4)}
            Db.Row("regular.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular, CargaHorariaSemanal", o.Item1, o.Item2, o.Item3, o.Item5)
            Db.Row("regular.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", o.Item1, o.Item1)
            Db.Row("regular.D_DisciplinaTurmaMISI", "FK_Turma, FK_MatrizCurricular, AppItem, CodigoMISI, ParametroDisciplinaMISI, ExportarParaMISI",
                   o.Item2, o.Item3, 2, o.Item4, If(o.Item4 = 3001, "P1", Nothing), 1)
        Next
        ' Teacher 900 holds shifts 1, 3 and 5 (classes 1, 2, 4), all with code 2001 and weekly
        ' load 4. The professor export therefore gives one lesson with n_tl 4.
        For Each turno In {1, 3, 5}
            Db.Row("regular.M_OfertaProfessor", "FK_OfertaTurno, FK_Professor, Inicio, Fim", turno, 900, New Date(2023, 9, 15), New Date(2024, 6, 30))
        Next
        Db.Row("regular.C_TipoDisciplinaSecundario", "Pk_TipoDisciplina, Designacao", 1, "Formação Específica")
        ' Links class 3's matrix row 1002 to this type, which the exports show as formacao FE.
        Db.Row("regular.C_CorrespondenciaTipoDisciplinasSecundario", "Fk_MatrizCurricular, Fk_TipoDisciplina", 1002, 1)
        ' Class 2 is grouped under class 1, so exports list class 1 in its place.
        Db.Row("regular.D_TurmaAgrupadaParaMISI", "FK_TurmaAgrupada, FK_TurmaPrincipal, Regular", 2, 1, 1)
        ' Only class 1 has a minutes entry. The tests expect drc_tl 50 for it and 45 for class 3,
        ' which has none.
        Db.Row("regular.D_DadosExtraTurma", "FK_Turma, Chave, Valor", 1, 9, "{""NumMinutos"":50}")

        ' Professional: class 50 with no school of its own, taught by teacher 901.
        Db.Row("misi.Escolas_MISI", "PK_EscolaMISI", 1)
        ' Class 50 has no school of its own, and the tests expect it under code 409999.
        Db.Row("profissional.D_Escola", "Cod_Escola, FK_EscolaMISI", 409999, 1)
        ' Sixty minutes per lesson give the professional class drc_tl 60.
        Db.Row("profissional.D_AnoLectivo", "Ano, NumMinutosTempoLetivo", 2023, 60D)
        Db.Row("profissional.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 50, 15, "TP", 2023)
        Db.Row("profissional.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", 200, 5, "Informática")
        Db.Row("profissional.C_Disciplina", "PK_Disciplina, Cod_MISI, NomeExtenso", 600, 4001, "Programação")
        Db.Row("profissional.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_ComponenteFormacao", 2000, 200, 600, 9)
        Db.Row("profissional.C_DistribuicaoCurricular", "PK_DistribuicaoCurricular, FK_MatrizCurricular", 3000, 2000)
        ' CargaHoraria 100 is the n_tl expected for teacher 901's professional lesson.
        Db.Row("profissional.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_DistribuicaoCurricular, CargaHoraria", 60, 50, 3000, 100)
        Db.Row("profissional.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", 60, 60)
        Db.Row("profissional.M_ProfessorTurno", "FK_OfertaTurno, FK_Professor, Inicio, Fim", 60, 901, New Date(2023, 9, 15), New Date(2024, 6, 30))

        ' Recurrent: class 70, also taught by teacher 900.
        Db.Row("recorrente.D_Escola", "CodigoEscola", 408888)
        ' Year 16 gives the class code "REC_70-12R1".
        Db.Row("recorrente.M_Turma", "PK_Turma, FK_Ano, Designacao, AnoLectivo", 70, 16, "R1", 2023)
        Db.Row("recorrente.C_Curso", "PK_Curso, FK_NivelEnsino, Nome", 300, 5, "Recorrente")
        Db.Row("recorrente.C_Disciplina", "PK_Disciplina, Cod_MISI, NomeExtenso", 700, 5001, "Filosofia")
        Db.Row("recorrente.C_MatrizCurricular", "PK_MatrizCurricular, FK_Curso, FK_Disciplina", 4000, 300, 700)
        Db.Row("recorrente.M_OfertaCurricular", "PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular, CargaHoraria", 80, 70, 4000, 3)
        Db.Row("recorrente.M_OfertaTurno", "PK_OfertaTurno, FK_OfertaCurricular", 80, 80)
        Db.Row("recorrente.M_ProfessorTurno", "FK_OfertaTurno, FK_Professor, Inicio, Fim", 80, 900, New Date(2023, 10, 1), New Date(2024, 6, 30))

        ' Students: Ana (regular, with a guardian, a passport and a postal code), Bruno (secondary,
        ' with a per-student subject parameter), Duarte (regular, dropped out) and Carla (professional).
        Db.Row("misi.T_Codigos_Postais", "Id, Codigo, CP3, Localidade", 7, "123", "45", "Lisboa")
        ' The trailing space in "PT " is expected trimmed to "PT".
        Db.Row("misi.Nacionalidade_Misi", "PK_NacionalidadeMISI, Sigla", 5, "PT ")
        Db.Row("misi.Nacionalidade_Misi", "PK_NacionalidadeMISI, Sigla", 6, "BR")
        Const aluno = "PK_IdentAluno, NumeroProcesso, NOME, SEXO, ID_Nacionalidade, ID_Codigo_Postal, ID_TipoDocIdent, OutroDocIdent, Nascimento, NFiscal, ID_IGEFE"
        ' Ana has both a NIF and a document, so both are exported. Bruno lacks a NIF, so his
        ' document is sent. Carla's "0" is sent empty, and Duarte's document is dropped beside his
        ' NIF.
        Db.Row("ident.I_IdentAluno", aluno, 1, 1001, "Ana", "F", 5, 7, 3, "X123", New Date(2012, 3, 4), 234567890, "IG1")
        Db.Row("ident.I_IdentAluno", aluno, 2, 1002, "Bruno", "M", 6, Nothing, 2, "C55", New Date(2008, 5, 6), Nothing, "IG2")
        Db.Row("ident.I_IdentAluno", aluno, 3, 1003, "Carla", "F", 5, 7, 1, "0", New Date(2007, 1, 2), 245678901, Nothing)
        Db.Row("ident.I_IdentAluno", aluno, 4, 1004, "Duarte", "M", 5, 7, 2, "C77", New Date(2011, 7, 8), 255555555, Nothing)
        ' This guardian's mobile and email are the contato_ee and email_ee expected for Ana.
        Db.Row("ident.D_EncarregadoEducacao", "PK_EncarregadoEducacao, Nome, NIF, Telefone, telemovel, DocIdent, Email", 1, "Mãe", 198765432, "212345678", "912345678", "12345678", "mae@x.pt")
        Const matricula = "PK_Matricula, FK_Aluno, FK_Turma, FK_EncarregadoEducacao, FK_Nivel, FK_SituacaoDaMatricula, DataMatricula, DataSituacaoDaMatricula, AlunoComNEE, EscalaoAse, IDMatriculaMISI, TransitaExtenso"
        Db.Row("regular.M_Matricula", matricula, 1, 1, 1, 1, 11, 1, New Date(2023, 9, 1), Nothing, 1, "1A", "M1", "Transita")
        Db.Row("regular.M_Matricula", matricula, 2, 2, 3, Nothing, 14, 1, New Date(2023, 9, 2), Nothing, 0, Nothing, "M2", Nothing)
        ' Duarte's situation 10 dated 1 February 2024 is expected as AB with date 01022024.
        Db.Row("regular.M_Matricula", matricula, 3, 4, 1, Nothing, 11, 10, New Date(2023, 9, 1), New Date(2024, 2, 1), 0, "B", "M3", Nothing)
        ' Tuples are line, enrolment and shift: Ana on shifts 1 and 2, Bruno on 4, Duarte on 1.
        For Each l In {(1, 1, 1), (2, 1, 2), (3, 2, 4), (4, 3, 1)}
            Db.Row("regular.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", l.Item1, l.Item2, l.Item3, 1)
        Next
        Db.Row("regular.M_LinhaMatriculaNotas", "PK_LinhaMatriculaNota, FK_LinhaMatricula", 1, 3)
        Db.Row("regular.M_LinhaMatriculaNotasSecundario", "Fk_LinhaMatriculaNotas, FK_Avaliacao", 1, 3)
        ' The select picks up the PK_DisciplinaTurmaMISI of class 3's ministry subject row, which
        ' the earlier insert did not set. This gives Bruno param_misi PARAM_ALUNO in place of the
        ' class's P1.
        Db.Run("insert into regular.D_DisciplinaTurmaMISIAluno (FK_DisciplinaTurmaMISI, FK_Matricula, NomeParametro) " &
               "select PK_DisciplinaTurmaMISI, @p0, @p1 from regular.D_DisciplinaTurmaMISI where FK_Turma = @p2", 2, "PARAM_ALUNO", 3)
        Db.Row("profissional.C_SituacaoMatricula", "PK_SituacaoMatricula, Codigo", 5, "AB")
        ' With mobile "n/d", the landline 221234567 is expected as contato_ee, and AB12CD as a CAC
        ' document.
        Db.Row("profissional.D_EncarregadoEducacao", "PK_EncarregadoEducacao, Nome, NIF, Telefone, telemovel, DocIdent, Email", 5, "Pai", 211111111, "221234567", "n/d", "AB12CD", "pai@x.pt")
        ' The enrolment date 10 September 2023 becomes Carla's dt_avrb 10092023.
        Db.Row("profissional.M_Matricula", "PK_Matricula, FK_Aluno, EncarregadoEducacao, EscalaoAse, DataMatricula", 10, 3, 5, "C", New Date(2023, 9, 10))
        Db.Row("profissional.M_LinhaMatricula", "PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula", 10, 10, 60, 1)
    End Sub

End Module
