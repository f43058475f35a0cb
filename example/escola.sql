-- A small school for the example (README): school 1 (code 123456) of school group 401234, year
-- 2023-24, class 7.º A with Mathematics, two students, a teacher's summary of January 2024, the
-- class's three periods and a test.
insert into ident.D_Escola (PK_Escola, Nif, CodigoEscola) values (1, 600000001, '123456');
insert into ident.D_AnoLectivo (FK_Escola, Ano, P1DataFim, P2DataFim, P3DataFim) values (1, 2023, '2023-12-15', '2024-03-22', '2024-06-14');
insert into ident.D_EscolasAgrupamento (PK_EscolaAgrupamento, CodigoEscolaMISI) values (10, '401234');
insert into ident.D_NomeAnoEscolar (PK_NomeAnoEscolar, Designacao) values (11, '7');
insert into misi.Nacionalidade_Misi (PK_NacionalidadeMISI, Sigla) values (5, 'PT');
insert into misi.T_Codigos_Postais (Id, Codigo, CP3, Localidade) values (7, '1000', '001', 'Lisboa');
insert into ident.I_IdentAluno (PK_IdentAluno, NumeroProcesso, NOME, SEXO, ID_Nacionalidade, ID_NaturalidadePais, ID_Codigo_Postal,
    ID_TipoDocIdent, OutroDocIdent, Nascimento, NFiscal, RESIDENCIA, ID_IGEFE) values
    (1, 1001, 'Ana Silva', 'F', 5, 5, 7, 5, '11111111 1ZZ2', '2012-03-04', 234567890, 'Rua A, 1', 'ME00000101'),
    (2, 1002, 'Rui Costa', 'M', 5, 5, 7, 5, '22222222 3XY4', '2012-05-06', 245678901, 'Rua B, 2', 'ME00000102');
insert into ident.D_Professor (PK_Professor, NumeroContribuinte, Nome) values (7, '123456789', 'Rita Sousa');

insert into regular.M_Turma (PK_Turma, FK_Escola, FK_Ano, Designacao, AnoLectivo) values (1, 10, 11, 'A', 2023);
insert into regular.C_Curso (PK_Curso, FK_NivelEnsino, Codigo_Interno) values (100, 4, '1');
insert into regular.C_Disciplina (PK_Disciplina, NomeExtenso) values (500, 'Matemática');
insert into regular.C_MatrizCurricular (PK_MatrizCurricular, FK_Curso, FK_Disciplina, FK_GrupoOpcaoDisciplinar) values (1000, 100, 500, 0);
insert into regular.M_OfertaCurricular (PK_OfertaCurricular, FK_Turma, FK_MatrizCurricular) values (1, 1, 1000);
insert into regular.M_OfertaTurno (PK_OfertaTurno, FK_OfertaCurricular) values (1, 1);
insert into regular.D_DisciplinaTurmaMISI (FK_Turma, FK_MatrizCurricular, AppItem, Igefe, ExportarParaMISI) values
    (1, 1000, 2, '{"cod_disciplina":"91","des_disciplina":"Matemática"}', 1);
insert into regular.M_Matricula (PK_Matricula, FK_Aluno, FK_Nivel, FK_SituacaoDaMatricula, DataMatricula) values
    (1, 1, 11, 1, '2023-09-01'), (2, 2, 11, 1, '2023-09-01');
insert into regular.M_LinhaMatricula (PK_LinhaMatricula, FK_Matricula, FK_OfertaTurno, FK_SituacaoMatricula) values (1, 1, 1, 1), (2, 2, 1, 1);
insert into regular.M_LinhaMatriculaNotas (PK_LinhaMatriculaNota, FK_LinhaMatricula, Nota1P) values (1, 1, '4'), (2, 2, '3');
insert into regular.p_professorsumario (pk_professorsumario, FK_Professor, FK_OfertaTurno, DataSumario, HoraInicio, HoraTermo,
    DescricaoSumario, DataGravacao) values (1, 7, 1, '2024-01-10', '10:00', '10:50', 'Frações', '2024-01-10 11:00');
insert into regular.M_MatriculaFalta (fk_linhamatricula, fk_tipofalta, datafalta, horainicio, HoraTermo) values (2, 4, '2024-01-10', '10:00', '10:50');
insert into regular.D_DadosExtraTurma (FK_Turma, Chave, Valor) values (1, 10,
    '{"Inicio1P":"2023-09-12","Fim1P":"2023-12-15","Inicio2P":"2024-01-03","Fim2P":"2024-03-22","Inicio3P":"2024-04-08","Fim3P":"2024-06-14"}');
insert into regular.p_professorteste (FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, AplicacaoOrigem, FK_Professor, Data, DescricaoInstrumento)
    values (1, 500, 0, 2, 7, '2024-02-05', 'Teste');
