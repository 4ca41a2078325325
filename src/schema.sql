-- The school's databases as schemas of one PostgreSQL database: dbo (the identity database and
-- the MISI lookups), inovar (regular school), inovarprofissional (vocational school) and
-- caraterizacao (questionnaires and answers). Only what the code reads.
create schema dbo;
create schema inovar;
create schema inovarprofissional;
create schema caraterizacao;

create table dbo.I_IdentAluno (
    PK_IdentAluno int primary key,
    NumeroProcesso int,
    SEXO varchar(1),
    ID_Nacionalidade int,
    NASCIMENTO date,
    EscalaoAse varchar(20),
    AlunoComEnsinoArticulado boolean not null default false,
    TemComputador boolean not null default false,
    TemInternet boolean not null default false,
    AlunoComNEE boolean not null default false,
    ID_Nacionalidade_Pai int,
    Codigo_Nivel_Pai int,
    ID_SituacaoEmp_Pai int,
    DataNascimento_Pai date,
    ID_Nacionalidade_Mae int,
    Codigo_Nivel_Mae int,
    ID_SituacaoEmp_Mae int,
    DataNascimento_Mae date
);

create table dbo.D_EncarregadoEducacao (
    PK_EncarregadoEducacao int primary key,
    Tipo int,
    FK_Nacionalidade int,
    FK_FormacaoProfissional int,
    FK_SituacaoEmprego int,
    DataNascimento date
);

create table dbo.D_PercursoEscolarAluno (
    FK_Aluno int not null,
    FK_AnoEscolar int not null,
    AnoLectivo int not null
);

create table dbo.NomeAnoEscolar (Pk_NomeAnoEscolar int primary key, Nome varchar(50));
create table dbo.Nacionalidade_Misi (Pk_NacionalidadeMISI int primary key, Designacao varchar(100));
create table dbo.FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI int primary key, Designacao varchar(100));
create table dbo.SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI int primary key, Designacao varchar(100));
create table dbo.Parentesco_Misi (Id int primary key, Designacao varchar(100));

create table inovar.M_Turma (PK_Turma int primary key, AnoLectivo int not null, FK_Nivel int not null);
create table inovar.M_Matricula (
    PK_Matricula int primary key,
    FK_Aluno int not null,
    FK_Turma int not null,
    FK_SituacaoDaMatricula int not null,
    FK_EncarregadoEducacao int
);
create table inovar.C_Disciplina (PK_Disciplina int primary key, NomeExtenso varchar(100));
create table inovar.C_MatrizCurricular (PK_MatrizCurricular int primary key, FK_Disciplina int not null);
create table inovar.M_OfertaCurricular (PK_OfertaCurricular int primary key, FK_MatrizCurricular int not null);
create table inovar.M_OfertaTurno (PK_OfertaTurno int primary key, FK_OfertaCurricular int not null);
create table inovar.M_LinhaMatricula (FK_Matricula int not null, FK_OfertaTurno int not null, FK_SituacaoMatricula int not null);
-- Final grades, 1 to 5.
create table inovar.A_NotaFinal (FK_Aluno int not null, AnoLectivo int not null, FK_Disciplina int not null, Nota int not null);

create table inovarprofissional.M_Turma (PK_Turma int primary key, AnoLectivo int not null, FK_Nivel int not null);
create table inovarprofissional.M_Matricula (PK_Matricula int primary key, FK_Aluno int not null, EncarregadoEducacao int);
create table inovarprofissional.C_Disciplina (PK_Disciplina int primary key, NomeExtenso varchar(100));
create table inovarprofissional.C_MatrizCurricular (PK_MatrizCurricular int primary key, FK_Disciplina int not null);
create table inovarprofissional.C_DistribuicaoCurricular (PK_DistribuicaoCurricular int primary key, FK_MatrizCurricular int not null);
create table inovarprofissional.M_OfertaCurricular (PK_OfertaCurricular int primary key, FK_DistribuicaoCurricular int not null, FK_Turma int not null);
create table inovarprofissional.M_OfertaTurno (PK_OfertaTurno int primary key, FK_OfertaCurricular int not null);
create table inovarprofissional.M_LinhaMatricula (FK_Matricula int not null, FK_OfertaTurno int not null, FK_SituacaoMatricula int not null);

-- A questionnaire of one school year and its questions. TipoResposta (0 checkbox, 1 dropdown,
-- 2 single choice, 3 relation) and Intervalo (a JSON object, answer key -> label) are for the
-- questions that users created.
create table caraterizacao.Questionario (Id varchar(36) primary key, AnoLectivo int not null);
create table caraterizacao.Pergunta (
    PerguntaId int primary key,
    FK_Questionario varchar(36) not null references caraterizacao.Questionario,
    Ordem int not null,
    Ativo boolean not null,
    Propriadade varchar(100) not null,
    Legenda varchar(200),
    CreatedByUser boolean not null default false,
    TipoResposta int,
    Intervalo text
);
-- The students' answers; TipoEnsino is 0 for the regular school, 1 for the vocational one.
create table caraterizacao.RespostaAluno (
    Id serial primary key,
    FK_Aluno int not null,
    AnoLectivo int not null,
    TipoEnsino int not null,
    FK_Questionario varchar(36) not null,
    Chave varchar(100) not null,
    Valor text
);
