-- Sample data of the example: a regular class (M_Turma 1, 7th grade, 2025) and a vocational one
-- (M_Turma 2, 10th grade, 2025), with their students, families, school path, grades and answers.
insert into dbo.NomeAnoEscolar values (4, '4.º ano'), (5, '5.º ano'), (6, '6.º ano'), (7, '7.º ano'), (8, '8.º ano'), (9, '9.º ano'), (10, '10.º ano');
insert into dbo.Nacionalidade_Misi values (1, 'Portuguesa'), (2, 'Brasileira'), (3, 'Ucraniana'), (4, 'Cabo-verdiana');
insert into dbo.FormacaoAcademica_Misi values (1, 'Ensino básico'), (2, 'Ensino secundário'), (3, 'Licenciatura'), (4, 'Mestrado');
insert into dbo.SituacaoEmprego_Misi values (1, 'Empregado'), (2, 'Desempregado'), (3, 'Reformado');
insert into dbo.Parentesco_Misi values (1, 'Mãe'), (2, 'Pai'), (3, 'Avó');

-- Students 101-110 (regular) and 201-206 (vocational); student 110's father has no birth date.
insert into dbo.I_IdentAluno select a, 9000 + a, case when a % 2 = 0 then 'M' else 'F' end,
    case when a in (103, 203) then 3 when a in (105, 204) then 2 else 1 end,
    make_date(case when a < 200 then 2012 + a % 3 else 2009 + a % 2 end, 1 + a % 12, 1 + a % 27),
    case a % 3 when 0 then 'A' when 1 then 'B' end, a in (102, 107), a % 4 <> 0, a % 5 <> 0, a in (104, 205),
    1 + a % 3, 1 + a % 4, 1 + a % 3, case when a <> 110 then make_date(1975 + a % 12, 3, 10) end,
    1 + (a + 1) % 3, 1 + (a + 2) % 4, 1 + (a + 1) % 3, make_date(1978 + a % 10, 6, 20)
  from generate_series(101, 110) a union all select a, 9000 + a, case when a % 2 = 0 then 'M' else 'F' end,
    case when a in (103, 203) then 3 when a in (105, 204) then 2 else 1 end,
    make_date(2009 + a % 2, 1 + a % 12, 1 + a % 27), case a % 3 when 0 then 'A' end, false, a % 3 <> 0, true, a = 205,
    1 + a % 4, 1 + a % 4, 1 + a % 3, make_date(1970 + a % 9, 1, 5),
    1 + a % 2, 1 + (a + 1) % 4, 1 + a % 3, make_date(1973 + a % 7, 11, 30)
  from generate_series(201, 206) a;
insert into dbo.D_EncarregadoEducacao select 900 + a, 1 + a % 3, 1 + a % 4, 1 + a % 4, 1 + a % 3, make_date(1950 + a % 30, 2, 14)
  from generate_series(101, 110) a union all select 900 + a, 1 + a % 2, 1 + a % 2, 2 + a % 3, 1 + a % 2, make_date(1972 + a % 8, 8, 8)
  from generate_series(201, 206) a;

-- School path: 101 repeated the 7th grade, 102 the 5th and 6th, 103 the 4th.
insert into dbo.D_PercursoEscolarAluno select a, 5, 2023 from generate_series(104, 110) a;
insert into dbo.D_PercursoEscolarAluno select a, 6, 2024 from generate_series(104, 110) a;
insert into dbo.D_PercursoEscolarAluno values (101, 5, 2022), (101, 6, 2023), (101, 7, 2024),
    (102, 5, 2021), (102, 5, 2022), (102, 6, 2023), (102, 6, 2024),
    (103, 4, 2021), (103, 4, 2022), (103, 5, 2023), (103, 6, 2024);

insert into inovar.M_Turma values (1, 2025, 7);
insert into inovar.M_Matricula select 400 + a, a, 1, 1, 900 + a from generate_series(101, 110) a;
insert into inovar.C_Disciplina values (1, 'Português'), (2, 'Matemática'), (3, 'Inglês'), (4, 'História'), (9, 'Português Língua Não Materna');
insert into inovar.C_MatrizCurricular select d, d from generate_series(1, 9) d where d < 5 or d = 9;
insert into inovar.M_OfertaCurricular select d, d from inovar.C_MatrizCurricular m(d);
insert into inovar.M_OfertaTurno select d, d from inovar.M_OfertaCurricular m(d);
insert into inovar.M_LinhaMatricula select 400 + a, d, 1 from generate_series(101, 110) a, generate_series(1, 4) d;
insert into inovar.M_LinhaMatricula values (503, 9, 1);
-- Grades of 2024: 101 failed Mathematics and English, 102 Mathematics; 110 has none.
insert into inovar.A_NotaFinal select a, 2024, d, 3 + (a + d) % 3 from generate_series(101, 109) a, generate_series(1, 4) d;
update inovar.A_NotaFinal set Nota = 2 where (FK_Aluno, FK_Disciplina) in ((101, 2), (101, 3), (102, 2));

insert into inovarprofissional.M_Turma values (2, 2025, 10);
insert into inovarprofissional.M_Matricula select 400 + a, a, 900 + a from generate_series(201, 206) a;
insert into inovarprofissional.C_Disciplina values (21, 'Português'), (29, 'Português Língua Não Materna');
insert into inovarprofissional.C_MatrizCurricular values (21, 21), (29, 29);
insert into inovarprofissional.C_DistribuicaoCurricular values (21, 21), (29, 29);
insert into inovarprofissional.M_OfertaCurricular values (21, 21, 2), (29, 29, 2);
insert into inovarprofissional.M_OfertaTurno values (21, 21), (29, 29);
insert into inovarprofissional.M_LinhaMatricula select 400 + a, 21, 1 from generate_series(201, 206) a;
insert into inovarprofissional.M_LinhaMatricula values (603, 29, 1);

-- The class's questionnaire and the default one, with the same questions.
insert into caraterizacao.Questionario values ('A1B2C3D4-0000-4000-8000-000000000001', 2025), ('994DE5B7-023B-4505-A3C0-F2693879F9C9', 2025);
insert into caraterizacao.Pergunta (PerguntaId, FK_Questionario, Ordem, Ativo, Propriadade)
  select n, 'A1B2C3D4-0000-4000-8000-000000000001', n, true, p from unnest(array['Sexo', 'Nacionalidade', 'Idade 15 Set', 'Escalão ASE',
    'Ensino articulado', 'NEE', 'PLNM', 'Portugues lingua não materna', 'PC', 'Nº de negativas no ano anterior',
    'Retenções no ano de escolaridade atual', 'Nº de retenções', 'Ano de escolaridade das retenções', 'Saúde', 'Medicação',
    'Agregado', 'Aprendizagem', 'Disciplina favorita', 'Disciplina difícil', 'Insucesso', 'Gosto pelo estudo', 'Tempos livres',
    'Local de estudo', 'Apoio no estudo', 'Profissão', 'Horas de descanso', 'Pequeno-almoço', 'Diálogo sobre escola',
    'Autoavaliação', 'Expetativa', 'Hábitos de estudo', 'Nacionalidade Pai', 'Form. Académica do Pai', 'Sit. Emprego do Pai',
    'Idade Pai', 'Nacionalidade Mãe', 'Form. Académica da Mãe', 'Sit. Emprego da Mãe', 'Idade Mãe', 'Idade',
    'Parentesco do Encarregado de Educação', 'Nacionalidade Encarregado de Educação',
    'Form. Académica do Encarregado de Educação', 'Sit. Emprego do Encarregado de Educação']) with ordinality as t(p, n);
insert into caraterizacao.Pergunta values
  (101, 'A1B2C3D4-0000-4000-8000-000000000001', 101, true, 'Desportos', 'Que desportos praticas?', true, 0, null),
  (102, 'A1B2C3D4-0000-4000-8000-000000000001', 102, true, 'Transporte', 'Como vens para a escola?', true, 1, null),
  (103, 'A1B2C3D4-0000-4000-8000-000000000001', 103, true, 'Lanche', 'Trazes lanche de casa?', true, 2, null),
  (104, 'A1B2C3D4-0000-4000-8000-000000000001', 104, true, 'Estudo semanal', 'Horas de estudo por semana', true, 3, '{"1": "2", "2": "5", "3": "10"}'),
  (105, 'A1B2C3D4-0000-4000-8000-000000000001', 105, false, 'Clube', 'Inativa: não aparece', true, 1, null);
insert into caraterizacao.Pergunta select PerguntaId + 1000, '994DE5B7-023B-4505-A3C0-F2693879F9C9', Ordem, Ativo, Propriadade, Legenda,
    CreatedByUser, TipoResposta, Intervalo from caraterizacao.Pergunta;

-- Answers, the same under both questionnaires.
insert into caraterizacao.RespostaAluno (FK_Aluno, AnoLectivo, TipoEnsino, FK_Questionario, Chave, Valor)
  select a, 2025, case when a < 200 then 0 else 1 end, 'A1B2C3D4-0000-4000-8000-000000000001', k, v from
    (select * from generate_series(101, 110) a union all select * from generate_series(201, 206)) s(a),
    lateral (values
      ('Saúde', case when a % 4 = 0 then 'Sim' else 'Não' end), ('Problemas de Saúde', case when a % 4 = 0 then 'Asma' end),
      ('SaudeProblemas', case when a % 4 = 0 then 'Asma' end), ('Medicação', case when a % 5 = 0 then 'Sim' else 'Não' end),
      ('SaudeMedicacao', case when a % 5 = 0 then 'Ventilan' end),
      ('PLNM', case when a in (103, 203) then 'Não' else 'Sim' end), ('AlunoPortugues', case when a in (103, 203) then 'Ucraniano' else '' end),
      ('Agregado', (array['Pai e mãe', 'Mãe', 'Pai, mãe e irmãos'])[1 + a % 3]),
      ('Aprendizagem', (array['Em grupo', 'Sozinho'])[1 + a % 2]),
      ('Disciplina favorita', (array['Matemática', 'Português', 'Educação Física', 'Inglês'])[1 + a % 4]),
      ('Disciplina difícil', (array['Matemática', 'História', 'Físico-Química'])[1 + a % 3]),
      ('Insucesso', (array['Falta de estudo', 'Distração nas aulas'])[1 + a % 2]),
      ('Gosto pelo estudo', (array['Sim', 'Não', 'Às vezes'])[1 + a % 3]),
      ('Tempos livres', '["Ler", "' || (array['Jogar', 'Ver televisão', 'Desporto'])[1 + a % 3] || '"]'),
      ('Local de estudo', (array['Quarto', 'Sala', 'Biblioteca'])[1 + a % 3]),
      ('Apoio no estudo', (array['Pais', 'Explicador', 'Ninguém'])[1 + a % 3]),
      ('Profissão', (array['Médico', 'Engenheiro', 'Professor', 'Futebolista', 'Veterinário'])[1 + a % 5]),
      ('Horas de descanso', (array['8', '9', '10'])[1 + a % 3]),
      ('Pequeno-almoço', (array['Casa', 'Escola'])[1 + a % 2]),
      ('Diálogo sobre escola', (array['Sempre', 'Às vezes', 'Nunca'])[1 + a % 3]),
      ('Autoavaliação', (array['Bom', 'Médio', 'Muito bom'])[1 + a % 3]),
      ('Expetativa', (array['12.º ano', 'Licenciatura', 'Mestrado'])[1 + a % 3]),
      ('Hábitos de estudo', (array['Todos os dias', 'Antes dos testes'])[1 + a % 2]),
      ('Desportos', '["' || (array['Futebol', 'Natação', 'Ténis', 'Andebol', 'Basquetebol', 'Voleibol', 'Judo', 'Karaté',
          'Atletismo', 'Ginástica', 'Ciclismo', 'Surf', 'Xadrez', 'Dança', 'Patinagem', 'Remo'])[1 + a % 16] || '", "' ||
          (array['Futebol', 'Natação', 'Ténis', 'Andebol', 'Basquetebol', 'Voleibol', 'Judo', 'Karaté', 'Atletismo', 'Ginástica',
          'Ciclismo', 'Surf', 'Xadrez', 'Dança', 'Patinagem', 'Remo'])[1 + (a * 7) % 16] || '"]'),
      ('Transporte', (array['Autocarro', 'A pé', 'Carro'])[1 + a % 3]),
      ('Lanche', case when a % 3 = 0 then 'Não' else 'Sim' end),
      ('Estudo semanal', (array['1', '2', '3'])[1 + a % 3])) r(k, v)
  where v is not null and a <> 106;
insert into caraterizacao.RespostaAluno (FK_Aluno, AnoLectivo, TipoEnsino, FK_Questionario, Chave, Valor)
  select FK_Aluno, AnoLectivo, TipoEnsino, '994DE5B7-023B-4505-A3C0-F2693879F9C9', Chave, Valor from caraterizacao.RespostaAluno;
