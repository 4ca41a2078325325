' Parses a JSON string into an ObjPAA and builds a Telerik ReportBook from it, one page per
' report. GetRPT creates one Construtor from the header fields and passes it to every Gera helper.
' Each helper builds a report with (True, dados), applies its part of the parsed object, and
' returns it. Table pages come first. Summary and chart pages are added only if at least one table
' page was produced.
Imports Relatorios.PAA.Classes
Imports Relatorios.PAA
Imports Telerik.Reporting
Imports ServiceStack.Text
Imports InovarMais.Reporting

Public Class BuildPAA
    Public Shared Function GetRPT(jsonPAA As String, AnoLetivo As String, NomeDaTurma As String, DiretorTurma As String, _
                                  NomeDaEscola As String, Titulo As String) As Telerik.Reporting.ReportBook
        Dim dados As New Construtor(AnoLetivo, NomeDaTurma, DiretorTurma, NomeDaEscola)

        Dim obj = jsonPAA.FromJson(Of ObjPAA)()

        Dim rel As New ReportBook()

        Dim tituloR As String = Titulo

        ' A non-empty momentos list takes precedence. The fixed momento1–3 fields are read only
        ' when that list is Nothing or empty.
        If obj.momentos IsNot Nothing AndAlso obj.momentos.Any() Then
            For Each p In obj.momentos
                If p IsNot Nothing AndAlso p.Tabela IsNot Nothing AndAlso p.Tabela.Any() Then
                    rel.AddPage(GeraMomento(p, dados, tituloR))
                    ' Clearing the title gives it only to the first page added. For example, if
                    ' momento1 has no rows and momento2 does, momento2 carries the title and
                    ' momento3 does not.
                    tituloR = ""
                End If
            Next
        Else
            If obj.momento1 IsNot Nothing AndAlso obj.momento1.Tabela IsNot Nothing AndAlso obj.momento1.Tabela.Any() Then
                rel.AddPage(GeraMomento(obj.momento1, dados, tituloR))
                tituloR = ""
            End If
            If obj.momento2 IsNot Nothing AndAlso obj.momento2.Tabela IsNot Nothing AndAlso obj.momento2.Tabela.Any() Then
                rel.AddPage(GeraMomento(obj.momento2, dados, tituloR))
                tituloR = ""
            End If
            If obj.momento3 IsNot Nothing AndAlso obj.momento3.Tabela IsNot Nothing AndAlso obj.momento3.Tabela.Any() Then
                rel.AddPage(GeraMomento(obj.momento3, dados, tituloR))
                tituloR = ""
            End If
        End If

        ' aoLongoDoAno comes after the moments in both branches. It gets the title only when no
        ' moment page came before it.
        If obj.aoLongoDoAno IsNot Nothing AndAlso obj.aoLongoDoAno.Tabela IsNot Nothing AndAlso obj.aoLongoDoAno.Tabela.Any() Then
            rel.AddPage(GeraMomento(obj.aoLongoDoAno, dados, tituloR))
        End If
        ' At this point rel.Reports holds only table pages. Input with no table rows therefore
        ' yields an empty book, without the global view or charts.
        If Not rel.Reports.Any Then
            Return rel
        End If

        rel.AddPage(GeraVisaoGlobal(obj.VisaoGlobal, dados))
        rel.AddPage(GeraGraficosTabela(obj.GeraGraficosTabela, dados))
        rel.AddPage(GeraGraficos(obj.GeraGraficos, dados))

        ' Only this stacked chart has a title. The other three pass an empty title and differ only
        ' by the subtitle legend.
        rel.AddPage(GeraGraficoBarrasStackadas(obj.GeraGraficoCategoriaModalidadeStack, "Categoria/Modalidade", "Distribuição ao longo do tempo", dados))
        rel.AddPage(GeraGraficoBarrasStackadas(obj.GeraGraficoEstruturaAreaStack, "Estrutura/Área", "", dados))
        rel.AddPage(GeraGraficoBarrasStackadas(obj.GeraGraficoAnoStack, "Ano de escolaridade", "", dados))
        rel.AddPage(GeraGraficoBarrasStackadas(obj.GeraGraficoPublicoAlvoStack, "Público-alvo", "", dados))
        Return rel
    End Function
    Private Shared Function GeraMomento(dt As PAA_002Tabela.Formula, dados As Construtor, titulo As String) As PAA_002Tabela

        Dim r As New PAA_002Tabela(True, dados)
        ' A Nothing or empty title leaves the report in its default mode.
        If Not String.IsNullOrEmpty(titulo) Then
            r.AtivarModoPlanoTurma(titulo)
        End If
        
        r.setToReport(dt)
        Return r
    End Function

    Private Shared Function GeraVisaoGlobal(dt As PAA_002Global.Formula, dados As Construtor) As PAA_002Global
        Dim r As New PAA_002Global(True, dados)
        r.SetFormula(dt)
        Return r
    End Function

    Private Shared Function GeraGraficoBarrasStackadas(lDataSource As List(Of PAA_002Graficos_BarrasStackadas.Dados), legenda As String, titulo As String, dados As Construtor) As PAA_002Graficos_BarrasStackadas
        Dim r As New PAA_002Graficos_BarrasStackadas(True, dados)
        Dim frm As New PAA_002Graficos_BarrasStackadas.formula
        frm.graficoBarrasStackadas = lDataSource
        frm.SubTitulo = legenda
        frm.Titulo = titulo
        r.SetFormula(frm)
        Return r
    End Function

    Private Shared Function GeraGraficos(dt As PAA_002Graficos.formula, dados As Construtor) As PAA_002Graficos
        Dim r As New PAA_002Graficos(True, dados)
        r.SetFormula(dt)
        Return r
    End Function


    Private Shared Function GeraGraficosTabela(dt As PAA_002TabelaEstatistica.formula, dados As Construtor) As PAA_002TabelaEstatistica
        Dim r As New PAA_002TabelaEstatistica(True, dados)
        r.SetFormula(dt)
        Return r
    End Function

End Class
