' Builds class-characterization charts and tables from per-student answer lists and turns them
' into Telerik reports. The GraficoGenerico overloads pad each answer list to the number of
' students and expand JSON-encoded answers. They count each distinct answer and store a
' GraficoETabela in the shared dGraficos under its title. ManageOutros reorders each stored chart
' and table and folds the entries past a size limit into one "Outras respostas" entry. GenerateRpt
' and GenerateRptIsolado read dGraficos as it stands, so the folding appears in a report only when
' ManageOutros ran before them.
Imports Caracterizacao.Helpers
Imports Telerik.Reporting
Imports Telerik.Charting.Styles
Imports RelatoriosPAA = Relatorios.PAA
Imports ServiceStack.Text
Imports System.Web.HttpContext

Partial Public Class GraficosCaracterizacaoService

    ''' <summary>
    ''' Works on every entry of dGraficos in place, handling the chart series and the table rows
    ''' separately but by the same rules, so the two can end up with different entries.
    ''' </summary>
    Private Sub ManageOutros()
        For Each item In dGraficos
            ' Pie charts may keep up to 12 entries and bar charts up to 10, with the last slot
            ' taken by "Outras respostas" when folding happens.
            Dim nMax = If(item.Value.Circular, 12, 10)
            If Not item.Value.Intervalos Then
                ' Only non-interval data is ranked by count; interval data keeps the order
                ' GraficoGenerico gave it, so its bins stay in sequence.
                item.Value.DSGrafico = item.Value.DSGrafico.OrderByDescending(Function(x) x.Value).ToList
                item.Value.DSTabela = item.Value.DSTabela.OrderByDescending(Function(x) x.Valor).ToList
            End If

            'Validar se existem sem resposta e Outras respostas
            Dim lValsDS As List(Of GraficoETabela.ItemGrafico) = item.Value.DSGrafico.FindAll(Function(x) x.SerieName.ToLower = "sem resposta" OrElse x.SerieName.ToLower = "outras respostas")
            Dim lValsDT As List(Of GraficoETabela.ItemTabela) = item.Value.DSTabela.FindAll(Function(x) x.Designacao.ToLower = "sem resposta" OrElse x.Designacao.ToLower = "outras respostas")

            ' Evaluated before folding, so it reflects only the labels that came from the data; an
            ' "Outras respostas" entry added below does not change it.
            Dim validaOutras As Boolean = Not lValsDS.Any(Function(rY) rY.SerieName.ToLower = "outras respostas") AndAlso Not item.Value.Intervalos

            If item.Value.DSGrafico.Count > nMax Then 'Retirar os sem resposta temporariamente
                Dim dsG As List(Of GraficoETabela.ItemGrafico) = item.Value.DSGrafico
                ' Example for a bar chart with 14 series: the first 9 are kept and the other 5 go
                ' to dsGSR, giving 9 + 1 = 10 entries after the sum is appended.
                Dim dsGTemp As List(Of GraficoETabela.ItemGrafico) = dsG.Take(nMax - 1).ToList
                Dim dsGSR As List(Of GraficoETabela.ItemGrafico) = dsG.Skip(nMax - 1).Take((item.Value.DSGrafico.Count - (nMax - 1))).ToList
                Dim tallestBar As GraficoETabela.ItemGrafico = dsGSR.First 'Prepara-se para analisar o utlimo valor da tabela truncada
                ' In count-descending data no kept item is smaller than the first dropped one, so
                ' this move only takes effect for interval data, whose order is not by count.
                Dim lSRDS As List(Of GraficoETabela.ItemGrafico) = dsGTemp.FindAll(Function(rX) rX.Value < tallestBar.Value)
                If lSRDS.Any Then
                    dsGSR.AddRange(lSRDS) 'Adicionar os sem respostas a DSSemRespostas
                    lSRDS.ForEach(Sub(rX) dsGTemp.Remove(rX)) 'Retirar sem resposta do dataset
                End If

                dsG = dsGTemp
                ' The new entry's value is the total count of everything moved out, including any
                ' "Sem resposta" entry that fell past the limit.
                dsG.Add(New GraficoETabela.ItemGrafico() With {.SerieName = "Outras respostas", .FieldName = "Outras respostas", .Value = dsGSR.Sum(Function(x) x.Value)}) 'Adicionar os sem resposta 
                item.Value.DSGrafico = dsG
            End If

            If validaOutras Then
                ' Alphabetical order by label, so "Outras respostas" and "Sem resposta" sit among
                ' the other answers by name rather than at the end.
                item.Value.DSGrafico = item.Value.DSGrafico.OrderBy(Function(sT) sT.SerieName).ToList
            End If

            'Validações Tabela
            Dim validaOutrasT As Boolean = Not lValsDT.Any(Function(rY) rY.Designacao.ToLower = "outras respostas") AndAlso Not item.Value.Intervalos

            ' Same folding for the table rows, compared on Valor instead of Value.
            If item.Value.DSTabela.Count > nMax Then
                Dim dsT As List(Of GraficoETabela.ItemTabela) = item.Value.DSTabela
                Dim dsTTemp As List(Of GraficoETabela.ItemTabela) = dsT.Take(nMax - 1).ToList
                Dim dsTSR As List(Of GraficoETabela.ItemTabela) = dsT.Skip(nMax - 1).Take((item.Value.DSTabela.Count - (nMax - 1))).ToList
                Dim tallestBar As GraficoETabela.ItemTabela = dsTSR.First
                Dim lSRDST As List(Of GraficoETabela.ItemTabela) = dsTTemp.FindAll(Function(rX) rX.Valor < tallestBar.Valor)
                If lSRDST.Any Then
                    dsTSR.AddRange(lSRDST)
                    lSRDST.ForEach(Sub(rX) dsTTemp.Remove(rX))
                End If

                dsT = dsTTemp
                ' Percentages of the folded rows are summed as already rounded, so the total may
                ' differ slightly from a percentage computed from the summed count.
                dsT.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Outras respostas", .Valor = dsTSR.Sum(Function(x) x.Valor), .Percentagem = dsTSR.Sum(Function(x) x.Percentagem)})
                item.Value.DSTabela = dsT
            End If

            If validaOutrasT Then
                item.Value.DSTabela = item.Value.DSTabela.OrderBy(Function(sT) sT.Designacao).ToList
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns every chart in dGraficos, in its enumeration order, into a table-and-chart block and
    ''' hands the list to a subreport built around the EB205 constructor and the given title.
    ''' </summary>
    Public Function GenerateRpt(anoLetivo As String, DT As String, escola As String, turma As String, titulo As String) As Report

        Dim rpt As New Relatorios.Alunos.EB205_PlanoTurma.Construtor With {.AnoLetivo = anoLetivo, .DiretorTurma = DT, .NomeDaEscola = escola, .NomeDaTurma = turma}

        Dim listTabelas As New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each item In dGraficos
            Dim cTable As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela

            cTable.isGraficoBarras = Not item.Value.Circular
            cTable.SuprimeColunaNumero = item.Value.EscondeColunaNumero
            cTable.Titulo = item.Value.Titulo
            cTable.TituloPercentagem = "%"
            ' Hiding the header only blanks the text; the percentage values are still passed in
            ' each row.
            If item.Value.EscondeTituloPercentagem Then
                cTable.TituloPercentagem = ""
            End If

            'Get table rows
            cTable.LinhasDaTabela = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)
            For Each r In item.Value.DSTabela
                ' Counts are stored as numbers and narrowed to Integer here, and again for the
                ' chart values below.
                Dim rowD As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha With {.Descricao = r.Designacao, .Numero = CInt(r.Valor), .Percentagem = r.Percentagem}
                cTable.LinhasDaTabela.Add(rowD)
            Next

            cTable.DadosDoGrafico = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)

            For Each v In item.Value.DSGrafico
                Dim d As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados With {.FieldName = v.FieldName, .SerieName = v.SerieName, .TotalField = CInt(v.Value)}
                cTable.DadosDoGrafico.Add(d)
            Next

            listTabelas.Add(cTable)
        Next

        Dim subR As New Relatorios.Alunos.Subreport_CaracterizacaoDaTurma(rpt, titulo)
        subR.setToSubTabelaCaracterizacaoDaTurma(listTabelas)

        Return subR
    End Function

    ''' <summary>
    ''' Same conversion as GenerateRpt, but the blocks go into the standalone EB206 report, which
    ''' takes no title argument.
    ''' </summary>
    Public Function GenerateRptIsolado(anoLetivo As String, idRelatorio As String, turma As String) As Report

        ' Year and class are joined into one label, e.g. "2023/24 - 7A".
        Dim rpt As New Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos.Construtor With {.AnoLetivoTurma = anoLetivo & " - " & turma, .IDRelatorio = idRelatorio, .NomeTurma = turma}

        Dim listTabelas As New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela)

        For Each item In dGraficos
            Dim cTable As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela

            cTable.isGraficoBarras = Not item.Value.Circular
            cTable.SuprimeColunaNumero = item.Value.EscondeColunaNumero
            cTable.Titulo = item.Value.Titulo
            cTable.TituloPercentagem = "%"
            If item.Value.EscondeTituloPercentagem Then
                cTable.TituloPercentagem = ""
            End If

            'Get table rows
            cTable.LinhasDaTabela = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha)
            For Each r In item.Value.DSTabela
                Dim rowD As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Linha With {.Descricao = r.Designacao, .Numero = CInt(r.Valor), .Percentagem = r.Percentagem}
                cTable.LinhasDaTabela.Add(rowD)
            Next

            cTable.DadosDoGrafico = New List(Of Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados)

            For Each v In item.Value.DSGrafico
                Dim d As New Relatorios.Alunos.Subreport_TabelaCaracterizacaoDaTurma.Tabela.Dados With {.FieldName = v.FieldName, .SerieName = v.SerieName, .TotalField = CInt(v.Value)}
                cTable.DadosDoGrafico.Add(d)
            Next

            listTabelas.Add(cTable)
        Next

        Dim subR As New Relatorios.Alunos.EB206_CaracterizacaoDaTurmaComGraficos(rpt)
        subR.setToSubTabelaCaracterizacaoDaTurma(listTabelas)

        Return subR
    End Function

    ''' <summary>
    ''' Builds one chart and table from one answer per student; intervalo switches to range answers
    ''' whose bins must stay ordered.
    ''' </summary>
    Private Sub GraficoGenerico(lOps As List(Of String), titulo As String, circular As Boolean, Optional intervalo As Boolean = False)
        ' Pads with empty answers up to the student count, which mutates the caller's list; a
        ' longer list is left as is, because the loop then runs zero times.
        If lOps.Count <> alunos.Count Then

            Dim dif As Integer = (alunos.Count - lOps.Count)
            For i = 1 To dif
                lOps.Add("")
            Next
        End If

        ' When any entry is JSON, every JSON entry is replaced by its decoded string list, so a
        ' multi-choice answer contributes one entry per chosen option.
        If lOps.Any(Function(x) Utils.EJson(x)) Then
            'Tenta-se desserializar...
            Dim lIntervalos As New List(Of Tuple(Of Integer, Integer))
            Dim lLista As New List(Of String)
            Dim errosNaoCorrigidos As Integer = 0
            For Each r In lOps
                If Utils.EJson(r) Then
                    Dim deserValue = r.FromJson(Of List(Of String))
                    If intervalo Then
                        ' A range is kept as its first and last values, which must convert to
                        ' Integer; only the last value becomes the label.
                        lIntervalos.Add(New Tuple(Of Integer, Integer)(CInt(deserValue.First), CInt(deserValue.Last)))
                    Else
                        lLista.AddRange(deserValue)
                    End If
                Else
                    ' Non-JSON entries are counted here and come back below as empty answers,
                    ' which are reported as "Sem resposta".
                    errosNaoCorrigidos += 1
                End If
            Next

            If intervalo Then
                ' Labels are ordered by each range's lower bound, e.g. ranges [10,19] and [0,9]
                ' give labels "9" then "19".
                lOps = lIntervalos.OrderBy(Function(x) x.Item1).Select(Function(y) CStr(y.Item2)).ToList
            Else
                lOps = lLista
            End If
            For i = 1 To errosNaoCorrigidos
                lOps.Add("")
            Next
        End If

        Dim newGrafico As New GraficoETabela With {.Circular = circular, .Titulo = titulo, .Intervalos = intervalo}

        Dim sorted = lOps.GroupBy(Function(op) op).OrderBy(Function(op) op.Key).ToList

        If intervalo Then
            ' Grouping without sorting keeps the order in which each label first appears, which
            ' preserves the lower-bound order set above; the string sort would put "19" before
            ' "9".
            sorted = lOps.GroupBy(Function(op) op).ToList
        End If

        For Each item In sorted
            Dim key = If(String.IsNullOrEmpty(item.Key), "Sem resposta", item.Key)
            Dim count = item.Count()
            ' The percentage is taken over all entries rather than over students, e.g. 20 students
            ' each choosing 2 options give 40 entries, and an option chosen 10 times shows 25.0.
            Dim perc = Math.Round((count * 100) / lOps.Count, 1)

            newGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = key, .SerieName = key, .Value = count})
            newGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = key, .Valor = count, .Percentagem = perc})

        Next

        ' A chart already stored under the same title is replaced.
        dGraficos(titulo) = newGrafico
    End Sub

    ''' <summary>
    ''' Variant where the table and the chart come from separate answer lists, each padded and
    ''' decoded independently; intervals are never set.
    ''' </summary>
    Private Sub GraficoGenerico(lOpsTable As List(Of String), lOpsGraph As List(Of String), titulo As String, circular As Boolean)
        If lOpsTable.Count <> alunos.Count Then

            Dim dif As Integer = (alunos.Count - lOpsTable.Count)
            For i = 1 To dif
                lOpsTable.Add("")
            Next
        End If

        If lOpsGraph.Count <> alunos.Count Then

            Dim dif As Integer = (alunos.Count - lOpsGraph.Count)
            For i = 1 To dif
                lOpsGraph.Add("")
            Next
        End If

        'Desserlização 
        If lOpsTable.Any(Function(x) Utils.EJson(x)) Then
            ' Unlike the first overload, non-JSON entries are dropped here rather than turned into
            ' empty answers.
            Dim listTemp As New List(Of String)
            For Each r In lOpsTable
                If Utils.EJson(r) Then
                    listTemp.AddRange(r.FromJson(Of List(Of String)))
                End If
            Next

            lOpsTable = listTemp
        End If

        If lOpsGraph.Any(Function(x) Utils.EJson(x)) Then
            Dim listTemp As New List(Of String)
            For Each r In lOpsGraph
                If Utils.EJson(r) Then
                    listTemp.AddRange(r.FromJson(Of List(Of String)))
                End If
            Next

            lOpsGraph = listTemp
        End If

        Dim newGrafico As New GraficoETabela With {.Circular = circular, .Titulo = titulo}

        ' Table rows are sorted by label, and their percentages are taken over the table list's
        ' own length.
        For Each item In lOpsTable.GroupBy(Function(op) op).OrderBy(Function(op) op.Key)
            Dim key = If(String.IsNullOrEmpty(item.Key), "Sem resposta", item.Key)
            Dim count = item.Count()
            Dim perc = Math.Round((count * 100) / lOpsTable.Count, 1)

            newGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = key, .Valor = count, .Percentagem = perc})
        Next

        ' Chart series keep the order in which each answer first appears and carry no percentage.
        For Each item In lOpsGraph.GroupBy(Function(op) op)
            Dim key = If(String.IsNullOrEmpty(item.Key), "Sem resposta", item.Key)
            Dim count = item.Count()


            newGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = key, .SerieName = key, .Value = count})
        Next

        dGraficos(titulo) = newGrafico
    End Sub

End Class
