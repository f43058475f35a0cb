-- Stand-in for the system's SQL Server databases: one PostgreSQL schema per database role
-- (regular 2, profissional 1, ident 9, misi 10, recorrente 14), with the tables and columns the
-- library's SQL reads. Names are unquoted, so they fold to lower case as SQL Server's
-- case-insensitive names matched; "bit" flags are smallint so "= 1" works. Loading it again
-- starts from empty tables.
drop schema if exists regular, profissional, recorrente, ident, misi cascade;
create schema regular;
create schema profissional;
create schema recorrente;
create schema ident;
create schema misi;

-- T-SQL functions the library's SQL calls.
create or replace function public.isnull(anycompatible, anycompatible) returns anycompatible
    language sql immutable as 'select coalesce($1, $2)';
create or replace function public.getdate() returns timestamp language sql as 'select localtimestamp';
create or replace function public.year(timestamp) returns int language sql immutable as 'select extract(year from $1)::int';
create or replace function public.month(timestamp) returns int language sql immutable as 'select extract(month from $1)::int';

-- Regular database.
set search_path = regular;
create table M_Turma (PK_Turma int primary key, FK_Escola int, FK_Ano int, Designacao varchar(50), AnoLectivo int);
create table C_Curso (PK_Curso int primary key, FK_NivelEnsino int, Nome varchar(200), Codigo_Interno varchar(20));
create table C_Disciplina (PK_Disciplina int primary key, NomeExtenso varchar(200));
create table C_MatrizCurricular (PK_MatrizCurricular int primary key, FK_Curso int, FK_Disciplina int, FK_GrupoOpcaoDisciplinar int);
create table M_OfertaCurricular (PK_OfertaCurricular int primary key, FK_Turma int, FK_MatrizCurricular int, CargaHorariaSemanal int);
create table M_OfertaTurno (PK_OfertaTurno int primary key, FK_OfertaCurricular int);
create table M_OfertaProfessor (FK_OfertaTurno int, FK_Professor int, Inicio date, Fim date);
create table D_DisciplinaTurmaMISI (PK_DisciplinaTurmaMISI serial primary key, FK_MatrizCurricular int, FK_Turma int, AppItem int,
    FK_Nivel int, Igefe text, CodigoMISI int, ParametroDisciplinaMISI varchar(100), ExportarParaMISI smallint default 0,
    ModifiedON timestamp, ModifiedBY varchar(100));
create table D_DisciplinaTurmaMISIAluno (FK_DisciplinaTurmaMISI int, FK_Matricula int, NomeParametro varchar(100), Igefe text);
create table C_CorrespondenciaTipoDisciplinasSecundario (Fk_MatrizCurricular int, Fk_TipoDisciplina int);
create table C_TipoDisciplinaSecundario (Pk_TipoDisciplina int primary key, Designacao varchar(100));
create table D_TurmaAgrupadaParaMISI (FK_TurmaAgrupada int, FK_TurmaPrincipal int, Regular smallint default 0,
    Profissional smallint default 0, Recorrente smallint default 0);
create table D_DadosExtraTurma (FK_Turma int, Chave int, Valor text);
create table D_Log (PK_Log serial primary key, Utilizador varchar(255), IP varchar(50), Accao varchar(255), Texto text, Dados text,
    Extra text, CreatedOn timestamp);
create table M_Matricula (PK_Matricula int primary key, FK_Aluno int, FK_Turma int, FK_EncarregadoEducacao int, FK_Nivel int,
    FK_SituacaoDaMatricula int, DataMatricula date, DataSituacaoDaMatricula date, AlunoComNEE smallint default 0,
    EscalaoAse varchar(10), IDMatriculaMISI varchar(50), TransitaExtenso varchar(50), ExportaAlunoMISI smallint default 1,
    NivelPIEF int, AlunoPIEF smallint default 0);
create table M_LinhaMatricula (PK_LinhaMatricula int primary key, FK_Matricula int, FK_OfertaTurno int, FK_SituacaoMatricula int, DataSituacao date);
create table M_LinhaMatriculaNotas (PK_LinhaMatriculaNota int primary key, FK_LinhaMatricula int, Nota1P varchar(10), Nota2P varchar(10),
    Nota3P varchar(10), NotaCF varchar(10));
create table M_LinhaMatriculaNotasSecundario (Fk_LinhaMatriculaNotas int, FK_Avaliacao int, Nota_CFD varchar(10));
create table Avaliacao (NotaId int, Disciplina varchar(100), Modulo varchar(20), Turma varchar(20), Momento int, Data date,
    Actividade varchar(50), AnoLectivo int, AplicacaoOrigem int);
create table AvaliacaoNotas (Id int primary key, Aluno varchar(20), Valor varchar(10));
create table C_MatrizModuloVocacional (PK_MatrizModuloVocacional int primary key, FK_MatrizCurricular int, Cod varchar(20));
create table V_LinhaMatriculaModuloVocacional (FK_LinhaMatricula int, FK_MatrizModuloVocacional int);
create table M_Exame (FK_Matricula int, FK_Disciplina int, NotaFinal varchar(10));
create table D_TurmaIgefe (IdTurma int, AppItem int, Codigo varchar(20));
create table M_AvaliacaoMatriculaTurma (FK_Turma int, FK_Matricula int, FK_AvaliacaoMatricula int);
create table D_SubSistema (Codigo varchar(20) primary key, Activo smallint default 1);
create table D_ModelPersistence (Chave varchar(100) primary key, Modelo text, ModifiedOn timestamp);
create table ExportacaoIGEFE (Pk_ExportacaoIGEFE serial primary key, Fk_Escola int, Ano int, CodigoEscolaAgrupamento varchar(20),
    CreatedOn timestamp, CreatedBy varchar(255), ModifiedOn timestamp, ModifiedBy varchar(255));
create table ExportacaoIGEFELog (Pk_ExportacaoIGEFELog serial primary key, Fk_ExportacaoIGEFE int, VersaoSoftware varchar(50),
    NomeFicheiro varchar(255), EnderecoIP varchar(50), Utilizador varchar(255), RelatorioEnvioFicheiro text,
    EnviouFicheiro smallint default 0, EnvioComSucesso smallint default 0, Ficheiro bytea, RelatorioErros bytea,
    CreatedOn timestamp, CreatedBy varchar(255));
create table ExportacaoFinalistasIGEFELog (Id serial primary key, IdEscola int, AnoLetivo int, VersaoSoftware varchar(50),
    Enviou smallint default 0, EnviouComSucesso smallint default 0, RelatorioEnvioFicheiro text, Erro text, Dados bytea,
    RelatorioEnvio bytea, Utilizador varchar(255), IP varchar(50), CreatedOn timestamp, CreatedBy varchar(255), DeletedOn timestamp);
-- Lessons: the dated timetable slots of each shift and teacher, the teachers' summaries (with the
-- flag of the lesson's attendance being taken) and the pupils' absences per lesson.
create table M_Horario (FK_OfertaTurno int, FK_Professor int, Dia date, HoraInicio varchar(5), HoraTermo varchar(5));
create table p_professorsumario (pk_professorsumario int primary key, FK_Professor int, FK_OfertaTurno int, DataSumario date,
    HoraInicio varchar(5), HoraTermo varchar(5), DescricaoSumario text, DataGravacao timestamp, PresencasRegistadas smallint default 0);
create table M_MatriculaFalta (fk_linhamatricula int, fk_tipofalta int, datafalta date, horainicio varchar(5), HoraTermo varchar(5));
create table p_professorteste (FK_Turma int, FK_Disciplina int, FK_GrupoOpcaoDisciplinar int, FK_TipoDisciplina int, AplicacaoOrigem int,
    FK_Professor int, Data date, DescricaoInstrumento varchar(200));

-- Professional database.
set search_path = profissional;
create table M_Turma (PK_Turma int primary key, FK_Ano int, Designacao varchar(50), FK_EscolaAgrupamento int, AnoLectivo int,
    ExportarTurmaParaMISI smallint default 1);
create table C_Curso (PK_Curso int primary key, FK_NivelEnsino int, Nome varchar(200));
create table C_Disciplina (PK_Disciplina int primary key, Cod_MISI int, ParametroDisciplinaMISI varchar(100), NomeExtenso varchar(200));
create table C_MatrizCurricular (PK_MatrizCurricular int primary key, FK_Curso int, FK_Disciplina int, FK_GrupoOpcaoDisciplinar int,
    Ordem int, FK_ComponenteFormacao int);
create table C_DistribuicaoCurricular (PK_DistribuicaoCurricular int primary key, FK_MatrizCurricular int);
create table M_OfertaCurricular (PK_OfertaCurricular int primary key, FK_Turma int, FK_DistribuicaoCurricular int, CargaHoraria numeric(10, 2));
create table M_OfertaTurno (PK_OfertaTurno int primary key, FK_OfertaCurricular int);
create table M_ProfessorTurno (FK_OfertaTurno int, FK_Professor int, Inicio date, Fim date);
create table D_AnoLectivo (Ano int, NumMinutosTempoLetivo numeric(10, 2));
create table D_Configuracao (NumMinutosUmTempo int);
create table D_Escola (Cod_Escola int, FK_EscolaMISI int);
create table C_SituacaoMatricula (PK_SituacaoMatricula int primary key, Codigo varchar(10));
create table M_Habilitacao (FK_Matricula int, MediaCurso numeric(5, 2));
create table M_Matricula (PK_Matricula int primary key, FK_Aluno int, EncarregadoEducacao int, AlunoComNEE smallint default 0,
    EscalaoAse varchar(10), DataMatricula date, ExportarMISI smallint default 1);
create table M_LinhaMatricula (PK_LinhaMatricula int primary key, FK_Matricula int, FK_OfertaTurno int, FK_SituacaoMatricula int,
    DataSituacao date, ClassificacaoFinal int);
create table D_EncarregadoEducacao (PK_EncarregadoEducacao int primary key, Nome varchar(200), NIF int, Telefone varchar(20),
    telemovel varchar(20), Email varchar(100), DocIdent varchar(30), Niss varchar(20), Sns varchar(20),
    TipoDocumentoIdentificacao int, Tipo int, Sexo varchar(1), DataNascimento date, Residencia varchar(200),
    Fk_CodigoPostal int, Fk_Naturalidade int, Fk_Nacionalidade int, CodigoEnquadramento varchar(20), PlataformaConsentimento varchar(50));
create table M_DistribuicaoModulo (PK_DistribuicaoModulo int primary key, FK_ModuloCurricular int, CargaHoraria numeric(10, 2));
create table C_ModuloCurricular (PK_ModuloCurricular int primary key, Codigo varchar(20), Designacao varchar(200));
-- Lessons as in the regular database; a summary is of one module. An enrolment line's absence on a
-- day holds its absent lesson times, each with its type.
create table M_Horario (FK_OfertaTurno int, FK_Professor int, Dia date, HoraInicio varchar(5), HoraTermo varchar(5));
create table p_professorsumario (pk_professorsumario int primary key, FK_Professor int, FK_OfertaTurno int, FK_DistribuicaoModulo int,
    DataSumario date, HoraInicio varchar(5), HoraFim varchar(5), DescricaoSumario text, DataGravacao timestamp,
    PresencasRegistadas smallint default 0);
create table M_LinhaMatriculaFalta (PK_LinhaMatriculaFalta int primary key, FK_LinhaMatricula int, DataFalta date);
create table m_tempotipofalta (FK_LinhaMatriculaFalta int, FK_tipofalta int, HoraInicio varchar(5), HoraTermo varchar(5));
create table D_DadosExtraTurma (FK_Turma int, Chave int, Valor text);
create table M_LinhaMatriculaModulo (FK_LinhaMatricula int, FK_DistribuicaoModulo int, Nota varchar(10), DataNota date, FK_SituacaoModulo int);

-- Recurrent database.
set search_path = recorrente;
create table M_Turma (PK_Turma int primary key, FK_Ano int, Designacao varchar(50), AnoLectivo int, ExportarMISI smallint default 1);
create table C_Curso (PK_Curso int primary key, FK_NivelEnsino int, Nome varchar(200));
create table C_Disciplina (PK_Disciplina int primary key, Cod_MISI int, ParametroDisciplinaMISI varchar(100), NomeExtenso varchar(200));
create table C_MatrizCurricular (PK_MatrizCurricular int primary key, FK_Curso int, FK_Disciplina int);
create table M_OfertaCurricular (PK_OfertaCurricular int primary key, FK_Turma int, FK_MatrizCurricular int, CargaHoraria int);
create table M_OfertaTurno (PK_OfertaTurno int primary key, FK_OfertaCurricular int);
create table M_ProfessorTurno (FK_OfertaTurno int, FK_Professor int, Inicio date, Fim date);
create table D_Escola (CodigoEscola int);
create table M_Matricula (PK_Matricula int primary key, FK_Aluno int, EncarregadoEducacao int, AlunoComNEE smallint default 0,
    EscalaoAse varchar(10), DataMatricula date, ExportarAlunoMISI smallint default 1);
create table M_LinhaMatricula (PK_LinhaMatricula int primary key, FK_Matricula int, FK_OfertaTurno int, FK_SituacaoMatricula int, DataSituacao date);
create table D_EncarregadoEducacao (PK_EncarregadoEducacao int primary key, Nome varchar(200), NIF int, Telefone varchar(20),
    telemovel varchar(20), Email varchar(100), IdTipoDoc int, Tipo int);

-- Ident database (students, guardians, schools, teachers, year names).
set search_path = ident;
create table I_IdentAluno (PK_IdentAluno int primary key, NumeroProcesso int, NOME varchar(200), SEXO varchar(1), ID_Nacionalidade int,
    ID_Codigo_Postal int, ID_TipoDocIdent int, ID_NaturalidadePais int, OutroDocIdent varchar(30), Nascimento date,
    ValidadeDocIdent date, NFiscal int, ID_IGEFE varchar(50), N_BENEF varchar(20), SubsidioNumero varchar(20),
    TELEFONE1 varchar(20), EMAIL varchar(100), Telemovel varchar(20), RESIDENCIA varchar(200), AnonimizarIgefe smallint default 0,
    IdTipoDocPai int, IdTipoDocMae int, DocIdent_Pai varchar(30), DocIdent_Mae varchar(30), NFiscalPAI int, NFiscalMAE int,
    NissPai varchar(20), NissMae varchar(20), SnsPai varchar(20), SnsMae varchar(20), ModifiedOn timestamp, ModifiedBy varchar(255));
create table D_EncarregadoEducacao (PK_EncarregadoEducacao serial primary key, Nome varchar(200), NIF int, Telefone varchar(20),
    telemovel varchar(20), DocIdent varchar(30), Email varchar(100), niss varchar(20), sns varchar(20), IdTipoDoc int, Tipo int,
    Sexo varchar(1), DataNascimento date, Residencia varchar(200), Fk_CodigoPostal int, Fk_Naturalidade int, Fk_Nacionalidade int,
    CodigoEnquadramento varchar(20), PlataformaConsentimento varchar(50), CreatedOn timestamp, CreatedBy varchar(255),
    ModifiedOn timestamp, ModifiedBy varchar(255));
create table D_EscolasAgrupamento (PK_EscolaAgrupamento int primary key, CodigoEscolaMISI varchar(10), CodigoEscola varchar(10));
create table M_ParametroMega (IdLinhaMatricula int, App int, Parametro varchar(100));
create table D_AnoLectivo (PK_AnoLectivo serial primary key, FK_Escola int, Ano int, P1DataFim date, P2DataFim date, P3DataFim date);
create table D_Escola (PK_Escola serial primary key, Nif int, CodigoEscola varchar(10), UsaSemestres smallint default 0, AnoInicialSemestres int);
create table D_Professor (PK_Professor int primary key, NumeroContribuinte varchar(9), Nome varchar(200));
create table D_NomeAnoEscolar (PK_NomeAnoEscolar int primary key, Designacao varchar(20), NomeAbreviadoParaTurma varchar(20));
create table D_ConsentimentoEE (IdEE int, AppItem int, CodigoConsentimento varchar(20));
create table D_OrganizacaoPeriodo (Id serial primary key, IdOrganizacao int, Intercalar smallint default 0, PeriodoClassico int,
    Inicio date, Fim date);
create table D_LogIdentificacao (PK_LogIdentificacao serial primary key, FK_IdentAluno int, Registo varchar(100), Campo varchar(100),
    ValorAntes text, ValorDepois text, IdUtilizador int, IP varchar(50), CreatedOn timestamp);
create table D_CriteriosAvalV2Avaliacao (IdTurma int, IdDisciplina int, IdGrupo int, IdTipo int, IdProfessor int, Data date, IdInstrumento int);
create table D_CriteriosAvalV2Instrumentos (Id int primary key, Instrumento varchar(200));
create table Organizacao (Id int primary key, AnoLetivo int, Tipo int);

-- MISI database (postal codes, nationalities, ministry schools).
set search_path = misi;
create table T_Codigos_Postais (Id int primary key, Codigo varchar(4), CP3 varchar(3), Localidade varchar(100));
create table Nacionalidade_Misi (PK_NacionalidadeMISI int primary key, Sigla varchar(5));
create table Escolas_MISI (PK_EscolaMISI int primary key);
create table Disciplinas_Igefe (cod_disciplina varchar(20) primary key, des_disciplina varchar(200));
