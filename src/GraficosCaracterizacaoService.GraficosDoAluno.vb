' Builds the student characterization charts for the report, one private method per chart, each
' reading the shared student list Me.alunos and storing one GraficoETabela in dGraficos under its
' GraphType. In each result DSGrafico holds the points drawn in the chart and DSTabela the rows of
' the table beside it, with percentages taken against the whole of Me.alunos and rounded to one
' decimal. The four methods on negatives and retentions return at once unless myApp is
' AppItem.Inovar, and read their data by student id through loaders and helper methods. The charts
' that show names fetch them in one query per chart, with an In filter on the ids in use. The
' methods do not call each other, so each depends only on alunos being filled before it runs.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Relatorios.PAA.Logic
Imports Caracterizacao.Load
Imports Caracterizacao.Load.PAA
Imports InovarDal
Imports Caracterizacao
Imports Relatorios.Alunos
Imports InovarMais.Core.Shared

Imports Model = Relatorios.Alunos.Model

Partial Public Class GraficosCaracterizacaoService




    Private Sub Aluno_Num_de_negativas_no_ano_anterior(anoLetivo As Integer, titulo As String)
        ' Outside the Inovar app the method leaves without storing anything, so dGraficos gets no
        ' entry for this GraphType.
        If (Me.myApp <> AppItem.Inovar) Then Exit Sub


        ' Both lookups use anoLetivo - 1, the year before the one reported, and are keyed by
        ' student id; dNegativas maps each student with a record to a number of negative marks.
        Dim dNegativas = NotasDoRegularLoader.GetNegativas(Me.alunos.Select(Function(T) T.PK_IdentAluno), anoLetivo - 1)


        ' Maps students to the subject names where they had negatives; it feeds only the chart,
        ' while dNegativas feeds only the table.
        Dim dDisciplinasComNegativas = NotasDoRegularLoader.DaDisciplinasComNegativas(Me.alunos.Select(Function(t) t.PK_IdentAluno), anoLetivo - 1)

        Dim NumAluno As Integer


        Dim Grafico As New GraficoETabela With {
        .Circular = True,
        .Titulo = titulo
        }

        ' With no record at all the table stays empty, the zero row included.
        If (dNegativas.Values.Any()) Then


            ' One candidate row per count from 0 up to the highest count found.
            For NumNegativas As Int32 = 0 To dNegativas.Values.Max()
                Dim NAlunosNeg = dNegativas.Where(Function(k) k.Value = NumNegativas).Count

                If (NumNegativas = 0) Then
                    ' Students absent from dNegativas are counted as having zero negatives.
                    ' Example: 20 students, 12 in the dictionary of whom 4 have 0, gives 4 + 8 =
                    ' 12 in the zero row.
                    NumAluno = Me.alunos.Select(Function(a) a.PK_IdentAluno).Except(dNegativas.Select(Function(s) s.Key)).Count

                    NAlunosNeg = NAlunosNeg + NumAluno

                End If

                ' Counts that no student has are left out of the table.
                If (NAlunosNeg = 0) Then Continue For

                ' The divisor is the whole class. For example, 3 students out of 20 gives 15.0.
                Dim Percentagem As Double = Math.Round(NAlunosNeg * 100 / Me.alunos.Count, 1)

                ' The value is capped at 100.
                If (Percentagem > 100) Then
                    Percentagem = 100
                End If

                Grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                  .Designacao = NumNegativas,
                  .Valor = NAlunosNeg,
                  .Percentagem = Percentagem
                })

            Next
        End If


        If dDisciplinasComNegativas.Values.Any Then
            ' One slice per distinct subject, valued by how many students list it. A student with
            ' negatives in three subjects adds to three slices, so the slices can total more than
            ' the class.
            For Each disGrupo As String In dDisciplinasComNegativas.SelectMany(Function(c) c.Value).Distinct

                Dim NumDisciplina = dDisciplinasComNegativas.Where(Function(k) k.Value.Any(Function(dd) dd = disGrupo)).Count

                Grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                     .FieldName = disGrupo,
                                     .SerieName = disGrupo,
                                     .Value = NumDisciplina
                                     })


            Next
        End If

        ' Each method writes only its own GraphType key in the shared dGraficos.
        dGraficos(GraphType.Aluno_Num_de_negativas_no_ano_anterior) = Grafico

    End Sub


    Private Sub Aluno_Retencoes_no_ano_de_escolaridade_atual(idAno As Integer, anoLetivo As Integer, titulo As String)
        If (Me.myApp <> AppItem.Inovar) Then Exit Sub

        ' Maps student id to a collection of school-year ids.
        Dim dRetencoes = GetRetencaoNoAno(anoLetivo)


        Dim Grafico As New GraficoETabela With {
            .Circular = True,
            .Titulo = titulo
        }


        Dim RetencoesSim As Integer = 0
        Dim RetencoesNao As Integer = 0


        For Each a In Me.alunos
            ' A student counts as retained in idAno only when that id appears at least twice.
            ' Example: [5, 6, 6] with idAno 6 gives 2 - 1 = 1, so Sim; [5, 6] gives 0, so Não.
            ' Students missing from the dictionary go to Não.
            If dRetencoes.ContainsKey(a.PK_IdentAluno) AndAlso (dRetencoes(a.PK_IdentAluno).Where(Function(x) x = idAno).Count - 1) > 0 Then
                RetencoesSim += 1
                Continue For
            End If
            RetencoesNao += 1
        Next


        ' Every student lands in exactly one counter, so the two percentages add up to 100 apart
        ' from rounding.
        Dim PercentSim As Double = Math.Round(RetencoesSim * 100 / Me.alunos.Count, 1)
        Dim PercentNao As Double = Math.Round(RetencoesNao * 100 / Me.alunos.Count, 1)


        Grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                             .FieldName = "Sim",
                             .SerieName = "Sim",
                             .Value = RetencoesSim
                             })

        Grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                             .FieldName = "Não",
                             .SerieName = "Não",
                             .Value = RetencoesNao
                             })

        Grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                            .Designacao = "Sim",
                            .Valor = RetencoesSim,
                            .Percentagem = PercentSim
                        })

        Grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                            .Designacao = "Não",
                            .Valor = RetencoesNao,
                            .Percentagem = PercentNao
                        })


        dGraficos(GraphType.Aluno_Retencoes_no_ano_de_escolaridade_atual) = Grafico


    End Sub


    Private Sub Aluno_Num_de_retencoes(titulo As String)
        If (Me.myApp <> AppItem.Inovar) Then Exit Sub

        ' Maps student id to a number of retentions.
        Dim drestencoes = GetRetencoes()

        Dim grafico As New GraficoETabela
        grafico.Circular = False
        grafico.Titulo = titulo

        ' Every count from 0 to the highest gets a row, even when no student has it; with no
        ' entry at all only the zero row. Students with no entry in the dictionary are not counted
        ' in the zero row.
        For NumRetencoes As Int32 = 0 To drestencoes.Values.DefaultIfEmpty().Max()
            Dim AlunoRet = drestencoes.Where(Function(x) x.Value = NumRetencoes).Count

            ' Students without an entry appear in no row, so the rows can total less than 100.
            ' Example: 20 students, 10 of them in the dictionary, all with 0, gives 50.0 in the
            ' zero row.
            Dim percentagemRetencoes = Math.Round(AlunoRet * 100 / Me.alunos.Count, 1)

            Dim NameRetencoes = NumRetencoes.ToString

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                        .FieldName = NameRetencoes,
                        .SerieName = NameRetencoes,
                        .Value = AlunoRet
                        })

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                        .Designacao = NameRetencoes,
                        .Valor = AlunoRet,
                        .Percentagem = percentagemRetencoes
                        })
        Next

        dGraficos(GraphType.Aluno_Num_de_retencoes) = grafico


    End Sub


    ''' <summary>
    ''' Bar chart of the school years in which students were retained, with each year shown by name.
    ''' </summary>
    Private Sub Aluno_Ano_de_escolaridade_das_retencoes(titulo As String)
        If (Me.myApp <> AppItem.Inovar) Then Exit Sub


        Dim dAnosEscolaridade = GetAnosRetencoes()

        Dim grafico As New GraficoETabela
        grafico.Circular = False
        grafico.Titulo = titulo

        ' Each school-year id found in any student's list, taken once; it drives both the name
        ' query and the rows.
        Dim NAno = dAnosEscolaridade.Values.SelectMany(Function(km) km).Distinct()


        Dim dAnoEs = (New DALIDENT.NomeAnoEscolarCollection().Where(DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, Comparison.In, NAno).Load()).ToDictionary(
                      Function(dict) dict.Pk_NomeAnoEscolar,
                      Function(dict2) dict2.Nome)


        For Each AnoEs As Int32 In NAno

            ' A student retained in two different years counts in both rows, so the percentages
            ' can add up to more than 100.
            Dim AlunoAnoEs = dAnosEscolaridade.Where(Function(k) k.Value.Any(Function(c) c = AnoEs)).Count

            Dim PercentagemAnoEs = Math.Round(AlunoAnoEs * 100 / Me.alunos.Count, 1)

            ' The dictionary indexer throws KeyNotFoundException when a year id has no loaded
            ' name, and dGraficos is then left unset.
            Dim AnoEscola = dAnoEs(AnoEs)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                    .FieldName = AnoEscola,
                    .SerieName = AnoEscola,
                    .Value = AlunoAnoEs
                    })

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                    .Designacao = AnoEscola,
                    .Valor = AlunoAnoEs,
                    .Percentagem = PercentagemAnoEs
                })

        Next

        dGraficos(GraphType.Aluno_Ano_de_escolaridade_das_retencoes) = grafico

    End Sub


    ''' <summary>
    ''' Builds the gender pie for every app, one slice per distinct Genero value.
    ''' </summary>
    Private Sub Aluno_Genero(titulo As String)

        Dim grafico As New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        For Each gender In Me.alunos.GroupBy(Function(Ra) Ra.Genero)

            Dim genero As String
            Dim NumAlunos = gender.Count
            Dim percentagem = Math.Round(NumAlunos * 100 / Me.alunos.Count, 1)
            Dim sexo = gender.Key

            ' Only "M" maps to Rapazes. Any other key, empty included, becomes Raparigas, so two
            ' different non-M keys give two Raparigas rows.
            genero = If(sexo = "M", "Rapazes", "Raparigas")

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                  .FieldName = genero,
                                  .SerieName = genero,
                                  .Value = NumAlunos
                                  })

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                 .Designacao = genero,
                                 .Valor = NumAlunos,
                                 .Percentagem = percentagem
                                 })


        Next

        dGraficos(GraphType.Aluno_Genero) = grafico

    End Sub


    Private Sub Aluno_Nacionalidade(titulo As String)


        Dim grafico As New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        Dim dNacionalidades = Me.alunos.[Select](Function(s) s.PK_Nacionalidade).Distinct()

        ' Designations for the distinct nationality ids, loaded in one query and keyed by
        ' Pk_NacionalidadeMISI.
        Dim dNacionalidadesDic = (New DALMISI.Nacionalidade_MisiCollection().Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, dNacionalidades).Load()).ToDictionary(
                               Function(dict) dict.Pk_NacionalidadeMISI,
                               Function(dict2) dict2.Designacao)

        For Each kNac In Me.alunos.GroupBy(Function(Ra) Ra.PK_Nacionalidade)

            ' Groups whose id has no designation are skipped, but their students stay in the
            ' divisor, so the shown percentages can total below 100.
            If Not dNacionalidadesDic.ContainsKey(kNac.Key) Then Continue For


            Dim NumAlunos = kNac.Count

            Dim percentegem = Math.Round(NumAlunos * 100 / Me.alunos.Count, 1)


            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                                  .FieldName = dNacionalidadesDic(kNac.Key),
                                  .SerieName = dNacionalidadesDic(kNac.Key),
                                  .Value = NumAlunos
                                     })


            grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
                                   .Designacao = dNacionalidadesDic(kNac.Key),
                                   .Valor = NumAlunos,
                                   .Percentagem = percentegem
                                    })

        Next

        dGraficos(GraphType.Aluno_Nacionalidade) = grafico

    End Sub


    ''' <summary>
    ''' Age chart: bars count students per age, while the table holds summary statistics instead of
    ''' counts.
    ''' </summary>
    Private Sub Aluno_Idade(titulo As String, anoLetivo As Integer)
        ' The count column and percentage heading are hidden because each statistic row writes the
        ' same number into both Valor and Percentagem.
        Dim grafico As New GraficoETabela With {
            .Titulo = titulo,
            .EscondeColunaNumero = True,
            .EscondeTituloPercentagem = True
        }

        ' A deferred query, so Min, Max, Average, the mode and the loop each enumerate alunos
        ' again and call GetIdade anew.
        Dim lstIdades = alunos.Select(Function(a) a.GetIdade(anoLetivo))

        Dim min As Integer = lstIdades.Min()
        Dim max As Integer = lstIdades.Max()
        Dim avg As Double = Math.Round(lstIdades.Average(), 1)
        ' The mode is the age with the largest group. On a tie the age met first in alunos wins,
        ' since GroupBy keeps first-appearance order and OrderByDescending is stable. Example:
        ' ages 12, 12, 13, 14 give min 12, max 14, mode 12 and mean 12.8 (51 / 4 = 12.75).
        Dim moda As Decimal = Math.Round(CDec(lstIdades.GroupBy(Function(i) i).OrderByDescending(Function(g) g.Count()).Select(Function(g) g.Key).FirstOrDefault()), 1)

        ' One bar per age in ascending order.
        For Each age In lstIdades.GroupBy(Function(i) i).OrderBy(Function(g) g.Key)

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                .FieldName = CStr(age.Key),
                .SerieName = CStr(age.Key),
                .Value = age.Count()
            })

        Next

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
            .Designacao = "Mínimo",
            .Percentagem = min,
            .Valor = min
        })

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
            .Designacao = "Máximo",
            .Percentagem = max,
            .Valor = max
        })

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
            .Designacao = "Moda",
            .Percentagem = CDbl(moda),
            .Valor = CDbl(moda)
        })

        grafico.DSTabela.Add(New GraficoETabela.ItemTabela With {
            .Designacao = "Média",
            .Percentagem = avg,
            .Valor = avg
        })

        dGraficos(GraphType.Aluno_Idade) = grafico
    End Sub


    ''' <summary>
    ''' Pie of students by ASE escalão, with no escalão shown as "Sem escalão".
    ''' </summary>
    Private Sub Aluno_ASE(titulo As String)
        Dim grafico As New GraficoETabela
        grafico.Circular = True
        grafico.Titulo = titulo

        ' Null and empty DesignacaoEscalao form separate groups. Both are later labelled "Sem
        ' escalão", so that label can appear twice.
        Dim aases = Me.alunos.GroupBy(Function(a) a.DesignacaoEscalao)


        For Each ase In aases
            Dim escalao As String = ase.Key
            Dim NumAlunos = ase.Count
            Dim percentagem = Math.Round(NumAlunos * 100 / Me.alunos.Count, 1)

            If String.IsNullOrEmpty(escalao) Then
                escalao = "Sem escalão"
            End If

            grafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                  .FieldName = escalao,
                                  .SerieName = escalao,
                                  .Value = NumAlunos
                                  })

            grafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {
                                 .Designacao = escalao,
                                 .Valor = NumAlunos,
                                 .Percentagem = percentagem
                                 })
        Next

        dGraficos(GraphType.Aluno_ASE) = grafico

    End Sub



End Class
