' Builds the table rows and chart series for the student indicators of a characterization report.
' Each method reads the shared alunos list, sometimes with a loader or database lookup, and fills
' a GraficoETabela. Table rows hold a label, a count and a percentage rounded to one decimal;
' chart items hold a series name and a count. The result is stored in the shared dGraficos
' dictionary, where a later call with the same key replaces the earlier chart. GraficoGenerico
' charts answer lists passed in by the caller, while each Aluno_ method computes one fixed
' indicator. The retention and negative-grade tables take their percentages over students whose
' SOResultado is Final_Pos_Recurso; gender and nationality use every student.
Imports Telerik.Reporting
Imports Caracterizacao
Imports Telerik.Reporting.Drawing
Imports InovarDal
Imports SubSonic
Imports Caracterizacao.Load
Imports InovarMais.Reporting
Imports Caracterizacao.Helpers
Imports ServiceStack.Text


Partial Public Class GraficosCaracterizacaoXService

#Region "Membros"

#End Region

#Region "Membros-Privados"

    Private Sub GraficoGenerico(lOpsTable As List(Of String), lOpsGraph As List(Of String), titulo As String, circular As Boolean)

        ' Leaving only when both lists are empty stores no chart for that title.
        Dim temRespostas As Boolean = lOpsTable.Any() OrElse lOpsGraph.Any()
        'Pode acontecer lOps não ter a mesma quantidade de alunos mas não por culpa dos solvers, devido à passagem entre ambientes onde o importador
        'ignorou essa turma porque não existiu correctamente do lado do importador (aqui não podemos validar duplicidades de turma).
        If Not temRespostas Then
            Exit Sub
        End If

        ' Pads each list with blanks up to the number of students, so students without an answer
        ' show up as "Sem resposta". A list longer than alunos makes the loop range empty and is
        ' left untouched.
        If lOpsTable.Count <> alunos.Count Then
            For i As Integer = 1 To alunos.Count - lOpsTable.Count
                lOpsTable.Add("")
            Next
        End If
        If lOpsGraph.Count <> alunos.Count Then
            For i As Integer = 1 To alunos.Count - lOpsGraph.Count
                lOpsGraph.Add("")
            Next
        End If

        ' When any entry passes EJson, the list is rebuilt from the string lists parsed out of
        ' those entries alone. Other entries, padding blanks included, do not reach the counts, so
        ' one student may add several answers.
        If lOpsTable.Any(Function(o) o.EJson) Then
            Dim aux As New List(Of String)
            For Each op As String In lOpsTable
                If op.EJson Then
                    aux.AddRange(op.FromJson(Of List(Of String)))
                End If
            Next
            lOpsTable = aux
        End If

        If lOpsGraph.Any(Function(o) o.EJson) Then
            Dim aux As New List(Of String)
            For Each op As String In lOpsGraph
                If op.EJson Then
                    aux.AddRange(op.FromJson(Of List(Of String)))
                End If
            Next
            lOpsGraph = aux
        End If

        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = circular
        gt.Titulo = titulo
        'Tabela
        For Each g In lOpsTable.GroupBy(Function(op) op).OrderBy(Function(grp) grp.Key)
            Dim designacao As String = If(String.IsNullOrEmpty(g.Key), "Sem resposta", g.Key)
            Dim valor As Integer = g.Count
            Dim percent As Double = Math.Round((valor * 100) / lOpsTable.Count, 1)
            gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = designacao, .Valor = valor, .Percentagem = percent})
        Next
        'Gráfico
        For Each g In lOpsGraph.GroupBy(Function(op) op)
            Dim designacao As String = If(String.IsNullOrEmpty(g.Key), "Sem resposta", g.Key)
            Dim valor As Integer = g.Count
            Dim percent As Double = Math.Round((valor * 100) / lOpsGraph.Count, 1)
            gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = designacao, .SerieName = designacao, .Value = valor})
        Next
        ' Keyed by the title string, unlike the indicator methods, which use numeric or GraphType
        ' keys.
        dGraficos(titulo) = gt
    End Sub

    Private Sub Aluno_Num_de_negativas_no_ano_anterior(anoLetivo As Integer, titulo As String)
        '-> id = 100: Aluno.Num de negativas no ano anterior
        If Not alunos.Any Then Exit Sub
        ' Negative counts come from the previous school year (anoLetivo - 1), and only for
        ' students with the final post-appeal result.
        Dim _lAlunosFinal = alunos.FindAll(Function(al) al.SOResultado = _Cache.SO_RESULTADOS.Final_Pos_Recurso)
        Dim dic = Caracterizacao.Load.NotasDoRegularLoader.GetNegativas((From a In _lAlunosFinal Select a.PK_IdentAluno).ToList, anoLetivo - 1) 'aluno -> num de negativas
        Dim dicAlunosComNegativas = Caracterizacao.Load.NotasDoRegularLoader.DaDisciplinasComNegativas((From a In _lAlunosFinal Select a.PK_IdentAluno).ToList, anoLetivo - 1)

        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        ' DefaultIfEmpty makes Max return 0 for an empty dictionary, so the loop still runs once
        ' for the zero row.
        For numNegativas As Integer = 0 To dic.Values.DefaultIfEmpty().Max
            Dim numAlunos As Integer = dic.Where(Function(dd) dd.Value.Equals(numNegativas)).Count
            If numNegativas = 0 Then
                ' Students absent from dic count as having no negatives. Example: 20 final
                ' students with 5 in dic, 2 of them at 0, give a zero row of 2 + 15 = 17.
                numAlunos += _lAlunosFinal.Count - dic.Count
            End If
            ' Counts that nobody has are left out of the table, so gaps such as 0, 1, 3 can
            ' appear.
            If numAlunos = 0 Then Continue For
            Dim perc As Double = Math.Round((numAlunos * 100) / _lAlunosFinal.Count, 1)
            ' The integer count is stored directly as Designacao, so the label is its text form.
            gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = numNegativas, .Valor = numAlunos, .Percentagem = perc})
        Next

        'PARA CADA ALUNO->LISTA NEGATIVAS (DISCIPLINAS)
        'TRANSFORMA EM SÉRIES PRETENDIDAS (DISTINTAS)
        For Each serieName In dicAlunosComNegativas.SelectMany(Function(kvp) kvp.Value).Distinct
            ' Each distinct subject with negatives becomes one series. A student with negatives in
            ' several subjects is counted in each of them.
            Dim numAlunos As Integer = dicAlunosComNegativas.Where(Function(dd) dd.Value.Contains(serieName)).Count
            Dim perc As Double = Math.Round((numAlunos * 100) / dicAlunosComNegativas.Count, 1)
            gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = serieName, .SerieName = serieName, .Value = numAlunos})
        Next

        ' Stored under the literal key 100, where the other methods use GraphType members.
        dGraficos(100) = gt

    End Sub

    Private Sub Aluno_Retencoes_no_ano_de_escolaridade_atual(idAno As Integer, anoLetivo As Integer, titulo As String)
        '-> id = 101: Aluno.Retencoes no ano de escolaridade atual
        If Not alunos.Any Then Exit Sub
        Dim _lAlunosFinal = alunos.FindAll(Function(al) al.SOResultado = _Cache.SO_RESULTADOS.Final_Pos_Recurso)
        Dim dic As Dictionary(Of Integer, List(Of Integer)) = GetRetencaoNoAno(anoLetivo)

        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        Dim numSim As Integer = 0
        Dim numNao As Integer = 0

        For Each a In _lAlunosFinal
            If dic.ContainsKey(a.PK_IdentAluno) Then 'tenho retenções
                'retive mais do que uma vez neste ano de escolaridade que estou a ver
                If dic(a.PK_IdentAluno).Where(Function(an) an = idAno).Count - 1 > 0 Then
                    numSim += 1
                    Continue For
                End If
            End If
            numNao += 1
        Next

        ' If alunos has entries but none has the final result, VB's floating division gives 0 / 0,
        ' which is NaN, and rounding keeps it NaN.
        Dim percSim As Double = Math.Round((numSim * 100) / _lAlunosFinal.Count, 1)
        Dim percNao As Double = Math.Round((numNao * 100) / _lAlunosFinal.Count, 1)

        gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = "Sim", .SerieName = "Sim", .Value = numSim})
        gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = "Não", .SerieName = "Não", .Value = numNao})

        gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = numSim, .Percentagem = percSim})
        gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = "Não", .Valor = numNao, .Percentagem = percNao})

        dGraficos(GraphType.Aluno_Retencoes_no_ano_de_escolaridade_atual) = gt
    End Sub

    Private Sub Aluno_Num_de_retencoes(titulo As String)
        '-> id = 102: Aluno.Num de retencoes
        If Not alunos.Any Then Exit Sub
        Dim _lAlunosFinal = alunos.FindAll(Function(al) al.SOResultado = _Cache.SO_RESULTADOS.Final_Pos_Recurso)
        Dim dic As Dictionary(Of Integer, Integer) = GetRetencoes() 'Aluno - nretencoes

        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = False
        gt.Titulo = titulo

        ' Unlike the negatives chart, every count from 0 to the maximum gets a row, even with zero
        ' students. Students absent from dic are not added to the zero row.
        For numRetencoes As Integer = 0 To dic.Values.DefaultIfEmpty().Max
            Dim numAlunos As Integer = dic.Where(Function(dd) dd.Value.Equals(numRetencoes)).Count
            ' The count comes from GetRetencoes without the final-result filter, but the
            ' percentage divides by the filtered student count.
            Dim perc As Double = Math.Round((numAlunos * 100) / _lAlunosFinal.Count, 1)
            Dim designacao As String = numRetencoes.ToString()
            gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = designacao, .SerieName = designacao, .Value = numAlunos})
            gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = designacao, .Valor = numAlunos, .Percentagem = perc})
        Next

        dGraficos(GraphType.Aluno_Num_de_retencoes) = gt
    End Sub

    Private Sub Aluno_Ano_de_escolaridade_das_retencoes(titulo As String)
        '-> id = 103: Aluno.Ano de escolaridade das retenções ()
        'NÃO É LECTIVO PRECISO
        If Not alunos.Any Then Exit Sub
        Dim _lAlunosFinal = alunos.FindAll(Function(al) al.SOResultado = _Cache.SO_RESULTADOS.Final_Pos_Recurso)
        Dim dic As Dictionary(Of Integer, List(Of Integer)) = GetAnosRetencoes() 'Aluno -> List of AE (possivelmente repetidos)

        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = False
        gt.Titulo = titulo

        'gero séries para cada AE ( num gráfico de barras)
        'para cada AE ( considerado ano de retenção) Quantas vezes cada aluno teve retenção nesse ano de escolaridade.
        Dim lAnosEscolaridade = (From aluno_AEs In dic.Values Select aluno_AEs).SelectMany(Function(aeList) aeList).Distinct
        ' Fetches the names of all distinct school years in one query. A year with no name row
        ' makes dicNome throw KeyNotFoundException below.
        Dim dicNome = (New DALIDENT.NomeAnoEscolarCollection).Where(DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, Comparison.In, lAnosEscolaridade).Load.ToDictionary(Function(k) k.Pk_NomeAnoEscolar, Function(v) v.Nome)

        For Each AnoEscolar In lAnosEscolaridade
            Dim keyAnoEscolaridade = AnoEscolar 'Como num gráfico em parameters o enunciado é executado como lambda expression e pode trabalhar com vars q estejam fora dele
            'se o keyAE estiver no AE_alunos então deu retenção nesse ano
            'Gráfico
            Dim numAlunos As Integer = dic.Where(Function(aNum) aNum.Value.Contains(keyAnoEscolaridade)).Count
            Dim perc As Double = Math.Round((numAlunos * 100) / _lAlunosFinal.Count, 1)
            Dim serieName As String = dicNome(keyAnoEscolaridade) 'get nome do AE

            gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = serieName, .SerieName = serieName, .Value = numAlunos})
            gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = serieName, .Valor = numAlunos, .Percentagem = perc})
        Next

        dGraficos(GraphType.Aluno_Ano_de_escolaridade_das_retencoes) = gt
    End Sub

    Private Sub Aluno_Genero(titulo As String)
        '-> id = 104: Aluno.Genero
        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo


        For Each g In alunos.GroupBy(Function(a) a.Genero)
            Dim genero As String = g.Key
            Dim numAlunos = g.Count
            Dim perc As Double = Math.Round((numAlunos * 100) / alunos.Count, 1)
            ' Any gender value other than "M", null included, is labelled "Raparigas".
            Dim designacao As String = If(genero = "M", "Rapazes", "Raparigas")
            gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = designacao, .SerieName = designacao, .Value = numAlunos})
            gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = designacao, .Valor = numAlunos, .Percentagem = perc})
        Next

        dGraficos(GraphType.Aluno_Genero) = gt
    End Sub

    Private Sub Aluno_Nacionalidade(titulo As String)
        '-> id = 105: Aluno.Nacionalidade

        Dim gt As New GraficosCaracterizacaoXService.GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        'Do nomes
        Dim lNacionalidades As IEnumerable(Of Integer) = From a In alunos Select a.FK_NacionalidadeMisi Distinct
        ' Resolves all nationality names in one query with Comparison.In before grouping. An id
        ' without a matching row makes dicNomes throw KeyNotFoundException in the loop.
        Dim dicNomes = (New DALMISI.Nacionalidade_MisiCollection).Where(DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, lNacionalidades).Load.ToDictionary(Function(k) k.PK_NacionalidadeMisi, Function(v) v.Designacao)

        ' Each nationality id becomes one slice. Percentages are taken over all students, not only
        ' those with the final result.
        For Each g In alunos.GroupBy(Function(a) a.FK_NacionalidadeMisi)
            Dim idNacionalidade As Integer = g.Key
            Dim numAlunos = g.Count
            Dim perc As Double = Math.Round((numAlunos * 100) / alunos.Count, 1)
            gt.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = dicNomes(idNacionalidade), .SerieName = dicNomes(idNacionalidade), .Value = numAlunos})
            gt.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = dicNomes(idNacionalidade), .Valor = numAlunos, .Percentagem = perc})
        Next

        dGraficos(GraphType.Aluno_Nacionalidade) = gt
    End Sub
#End Region


End Class
