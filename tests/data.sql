-- Test data: regular class 11 (students 1101-1112) and vocational class 12 (1201-1204), year 2030,
-- questionnaire 'T'. Parents' and guardians' birth dates are 1 January of the year that gives
-- them the age named, so their ages today are fixed.
create function pg_temp.nascido_ha(idade int) returns date as $$
  select make_date(extract(year from current_date)::int - idade, 1, 1) $$ language sql;
insert into dbo.NomeAnoEscolar values (5, '5.º ano'), (6, '6.º ano'), (7, '7.º ano');
insert into dbo.Parentesco_Misi values (1, 'Mãe'), (2, 'Pai');
insert into dbo.I_IdentAluno (PK_IdentAluno, SEXO, ID_Nacionalidade, NASCIMENTO, DataNascimento_Mae, DataNascimento_Pai)
  select a, case when a <= 1105 then 'M' else 'F' end, 1,
    case a when 1101 then date '2017-09-15' when 1102 then date '2017-09-16' else date '2017-01-01' end,
    case a when 1101 then pg_temp.nascido_ha(30) when 1102 then pg_temp.nascido_ha(31) when 1103 then pg_temp.nascido_ha(35)
      when 1104 then pg_temp.nascido_ha(40) end,
    case a when 1101 then pg_temp.nascido_ha(30) when 1102 then pg_temp.nascido_ha(32) end
  from generate_series(1101, 1112) a union all select a, 'F', 1, date '2014-01-01', null, null from generate_series(1201, 1204) a;
insert into dbo.D_EncarregadoEducacao (PK_EncarregadoEducacao, Tipo, DataNascimento)
  select a + 6000, 1, pg_temp.nascido_ha(case a when 1101 then 52 when 1102 then 45 else 40 end)
  from generate_series(1101, 1111) a union all select a + 6000, 2, pg_temp.nascido_ha(40) from generate_series(1201, 1204) a
  union all select 7112, 1, null;

-- 1101 repeats the 7th grade now; 1102 repeated the 5th and the 6th.
insert into dbo.D_PercursoEscolarAluno select a, 5, 2028 from generate_series(1103, 1112) a;
insert into dbo.D_PercursoEscolarAluno select a, 6, 2029 from generate_series(1103, 1112) a;
insert into dbo.D_PercursoEscolarAluno values (1101, 5, 2027), (1101, 6, 2028), (1101, 7, 2029),
  (1102, 5, 2026), (1102, 5, 2027), (1102, 6, 2028), (1102, 6, 2029);

-- Class 13 has no student.
insert into inovar.M_Turma values (11, 2030, 7), (13, 2030, 7);
insert into inovar.M_Matricula select a + 5000, a, 11, 1, a + 6000 from generate_series(1101, 1112) a;
insert into inovar.C_Disciplina values (1, 'Matemática'), (2, 'Inglês'), (3, 'Português Língua Não Materna');
insert into inovar.C_MatrizCurricular values (3, 3);
insert into inovar.M_OfertaCurricular values (3, 3);
insert into inovar.M_OfertaTurno values (3, 3);
insert into inovar.M_LinhaMatricula values (6112, 3, 1);
-- Grades of 2029: 1101 failed both subjects, 1102 Mathematics; 1111 and 1112 have none.
insert into inovar.A_NotaFinal select a, 2029, d, 4 from generate_series(1101, 1110) a, generate_series(1, 2) d;
update inovar.A_NotaFinal set Nota = 2 where (FK_Aluno, FK_Disciplina) in ((1101, 1), (1101, 2), (1102, 1));

insert into inovarprofissional.M_Turma values (12, 2030, 10);
insert into inovarprofissional.C_Disciplina values (121, 'Português'), (122, 'Português Língua Não Materna');
insert into inovarprofissional.C_MatrizCurricular values (121, 121), (122, 122);
insert into inovarprofissional.C_DistribuicaoCurricular values (121, 121), (122, 122);
insert into inovarprofissional.M_OfertaCurricular values (121, 121, 12), (122, 122, 12);
insert into inovarprofissional.M_OfertaTurno values (121, 121), (122, 122);
insert into inovarprofissional.M_Matricula select a + 5000, a, a + 6000 from generate_series(1201, 1204) a;
insert into inovarprofissional.M_LinhaMatricula select a + 5000, 121, 1 from generate_series(1201, 1204) a union all select 6201, 122, 1;

insert into caraterizacao.Questionario values ('T', 2030), ('994DE5B7-023B-4505-A3C0-F2693879F9C9', 2030), ('R', 2030);
insert into caraterizacao.Pergunta (PerguntaId, FK_Questionario, Ordem, Ativo, Propriadade)
  select n, 'T', n, p <> 'NEE', p from unnest(array['Sexo', 'Idade 15 Set', 'PLNM', 'Nº de negativas no ano anterior',
    'Retenções no ano de escolaridade atual', 'Nº de retenções', 'Ano de escolaridade das retenções', 'Saúde', 'Idade Mãe',
    'Parentesco do Encarregado de Educação', 'NEE', 'Idade Pai', 'Medicação', 'Portugues lingua não materna']) with ordinality as t(p, n);
insert into caraterizacao.Pergunta values (20, 'T', 20, true, 'Desportos', 'Que desportos praticas?', true, 0, null),
  (21, 'T', 21, true, 'Clube', 'Que clube frequentas?', true, 1, null),
  (22, 'T', 22, true, 'Estudo', 'Horas de estudo', true, 3, '{"1": "2", "2": "5", "3": "10"}'),
  (30, '994DE5B7-023B-4505-A3C0-F2693879F9C9', 1, true, 'Sexo', null, false, null, null),
  (40, 'R', 1, true, 'Nº de retenções', null, false, null, null);
insert into caraterizacao.RespostaAluno (FK_Aluno, AnoLectivo, TipoEnsino, FK_Questionario, Chave, Valor)
  select a, 2030, case when a < 1200 then 0 else 1 end, 'T', k, v from
    (select generate_series(1101, 1112) union all select generate_series(1201, 1204)) s(a), lateral (values
      ('Saúde', case when a <= 1105 then 'Sim' when a <= 1110 or a > 1200 then 'Não' end),
      ('Problemas de Saúde', case a when 1101 then '["Asma", "Alergia"]' when 1102 then '["Asma"]' end),
      ('Medicação', case when a = 1101 then 'Sim' end), ('SaudeMedicacao', case when a = 1101 then '["Ventilan"]' end),
      ('Desportos', case when a <= 1111 then '["Futebol", "Desporto ' || lpad((a - 1100)::text, 2, '0') || '"' ||
        case when a <= 1103 then ', "Natação"' else '' end || ']' end),
      ('Clube', case when a <= 1104 then 'Outras respostas' when a < 1200 then 'Clube ' || lpad((a - 1104)::text, 2, '0')
        else 'Clube ' || lpad((a - 1192)::text, 2, '0') end),
      ('Estudo', case when a in (1101, 1102) then '3' when a between 1103 and 1105 then '1' when a = 1201 then '2' end)) r(k, v)
  where v is not null;
