' Tallies students' answers into chart and table datasets, caps how many items each one shows, and
' turns them into Telerik reports. GraficoGenerico counts one list of answers into a
' GraficoETabela and stores it in the shared dGraficos dictionary under its title. ManageOutros
' then reworks every stored entry, folding the items beyond a fixed limit into one "Outras
' respostas" item. GenerateRpt and GenerateRptIsolado copy each entry's table rows and chart
' points into report table objects. For the caps to appear in a report, ManageOutros has to run
' after the charts are built and before a report method is called.
Imports InovarMais.Reporting
Imports System.Collections.Generic
Imports ServiceStack.Text
Imports System.Linq
Imports Relatorios
Imports Relatorios.PAA
Imports SubSonic
Imports System.Data
Imports System.Data.SqlClient
Imports Caracterizacao.Helpers
Imports Telerik.Reporting

Partial Public Class GraficosCaracterizacaoXService

    ''' <summary>
    ''' Caps each entry's chart and table separately but in the same way, so both keep at most nMax
    ''' items, the last being the combined "Outras respostas".
    ''' </summary>
    Private Sub ManageOutros()
        For Each kvp In dGraficos

            ' Pie charts keep up to 12 items and bar charts up to 10.
            Dim nMax As Integer = If(kvp.Value.Circular, 12, 10)

            With kvp.Value

                ' Interval data keeps the order GraficoGenerico gave it. Other data is sorted with
                ' the largest counts first, so the items kept at the head are the most frequent.
                If Not .Intervalo Then
                    .DSGrafico = .DSGrafico.OrderByDescending(Function(x) x.Value).ToList()
                    .DSTabela = .DSTabela.OrderByDescending(Function(x) x.Valor).ToList()
                End If

                Dim mainDs = .DSGrafico.FindAll(Function(x) x.SerieName = "Sem resposta")
                Dim mainTAB = .DSTabela.FindAll(Function(x) x.Designacao = "Sem resposta")

                ' The alphabetical re-sort below is skipped when a "Sem resposta" item existed
                ' before capping or the data is intervals. In those cases the list stays in the
                ' order set above.
                Dim ordenaGrafico = Not (mainDs.Any(Function(x) x.SerieName = "Sem resposta") OrElse .Intervalo)

                If .DSGrafico.Count > nMax Then

                    ' Example: 15 bar items with nMax 10 keep the first 9. The other 6 are summed
                    ' into one new item, which gives 10 in total.
                    Dim othersMain = .DSGrafico.Take(nMax - 1).ToList

                    Dim others = .DSGrafico.Skip(nMax - 1).Take(.DSGrafico.Count - (nMax - 1)).ToList
                    Dim outrasRespostas = othersMain.FindAll(Function(x) x.SerieName = "Outras respostas")

                    ' An "Outras respostas" item already in the kept head is moved into the summed
                    ' tail, so the result has a single item with that name.
                    If outrasRespostas.Any Then
                        others.AddRange(outrasRespostas)
                        outrasRespostas.ForEach(Sub(x) othersMain.Remove(x))
                    End If

                    othersMain.Add(New GraficoETabela.ItemGrafico With {.SerieName = "Outras respostas", .FieldName = "Outras respostas", .Value = others.Sum(Function(x) x.Value)})

                    .DSGrafico = othersMain

                End If

                If ordenaGrafico Then .DSGrafico = .DSGrafico.OrderBy(Function(x) x.SerieName).ToList

                Dim ordenaTabela = Not (mainTAB.Any(Function(x) x.Designacao = "Sem resposta") OrElse .Intervalo)

                If .DSTabela.Count > nMax Then

                    Dim othersMain = .DSTabela.Take(nMax - 1).ToList

                    Dim others = .DSTabela.Skip(nMax - 1).Take(.DSTabela.Count - (nMax - 1)).ToList

                    Dim outrasRespostas = othersMain.FindAll(Function(x) x.Designacao = "Outras respostas")

                    If outrasRespostas.Any Then
                        others.AddRange(outrasRespostas)
                        outrasRespostas.ForEach(Sub(x) othersMain.Remove(x))
                    End If

                    ' Counts and percentages of the folded rows are both summed, so the row's
                    ' percentage is the share of all folded answers.
                    othersMain.Add(New GraficoETabela.ItemTabela With {.Designacao = "Outras respostas", .Valor = others.Sum(Function(x) x.Valor), .Percentagem = others.Sum(Function(x) x.Percentagem)})

                    .DSTabela = othersMain

                End If

                If ordenaTabela Then .DSTabela = .DSTabela.OrderBy(Function(x) x.Designacao).ToList

            End With
        Next
    End Sub


    ''' <summary>
    ''' Builds the class report in the order dGraficos enumerates. Each entry becomes one table
    ''' whose rows come from DSTabela and whose chart points come from DSGrafico, copied unchanged.
    ''' </summary>
    Public Function GenerateRpt(ByVal anoLetivo As String, ByVal DT As String, ByVal escola As String, ByVal turma As String, ByVal titulo As String) As Telerik.Reporting.Report

        Dim rConstrutor As New Relatorios.Alunos.EB205_PlanoTurma.Construtor()
        rConstrutor.AnoLetivo = anoLetivo
        rConstrutor.DiretorTurma = DT
        rConstrutor.NomeDaEscola = escola
        rConstrutor.NomeDaTurma = turma

        Dim tabelas As New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each kvp In dGraficos

            Dim tabela = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela
            ' Non-circular entries are drawn as bar charts.
            tabela.isGraficoBarras = Not kvp.Value.Circular
            tabela.SuprimeColunaNumero = kvp.Value.EscondeColunaNumero


            tabela.Titulo = kvp.Value.Titulo
            tabela.TituloPercentagem = "%"
            If kvp.Value.EscondeTituloPercentagem Then tabela.TituloPercentagem = ""

            tabela.LinhasDaTabela = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)

            For Each row In kvp.Value.DSTabela

                Dim linha = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha
                linha.Descricao = row.Designacao
                linha.Numero = row.Valor
                linha.Percentagem = row.Percentagem
                tabela.LinhasDaTabela.Add(linha)

            Next

            tabela.DadosDoGrafico = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)

            For Each chartRow In kvp.Value.DSGrafico

                Dim dado = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados
                dado.FieldName = chartRow.FieldName
                dado.SerieName = chartRow.SerieName
                dado.TotalField = chartRow.Value

                tabela.DadosDoGrafico.Add(dado)
            Next

            tabelas.Add(tabela)
        Next

        Dim report As New Relatorios.Alunos.Subreport_CaracterizacaoDaTurma(rConstrutor, titulo)
        report.setToSubTabelaCaracterizacaoDaTurma(tabelas)

        Return report

    End Function

    ''' <summary>
    ''' Maps the entries to tables exactly as GenerateRpt does, but uses a different report type
    ''' that is keyed by report id and switched into the mode for several classes.
    ''' </summary>
    Public Function GenerateRptIsolado(ByVal anoLetivo As String, ByVal idRelatorio As String, ByVal turma As String) As Telerik.Reporting.Report

        Dim rConstrutor As New Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos.Construtor
        rConstrutor.AnoLetivoTurma = anoLetivo
        rConstrutor.IDRelatorio = idRelatorio


        Dim tabelas As New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each kvp In dGraficos

            Dim tabela = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela
            tabela.isGraficoBarras = Not kvp.Value.Circular
            tabela.SuprimeColunaNumero = kvp.Value.EscondeColunaNumero


            tabela.Titulo = kvp.Value.Titulo
            tabela.TituloPercentagem = "%"
            If kvp.Value.EscondeTituloPercentagem Then tabela.TituloPercentagem = ""

            tabela.LinhasDaTabela = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)

            For Each row In kvp.Value.DSTabela

                Dim linha = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha
                linha.Descricao = row.Designacao
                linha.Numero = row.Valor
                linha.Percentagem = row.Percentagem
                tabela.LinhasDaTabela.Add(linha)

            Next

            tabela.DadosDoGrafico = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)

            For Each chartRow In kvp.Value.DSGrafico

                Dim dado = New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados
                dado.FieldName = chartRow.FieldName
                dado.SerieName = chartRow.SerieName
                dado.TotalField = chartRow.Value

                tabela.DadosDoGrafico.Add(dado)
            Next

            tabelas.Add(tabela)
        Next

        Dim report As New Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos(rConstrutor)
        report.setToSubTabelaCaracterizacaoDaTurma(tabelas)

        report.AtivarModoComVariasTurmas(turma)

        Return report

    End Function

    ''' <summary>
    ''' Counts how often each answer occurs and stores the result in dGraficos under titulo,
    ''' replacing any earlier entry with that title. An empty list adds nothing.
    ''' </summary>
    Private Sub GraficoGenerico(ByVal lOps As List(Of String), ByVal titulo As String, ByVal circular As Boolean, Optional ByVal intervalo As Boolean = False)

        If Not lOps.Any Then Exit Sub

        ' Pads with empty answers up to the number of students, so students without an answer
        ' count as "Sem resposta". A longer list is left as it is, because the loop then runs zero
        ' times.
        If lOps.Count <> alunos.Count Then
            Dim tmp = alunos.Count - lOps.Count
            For i = 1 To tmp
                lOps.Add("")
            Next
        End If

        ' When any entry is JSON, each JSON entry is read as a list of strings. Without intervals
        ' the lists are flattened, so one student can add several answers. Example: ["A","B"],
        ' ["A"] and "" give A, B, A plus one empty answer, so A is 2 of 4, or 50%.
        If lOps.Any(Function(x) Utils.EJson(x)) Then
            Dim intervals As New List(Of Tuple(Of Integer, Integer))
            Dim list As New List(Of String)

            Dim errosNaoCorrigidos = 0

            For Each op In lOps
                If Utils.EJson(op) Then
                    Dim lsItems = op.FromJson(Of List(Of String))()
                    If intervalo Then
                        ' In interval mode only the first and last items of each list are kept, as
                        ' a start and end pair.
                        intervals.Add(New Tuple(Of Integer, Integer)(lsItems.First(), lsItems.Last()))
                    Else
                        list.AddRange(lsItems)
                    End If
                Else
                    errosNaoCorrigidos += 1
                End If
            Next

            If intervalo Then
                ' The pairs are ordered by their start, and only each pair's end is kept as the
                ' answer text.
                lOps = intervals.OrderBy(Function(x) x.Item1).Select(Function(x) CStr(x.Item2)).ToList
            Else
                lOps = list
            End If

            ' Entries that were not JSON come back as empty answers, so they still count as "Sem
            ' resposta" and stay in the total.
            For i = 1 To errosNaoCorrigidos
                lOps.Add("")
            Next


        End If


        Dim g = New GraficoETabela
        g.Circular = circular
        g.Titulo = titulo

        g.Intervalo = intervalo

        ' Normal groups are sorted by answer text. Interval groups keep first-appearance order,
        ' which follows the sorted starts.
        Dim qry = lOps.GroupBy(Function(x) x).OrderBy(Function(x) x.Key).ToList
        If intervalo Then
            qry = lOps.GroupBy(Function(x) x).ToList
        End If


        For Each grp In qry

            Dim currentKey = If(String.IsNullOrEmpty(grp.Key), "Sem resposta", grp.Key)
            Dim value = grp.Count
            ' Percentages use all entries, empty ones included, rounded to one decimal. For
            ' example, 1 of 3 gives 33.3.
            Dim percentagem = Math.Round((value * 100) / lOps.Count, 1)

            g.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = currentKey, .SerieName = currentKey, .Value = value})
            g.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = currentKey, .Valor = value, .Percentagem = percentagem})

        Next

        ' Assigning through the indexer overwrites an existing entry with the same title instead
        ' of failing.
        dGraficos(titulo) = g

    End Sub


End Class
