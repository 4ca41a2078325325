Imports System.IO
Imports InovarMais.Core.Shared
Imports Relatorios.Alunos
Imports Telerik.Reporting

''' <summary>
''' Loads data.sql, once, into the database that scripts/db.sh started, and reads the reports.
''' </summary>
Public Module BaseDeDados

    Private ReadOnly carregada As New Lazy(Of Boolean)(Function()
                                                           InovarMais.Core.SQL.Q(BdItem.Ident, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "data.sql")))
                                                           Return True
                                                       End Function)

    Public Sub Preparar()
        Dim unused = carregada.Value
    End Sub

    ''' <summary>
    ''' The report's table of that title, Nothing when there is none.
    ''' </summary>
    Public Function Tabela(rpt As Report, titulo As String) As Subreport_TabelaCaracterizacaoDaTurma.Tabela
        Return CType(rpt.DataSource, List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela)).FirstOrDefault(Function(t) t.Titulo = titulo)
    End Function

    ''' <summary>
    ''' The table's rows as "Descricao Numero Percentagem".
    ''' </summary>
    Public Function Linhas(rpt As Report, titulo As String) As String()
        Return Tabela(rpt, titulo).LinhasDaTabela.Select(Function(l) $"{l.Descricao} {l.Numero} {Math.Round(l.Percentagem, 1).ToString(Globalization.CultureInfo.InvariantCulture)}").ToArray()
    End Function

    ''' <summary>
    ''' The chart's data as "SerieName TotalField".
    ''' </summary>
    Public Function Grafico(rpt As Report, titulo As String) As String()
        Return Tabela(rpt, titulo).DadosDoGrafico.Select(Function(d) $"{d.SerieName} {d.TotalField}").ToArray()
    End Function

End Module
