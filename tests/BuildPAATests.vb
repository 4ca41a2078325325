Imports Relatorios.PAA

''' <summary>
''' The page is one activity row whose Designacao is "X". Tests make a second one by replacing the
''' quoted "X", which changes only that value.
''' </summary>
Public Class BuildPAATests

    Private Const Pagina As String = "{""Designacao"": ""X"", ""Tabela"": [{""Atividade"": ""Visita""}]}"

    ''' <summary>
    ''' Tests inspect the book's Reports list, so the asserts follow page order.
    ''' </summary>
    Private Shared Function Livro(json As String) As List(Of Telerik.Reporting.Report)
        Return BuildPAA.GetRPT(json, "2030/2031", "7.º A", "Ana", "Escola", "Plano").Reports
    End Function

    <Fact>
    Public Sub PlanoDaUmLivroComAsPaginasPorOrdem()
        ' The middle momento has an empty Tabela, so it yields no page. The pages expected are the
        ' momentos X and Y, the year table, the global page, the statistics and chart pages, and
        ' four stack pages, though the JSON gives only one stack list.
        Dim paginas = Livro("{""momentos"": [" & Pagina & ", {""Tabela"": []}, " & Pagina.Replace("""X""", """Y""") & "], ""aoLongoDoAno"": " & Pagina &
                            ", ""VisaoGlobal"": {""Linhas"": [{""Momento"": ""1""}]}, ""GeraGraficoAnoStack"": [{""Grupo"": ""X"", ""Serie"": ""7.º ano"", ""Valor"": 2}]}")
        Assert.Equal({"PAA_002Tabela", "PAA_002Tabela", "PAA_002Tabela", "PAA_002Global", "PAA_002TabelaEstatistica", "PAA_002Graficos",
                      "PAA_002Graficos_BarrasStackadas", "PAA_002Graficos_BarrasStackadas", "PAA_002Graficos_BarrasStackadas", "PAA_002Graficos_BarrasStackadas"},
                     paginas.Select(Function(p) p.GetType().Name))
        Dim primeira = DirectCast(paginas(0), PAA_002Tabela)
        Assert.Equal("Plano", primeira.Titulo)
        Assert.Equal("7.º A", primeira.Cabecalho.NomeDaTurma)
        Assert.Equal({"X", "Y"}, paginas.Take(2).Select(Function(p) DirectCast(p, PAA_002Tabela).Conteudo.Designacao))
        ' Skip(1).Take(3) covers two later table pages, whose Titulo is Nothing, and the global
        ' page, which TryCast turns into Nothing, so all three read as "".
        Assert.Equal({"", "", ""}, paginas.Skip(1).Take(3).Select(Function(p) If(TryCast(p, PAA_002Tabela)?.Titulo, "")))
        Assert.Equal("1", DirectCast(paginas(3), PAA_002Global).Conteudo.Linhas(0)("Momento"))
        ' Page 8 is the third stack page, where the GeraGraficoAnoStack data is expected, as that
        ' list is third of the four stack lists in ObjPAA.
        Assert.Equal(2, DirectCast(paginas(8), PAA_002Graficos_BarrasStackadas).Conteudo.graficoBarrasStackadas(0).Valor)
    End Sub

    <Fact>
    Public Sub MomentosVaziosIgnoramMomento1EOTituloVaiParaOAnoInteiro()
        ' The only momento is empty, so momento1 is ignored and the year table becomes the sole
        ' table page, carrying the title.
        Dim paginas = Livro("{""momentos"": [{""Tabela"": []}], ""momento1"": " & Pagina & ", ""aoLongoDoAno"": " & Pagina.Replace("""X""", """Ano""") & "}")
        Dim anoInteiro = DirectCast(paginas(0), PAA_002Tabela)
        Assert.Equal("Ano", anoInteiro.Conteudo.Designacao)
        Assert.Equal("Plano", anoInteiro.Titulo)
        Assert.Single(paginas.OfType(Of PAA_002Tabela))
    End Sub

    <Fact>
    Public Sub PlanoSemAtividadesDaUmLivroVazio()
        ' Neither an empty momento with empty global lines nor an empty object gives any page.
        Assert.Empty(Livro("{""momentos"": [{""Tabela"": []}], ""VisaoGlobal"": {""Linhas"": []}}"))
        Assert.Empty(Livro("{}"))
    End Sub

End Class
