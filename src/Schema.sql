-- The tables and columns the tasks touch, in their plainest form. Every database of the
-- program lives in this one file: sqlite3 ralrebex.db < src/Schema.sql
CREATE TABLE D_Log (PK_Log INTEGER PRIMARY KEY, IP TEXT, Tipo TEXT, Descricao TEXT, Ficheiro BLOB, NomeFicheiro TEXT, CreatedOn DATETIME, CreatedBy TEXT);
CREATE TABLE D_Configuracao (Smtp TEXT);

CREATE TABLE I_IdentAluno (PK_IdentAluno INTEGER PRIMARY KEY, NumeroProcesso INTEGER);
CREATE TABLE D_NomeAnoEscolar (PK_NomeAnoEscolar INTEGER PRIMARY KEY, FK_NivelEnsino INTEGER, Nome TEXT);
CREATE TABLE D_HabilitacoesSecundario (PK_HabilitacoesSecundario INTEGER PRIMARY KEY, FK_Aluno INTEGER, Activo INTEGER);
CREATE TABLE D_HabilitacoesSecundarioNotas (PK_HabilitacoesSecundarioNotas INTEGER PRIMARY KEY, FK_HabilitacoesSecundario INTEGER, FK_Disciplina INTEGER, FK_GrupoOpcaoDisciplinar INTEGER, FK_TipoDisciplina INTEGER, Nota10Ano TEXT, Nota11Ano TEXT);

CREATE TABLE C_Curso (PK_Curso INTEGER PRIMARY KEY, NomeExtenso TEXT, Codigo_Interno INTEGER, CursoOficial INTEGER, FK_NivelEnsino INTEGER);
CREATE TABLE C_Disciplina (PK_Disciplina INTEGER PRIMARY KEY, Nome TEXT);
CREATE TABLE C_MatrizCurricular (PK_MatrizCurricular INTEGER PRIMARY KEY, FK_Curso INTEGER, FK_Disciplina INTEGER, FK_GrupoOpcaoDisciplinar INTEGER);
CREATE TABLE C_CorrespondenciaTipoDisciplinasSecundario (PK_CorrespondenciaTipoDisciplinasSecundario INTEGER PRIMARY KEY, Fk_MatrizCurricular INTEGER, Fk_TipoDisciplina INTEGER);
CREATE TABLE C_ParametroSecundario (PK_ParametroSecundario INTEGER PRIMARY KEY);
CREATE TABLE C_ParametroCurriculoDisciplina (PK_ParametroCurriculoDisciplina INTEGER PRIMARY KEY, FK_MatrizCurricular INTEGER);
CREATE TABLE C_ParametroAvaliacao (PK_ParametroAvaliacao INTEGER PRIMARY KEY, FK_Curso INTEGER);
CREATE TABLE C_ParametroSecundarioAnoEscolar (FK_Parametro INTEGER, FK_AnoEscolar INTEGER, Disponivel INTEGER);
CREATE TABLE C_ParametroCurriculoDisciplinaAnoEscolar (FK_Parametro INTEGER, FK_AnoEscolar INTEGER, Disponivel INTEGER);
CREATE TABLE C_ParametroAvaliacaoAnoEscolar (FK_Parametro INTEGER, FK_AnoEscolar INTEGER, Disponivel INTEGER);

CREATE TABLE M_Turma (PK_Turma INTEGER PRIMARY KEY, AnoLectivo INTEGER, FK_Ano INTEGER, Designacao TEXT, FK_Escola INTEGER, CreatedBy TEXT);
CREATE TABLE M_Matricula (PK_Matricula INTEGER PRIMARY KEY, FK_Turma INTEGER, FK_Aluno INTEGER, FK_SituacaoDaMatricula INTEGER, DataSituacaoDaMatricula DATETIME, ModifiedBy TEXT, ModifiedOn DATETIME);
CREATE TABLE M_OfertaCurricular (PK_OfertaCurricular INTEGER PRIMARY KEY, FK_Turma INTEGER, FK_MatrizCurricular INTEGER);
CREATE TABLE M_OfertaTurno (PK_OfertaTurno INTEGER PRIMARY KEY, FK_OfertaCurricular INTEGER, Numero INTEGER);
CREATE TABLE M_OfertaProfessor (PK_OfertaProfessor INTEGER PRIMARY KEY, FK_OfertaTurno INTEGER, FK_Professor INTEGER, Activo INTEGER);
CREATE TABLE M_LinhaMatricula (PK_LinhaMatricula INTEGER PRIMARY KEY, FK_Matricula INTEGER, FK_OfertaTurno INTEGER);
CREATE TABLE M_LinhaMatriculaNotas (PK_LinhaMatriculaNota INTEGER PRIMARY KEY, FK_LinhaMatricula INTEGER, Nota3P TEXT, Nota3PDescricao TEXT, Nota3PPositiva INTEGER);
CREATE TABLE M_LinhaMatriculaNotasSecundario (PK_LinhaMatriculaNotasSecundario INTEGER PRIMARY KEY, Fk_LinhaMatriculaNotas INTEGER, NotaCF TEXT);

CREATE TABLE D_AnoLectivo (PK_AnoLectivo INTEGER PRIMARY KEY, Ano INTEGER, Activo INTEGER, P1DataInicio DATETIME, P1DataFim DATETIME, P2DataInicio DATETIME, P2DataFim DATETIME, P3DataInicio DATETIME, P3DataFim DATETIME);
CREATE TABLE D_Sala (PK_Sala INTEGER PRIMARY KEY, Abreviatura TEXT);
CREATE TABLE D_Disciplina (PK_Disciplina INTEGER PRIMARY KEY, Sigla TEXT, NomeExtenso TEXT);
CREATE TABLE D_ActividadesNaoLectiva (PK_ActividadesNaoLectiva INTEGER PRIMARY KEY, Actividade TEXT);
CREATE TABLE P_Professor (PK_Professor INTEGER PRIMARY KEY, Nome TEXT);
CREATE TABLE A_FichaApoio (PK_FichaApoio INTEGER PRIMARY KEY, FK_Aluno INTEGER, Fk_Disciplina INTEGER, FK_ProfessorApoio INTEGER, Grupo TEXT, AnoLectivo INTEGER);
CREATE TABLE A_SumarioApoioIndividual (PK_SumarioApoioIndividual INTEGER PRIMARY KEY, FK_Disciplina INTEGER, FK_Professor INTEGER, Grupo TEXT, DataSumario DATETIME, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE A_SumarioFaltaApoioIndividual (PK_SumarioFaltaApoioIndividual INTEGER PRIMARY KEY, FK_Aluno INTEGER, FK_Disciplina INTEGER, DataFalta DATETIME, HoraInicio TEXT, HoraTermo TEXT, FK_SumarioApoio INTEGER, ModifiedBy TEXT, ModifiedOn DATETIME);
CREATE TABLE D_Escola (PK_Escola INTEGER PRIMARY KEY, FK_Dre INTEGER, Nif TEXT, NomeEscola TEXT, CodigoEscola TEXT);
CREATE TABLE Log (IP TEXT, Tipo TEXT, Descricao TEXT, Ficheiro BLOB, NomeFicheiro TEXT, CreatedOn DATETIME, CreatedBy TEXT, ModifiedOn DATETIME, ModifiedBy TEXT);
CREATE TABLE Numbers (Number INTEGER PRIMARY KEY);
CREATE TABLE SisoDbIdentities (EntityName TEXT, CurrentId INTEGER);
CREATE TABLE DadosEscolaStructure (Json TEXT);
CREATE TABLE HistoricoVersoes (AppKey TEXT, Versao INTEGER, CreatedOn DATETIME);
CREATE TABLE PAA_Licenca (LicencaValue TEXT, CreatedOn DATETIME);
CREATE TABLE AnosCriteriosAvaliacaoStructure (Id INTEGER PRIMARY KEY, Json TEXT);
CREATE TABLE H_Horario (PK_Horario INTEGER PRIMARY KEY, Dia DATETIME, HoraInicio TEXT, HoraTermo TEXT, NumeroTurno INTEGER, GrupoApoio TEXT, FK_Professor INTEGER, FK_Turma INTEGER, FK_Disciplina INTEGER, FK_GrupoOpcaoDisciplinar INTEGER, FK_ActividadeNaoLectiva INTEGER, FK_ProfessorActividadeNaoLectiva INTEGER, FK_Sala INTEGER, FK_TipoDisciplina INTEGER, CreatedOn DATETIME, CreatedBy TEXT, ModifiedOn DATETIME, ModifiedBy TEXT);
CREATE TABLE C_AnoLectivoGrelha (PK_AnoLectivoGrelha INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE C_AnoLectivoTempoLectivo (PK_AnoLectivoTempoLectivo INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE M_MatriculaFalta (PK_MatriculaFalta INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE P_ProfessorSumario (PK_ProfessorSumario INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE P_SumariosNaoIntegrados (PK_SumarioNaoIntegrado INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE M_TempoLectivoTurma (PK_TempoLectivoTurma INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
