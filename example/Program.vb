Imports System.IO
Imports PlanoDeTurma
Imports InovarMais.Core.Shared
Imports Relatorios.Alunos
Imports Relatorios.PAA
Imports Telerik.Reporting

''' <summary>
''' Runs each job of the library on its sample data (sample.sql, paa.json) and prints the reports.
''' Start it with scripts/db.sh, which gives it an empty database.
''' </summary>
Module Program

    ''' <summary>
    ''' The whole sample script goes out in one call on the Ident connection before any service is
    ''' built, so every report below reads the rows it inserts.
    ''' </summary>
    Sub Main()
        InovarMais.Core.SQL.Q(BdItem.Ident, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "sample.sql")))

        Console.WriteLine("=== Uma turma: ensino regular (turma 1) ===")
        ' AppItem.Inovar matters: the failing-grade and retention charts exit at once for any
        ' other app, so only this class and its Inovar entry below get them.
        Dim regular As New GraficosCaracterizacaoService(1, AppItem.Inovar, New InovarDal.DataStructRegular.ConfigTurmaCaracterizacao With {.Questionario = "A1B2C3D4-0000-4000-8000-000000000001"})
        Imprimir(regular.GenerateRpt("2025/2026", "Ana Silva", "Escola Básica de Exemplo", "7.º A", "Caracterização da turma"))
        Imprimir(regular.GenerateRptIsolado("2025/2026", "EB206", "7.º A"))

        Console.WriteLine("=== Uma turma: ensino profissional (turma 2), questionário por omissão ===")
        ' A new config with no questionnaire id is passed, unlike class 1 above.
        Dim profissional As New GraficosCaracterizacaoService(2, AppItem.InovarProfissional, New InovarDal.DataStructRegular.ConfigTurmaCaracterizacao)
        Imprimir(profissional.GenerateRpt("2025/2026", "Rui Costa", "Escola Profissional de Exemplo", "10.º P", "Caracterização da turma"))
        Imprimir(profissional.GenerateRptIsolado("2025/2026", "EB206", "10.º P"))

        Console.WriteLine("=== Várias turmas: 1 (regular) e 2 (profissional) ===")
        ' Each class id is paired with its own app, and one questionnaire id covers both classes.
        Dim varias As New GraficosCaracterizacaoXService(New Dictionary(Of Integer, AppItem) From {{1, AppItem.Inovar}, {2, AppItem.InovarProfissional}}, "994DE5B7-023B-4505-A3C0-F2693879F9C9")
        Imprimir(varias.GenerateRpt("2025/2026", "Ana Silva", "Agrupamento de Exemplo", "7.º A + 10.º P", "Caracterização das turmas"))
        Imprimir(varias.GenerateRptIsolado("2025/2026", "EB206", "7.º A + 10.º P"))

        Console.WriteLine("=== Plano anual de atividades: momentos ===")
        ' GetRPT takes JSON text first, then year, class, teacher, school and title, and returns a
        ' book that ImprimirLivro prints page by page.
        ImprimirLivro(BuildPAA.GetRPT(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "paa.json")), "2025/2026", "7.º A", "Ana Silva", "Escola Básica de Exemplo", "Plano anual de atividades"))
        Console.WriteLine("=== Plano anual de atividades: momento1 a momento3 ===")
        ' Only momento1 and momento3 are given, so the input skips momento2.
        ImprimirLivro(BuildPAA.GetRPT("{""momento1"": {""Designacao"": ""1.º período"", ""Tabela"": [{""Atividade"": ""Visita ao museu""}]}, " &
                                      """momento3"": {""Designacao"": ""3.º período"", ""Tabela"": [{""Atividade"": ""Feira do livro""}]}}",
                                      "2025/2026", "7.º A", "Ana Silva", "Escola Básica de Exemplo", "Plano anual de atividades"))
        Console.WriteLine("=== Plano anual de atividades: sem atividades ===")
        ' An empty momentos list checks how the book is built when there are no activities.
        ImprimirLivro(BuildPAA.GetRPT("{""momentos"": []}", "2025/2026", "7.º A", "Ana Silva", "Escola Básica de Exemplo", "Plano anual de atividades"))
    End Sub

    ''' <summary>
    ''' Any report that is not Subreport_CaracterizacaoDaTurma is cast to
    ''' EB206_CaracterizacaoDaTurmaComGraficos, so a third report type makes DirectCast throw
    ''' InvalidCastException.
    ''' </summary>
    Private Sub Imprimir(rpt As Report)
        Console.WriteLine($"--- {rpt.GetType().Name}")
        If TypeOf rpt Is Subreport_CaracterizacaoDaTurma Then
            Dim r = DirectCast(rpt, Subreport_CaracterizacaoDaTurma)
            Console.WriteLine($"Cabeçalho: {r.Cabecalho.ToJson()} Título: {r.Titulo}")
        Else
            Dim r = DirectCast(rpt, EB206_CaracterizacaoDaTurmaComGraficos)
            Console.WriteLine($"Cabeçalho: {r.Cabecalho.ToJson()} Várias turmas: {r.ModoComVariasTurmas}")
        End If
        ' Each DataSource item is converted to Tabela by the typed loop variable, so a data source
        ' holding other item types fails here.
        For Each t As Subreport_TabelaCaracterizacaoDaTurma.Tabela In rpt.DataSource
            Console.WriteLine($"  [{t.Titulo}] barras={t.isGraficoBarras} semNumero={t.SuprimeColunaNumero} '{t.TituloPercentagem}'")
            Console.WriteLine("    Tabela: " & String.Join("; ", t.LinhasDaTabela.Select(Function(l) $"{l.Descricao} {l.Numero} {l.Percentagem}")))
            ' The chart series are printed apart from the table rows, since the two lists need not
            ' have the same entries.
            Console.WriteLine("    Gráfico: " & String.Join("; ", t.DadosDoGrafico.Select(Function(d) $"{d.SerieName} {d.TotalField}")))
        Next
    End Sub

    ''' <summary>
    ''' The page count comes first, then one line per report in the book's order.
    ''' </summary>
    Private Sub ImprimirLivro(livro As ReportBook)
        Console.WriteLine($"{livro.Reports.Count} páginas")
        For Each pagina In livro.Reports
            ' Only PAA_002Tabela pages carry a title, and every other page prints an empty one.
            Dim titulo = If(TypeOf pagina Is PAA_002Tabela, DirectCast(pagina, PAA_002Tabela).Titulo, Nothing)
            ' A page without data prints an empty string. Otherwise the data is serialized with
            ' its runtime type, so the printed fields follow the actual object.
            Dim dados = If(pagina.DataSource Is Nothing, "", ServiceStack.Text.JsonSerializer.SerializeToString(pagina.DataSource, pagina.DataSource.GetType()))
            Console.WriteLine($"--- {pagina.GetType().Name} | título: {titulo} | {dados}")
        Next
    End Sub

End Module
