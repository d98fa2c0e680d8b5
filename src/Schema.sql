-- The tables and columns the tasks touch, in their plainest form. Every database of the
-- program lives in this one file: sqlite3 ralrebex.db < src/Schema.sql
CREATE TABLE D_Log (PK_Log INTEGER PRIMARY KEY, IP TEXT, Tipo TEXT, Descricao TEXT, Ficheiro BLOB, NomeFicheiro TEXT, CreatedOn DATETIME, CreatedBy TEXT);
CREATE TABLE D_Configuracao (Smtp TEXT);

CREATE TABLE I_IdentAluno (PK_IdentAluno INTEGER PRIMARY KEY, NumeroProcesso INTEGER, Nome TEXT, OutroDocIdent TEXT);
CREATE TABLE D_AnoLectivo (PK_AnoLectivo INTEGER PRIMARY KEY, Ano INTEGER, Activo INTEGER, P1DataInicio DATETIME, P1DataFim DATETIME, P2DataInicio DATETIME, P2DataFim DATETIME, P3DataInicio DATETIME, P3DataFim DATETIME);
CREATE TABLE D_NotificacaoSistema (PK_NotificacaoSistema INTEGER PRIMARY KEY, Titulo TEXT, Mensagem TEXT, Remetente TEXT, CreatedOn DATETIME);
CREATE TABLE D_NomeAnoEscolar (PK_NomeAnoEscolar INTEGER PRIMARY KEY, FK_NivelEnsino INTEGER, Nome TEXT);
CREATE TABLE D_HabilitacoesSecundario (PK_HabilitacoesSecundario INTEGER PRIMARY KEY, FK_Aluno INTEGER, Activo INTEGER, Despacho INTEGER, MediaDeAcesso REAL);
CREATE TABLE D_HabilitacoesSecundarioNotas (PK_HabilitacoesSecundarioNotas INTEGER PRIMARY KEY, FK_HabilitacoesSecundario INTEGER, FK_Disciplina INTEGER, FK_GrupoOpcaoDisciplinar INTEGER, FK_TipoDisciplina INTEGER, Nota10Ano TEXT, Nota11Ano TEXT, NotaFinal TEXT);
CREATE TABLE D_Habilitacoes1Ciclo (PK_Habilitacoes1Ciclo INTEGER PRIMARY KEY, FK_Aluno INTEGER);
CREATE TABLE D_Habilitacoes1CicloNotas (PK_Habilitacoes1CicloNotas INTEGER PRIMARY KEY, FK_Habilitacoes1Ciclo INTEGER, FK_Disciplina INTEGER, NomeDisciplina TEXT, AnoLect1Ano INTEGER, AnoLect2Ano INTEGER, AnoLect3Ano INTEGER, AnoLect4Ano INTEGER, Nota4Ano TEXT);
CREATE TABLE D_Habilitacoes2Ciclo (PK_Habilitacoes2Ciclo INTEGER PRIMARY KEY, FK_Aluno INTEGER);
CREATE TABLE D_Habilitacoes2CicloNotas (PK_Habilitacoes2CicloNotas INTEGER PRIMARY KEY, FK_Habilitacoes2Ciclo INTEGER, FK_Disciplina INTEGER, NomeDisciplina TEXT, AnoLect5Ano INTEGER, Nota5Ano TEXT, AnoLect6Ano INTEGER, Nota6Ano TEXT);
CREATE TABLE D_Habilitacoes3Ciclo (PK_Habilitacoes3Ciclo INTEGER PRIMARY KEY, FK_Aluno INTEGER);
CREATE TABLE D_Habilitacoes3CicloNotas (PK_Habilitacoes3CicloNotas INTEGER PRIMARY KEY, FK_Habilitacoes3Ciclo INTEGER, FK_Disciplina INTEGER, NomeDisciplina TEXT, AnoLect7Ano INTEGER, Nota7Ano TEXT, AnoLect8Ano INTEGER, Nota8Ano TEXT, AnoLect9Ano INTEGER, Nota9Ano TEXT);

CREATE TABLE C_Curso (PK_Curso INTEGER PRIMARY KEY, NomeExtenso TEXT, Codigo_Interno INTEGER, CursoOficial INTEGER, FK_NivelEnsino INTEGER, DecretoLei TEXT);
CREATE TABLE C_Disciplina (PK_Disciplina INTEGER PRIMARY KEY, Nome TEXT);
CREATE TABLE C_MatrizCurricular (PK_MatrizCurricular INTEGER PRIMARY KEY, FK_Curso INTEGER, FK_Disciplina INTEGER, FK_GrupoOpcaoDisciplinar INTEGER, MostraDisciplinaNaPauta INTEGER, DisciplinaActiva INTEGER);
CREATE TABLE C_DistribuicaoCurricular (PK_DistribuicaoCurricular INTEGER PRIMARY KEY, FK_MatrizCurricular INTEGER, FK_Ano INTEGER, FK_TipoAvaliacao INTEGER);
CREATE TABLE C_CorrespondenciaTipoDisciplinasSecundario (PK_CorrespondenciaTipoDisciplinasSecundario INTEGER PRIMARY KEY, Fk_MatrizCurricular INTEGER, Fk_TipoDisciplina INTEGER);
CREATE TABLE C_ParametroSecundario (PK_ParametroSecundario INTEGER PRIMARY KEY);
CREATE TABLE C_ParametroCurriculoDisciplina (PK_ParametroCurriculoDisciplina INTEGER PRIMARY KEY, FK_MatrizCurricular INTEGER, AnoLectivoParametro INTEGER, ModifiedBy TEXT, ModifiedOn DATETIME);
CREATE TABLE C_ParametroAvaliacao (PK_ParametroAvaliacao INTEGER PRIMARY KEY, FK_Curso INTEGER);
CREATE TABLE C_ParametroSecundarioAnoEscolar (FK_Parametro INTEGER, FK_AnoEscolar INTEGER, Disponivel INTEGER);
CREATE TABLE C_ParametroCurriculoDisciplinaAnoEscolar (FK_Parametro INTEGER, FK_AnoEscolar INTEGER, Disponivel INTEGER);
CREATE TABLE C_ParametroAvaliacaoAnoEscolar (FK_Parametro INTEGER, FK_AnoEscolar INTEGER, Disponivel INTEGER);

CREATE TABLE M_Turma (PK_Turma INTEGER PRIMARY KEY, AnoLectivo INTEGER, FK_Ano INTEGER, Designacao TEXT, Previstas1P INTEGER, Previstas2P INTEGER, Previstas3P INTEGER, FK_ProfessorDirectorTurma INTEGER, CreatedBy TEXT, FK_Escola INTEGER);
CREATE TABLE M_Matricula (PK_Matricula INTEGER PRIMARY KEY, FK_Turma INTEGER, FK_Aluno INTEGER, FK_SituacaoDaMatricula INTEGER, DataSituacaoDaMatricula DATETIME, ModifiedBy TEXT, ModifiedOn DATETIME, FK_Nivel INTEGER);
CREATE TABLE M_OfertaCurricular (PK_OfertaCurricular INTEGER PRIMARY KEY, FK_Turma INTEGER, FK_MatrizCurricular INTEGER, ModifiedBy TEXT, ModifiedOn DATETIME);
CREATE TABLE M_OfertaTurno (PK_OfertaTurno INTEGER PRIMARY KEY, FK_OfertaCurricular INTEGER, Numero INTEGER, Previstas1P INTEGER, Previstas2P INTEGER, Previstas3P INTEGER);
CREATE TABLE M_LinhaMatricula (PK_LinhaMatricula INTEGER PRIMARY KEY, FK_Matricula INTEGER, FK_OfertaTurno INTEGER);
CREATE TABLE M_LinhaMatriculaNotas (PK_LinhaMatriculaNota INTEGER PRIMARY KEY, FK_LinhaMatricula INTEGER, Nota3P TEXT, Nota3PDescricao TEXT, Nota3PPositiva INTEGER);
CREATE TABLE M_LinhaMatriculaNotasSecundario (PK_LinhaMatriculaNotasSecundario INTEGER PRIMARY KEY, Fk_LinhaMatriculaNotas INTEGER, NotaCF TEXT);
CREATE TABLE D_DisciplinaTurmaMISI (PK_DisciplinaTurmaMISI INTEGER PRIMARY KEY, FK_Turma INTEGER, FK_MatrizCurricular INTEGER, ModifiedBy TEXT, ModifiedOn DATETIME);
CREATE TABLE D_ExpRegularMISILOG (PK_ExpRegularMISILOG INTEGER PRIMARY KEY, Momento INTEGER, AnoLectivo INTEGER, FicheiroXML BLOB, CreatedOn DATETIME);
CREATE TABLE M_OfertaProfessor (PK_OfertaProfessor INTEGER PRIMARY KEY, FK_OfertaTurno INTEGER, FK_Professor INTEGER, Activo INTEGER);
CREATE TABLE D_Escola (PK_Escola INTEGER PRIMARY KEY, FK_Dre INTEGER, Nif TEXT, NomeEscola TEXT, CodigoEscola TEXT, UsaSemestres INTEGER, AnoInicialSemestres INTEGER);

CREATE TABLE D_Sala (PK_Sala INTEGER PRIMARY KEY, Abreviatura TEXT);
CREATE TABLE D_Disciplina (PK_Disciplina INTEGER PRIMARY KEY, Sigla TEXT, NomeExtenso TEXT);
CREATE TABLE D_ActividadesNaoLectiva (PK_ActividadesNaoLectiva INTEGER PRIMARY KEY, Actividade TEXT);
CREATE TABLE P_Professor (PK_Professor INTEGER PRIMARY KEY, Nome TEXT);
CREATE TABLE A_FichaApoio (PK_FichaApoio INTEGER PRIMARY KEY, FK_Aluno INTEGER, Fk_Disciplina INTEGER, FK_ProfessorApoio INTEGER, Grupo TEXT, AnoLectivo INTEGER);
CREATE TABLE A_SumarioApoioIndividual (PK_SumarioApoioIndividual INTEGER PRIMARY KEY, FK_Disciplina INTEGER, FK_Professor INTEGER, Grupo TEXT, DataSumario DATETIME, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE A_SumarioFaltaApoioIndividual (PK_SumarioFaltaApoioIndividual INTEGER PRIMARY KEY, FK_Aluno INTEGER, FK_Disciplina INTEGER, DataFalta DATETIME, HoraInicio TEXT, HoraTermo TEXT, FK_SumarioApoio INTEGER, ModifiedBy TEXT, ModifiedOn DATETIME);
CREATE TABLE Log (IP TEXT, Tipo TEXT, Descricao TEXT, Ficheiro BLOB, NomeFicheiro TEXT, CreatedOn DATETIME, CreatedBy TEXT, ModifiedOn DATETIME, ModifiedBy TEXT);
CREATE TABLE Numbers (Number INTEGER PRIMARY KEY);
CREATE TABLE SisoDbIdentities (EntityName TEXT, CurrentId INTEGER);
CREATE TABLE DadosEscolaStructure (Json TEXT);
CREATE TABLE HistoricoVersoes (AppKey TEXT, Versao INTEGER, CreatedOn DATETIME);
CREATE TABLE PAA_Licenca (LicencaValue TEXT, CreatedOn DATETIME);
CREATE TABLE AnosCriteriosAvaliacaoStructure (Id INTEGER PRIMARY KEY, Json TEXT);

CREATE TABLE P_ProfessorSumario (PK_ProfessorSumario INTEGER PRIMARY KEY, FK_Turma INTEGER, FK_Disciplina INTEGER, FK_OfertaTurno INTEGER, FK_ProfessorQueFoiSubstituido INTEGER, FK_DisciplinaQueFoiSubstituida INTEGER, FK_OfertaTurnoDiscSubstituida INTEGER, DataSumario DATETIME, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE P_ProfessorPresenteSumario (PK_ProfessorPresenteSumario INTEGER PRIMARY KEY, FK_ProfessorSumario INTEGER, FK_Professor INTEGER);
CREATE TABLE P_ProfessorFalta (PK_ProfessorFalta INTEGER PRIMARY KEY, FK_Professor INTEGER, Aplicacao TEXT, Dia DATETIME);
CREATE TABLE H_Horario (PK_Horario INTEGER PRIMARY KEY, Dia DATETIME, HoraInicio TEXT, HoraTermo TEXT, NumeroTurno INTEGER, GrupoApoio TEXT, FK_Professor INTEGER, FK_Turma INTEGER, FK_Disciplina INTEGER, FK_GrupoOpcaoDisciplinar INTEGER, FK_ActividadeNaoLectiva INTEGER, FK_ProfessorActividadeNaoLectiva INTEGER, FK_Sala INTEGER, FK_TipoDisciplina INTEGER, CreatedOn DATETIME, CreatedBy TEXT, ModifiedOn DATETIME, ModifiedBy TEXT);
CREATE TABLE Ficheiros (Id TEXT PRIMARY KEY, Dados TEXT);
CREATE TABLE PF_Turma (PK_Turma INTEGER PRIMARY KEY, AnoLectivo INTEGER);
CREATE TABLE C_AnoLectivoGrelha (PK_AnoLectivoGrelha INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE C_AnoLectivoTempoLectivo (PK_AnoLectivoTempoLectivo INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE M_MatriculaFalta (PK_MatriculaFalta INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE P_SumariosNaoIntegrados (PK_SumarioNaoIntegrado INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);
CREATE TABLE M_TempoLectivoTurma (PK_TempoLectivoTurma INTEGER PRIMARY KEY, HoraInicio TEXT, HoraTermo TEXT);

CREATE TABLE Imagem (PK_Imagem INTEGER PRIMARY KEY, FK_Aluno INTEGER, Imagem BLOB);
CREATE TABLE Imagens_Pessoal (PK_ImagensPessoal INTEGER PRIMARY KEY, Imagem BLOB);
CREATE TABLE LogotiposRelatoriosEnsinoBasico (PK_LogotipoRelatorioEnsinoBasico INTEGER PRIMARY KEY, LogotipoEscola BLOB, LogotipoMinisterio BLOB);
