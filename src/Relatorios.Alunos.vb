Imports Telerik.Reporting

Namespace Global.Relatorios.Alunos

    ''' <summary>
    ''' The class plan report.
    ''' </summary>
    Public Class EB205_PlanoTurma
        Inherits Report

        ''' <summary>
        ''' The header data of the class plan.
        ''' </summary>
        Public Class Construtor
            Public Property AnoLetivo As String
            Public Property DiretorTurma As String
            Public Property NomeDaEscola As String
            Public Property NomeDaTurma As String
        End Class
    End Class

    ''' <summary>
    ''' The table and chart of one characterization question.
    ''' </summary>
    Public Class Subreport_TabelaCaracterizacaoDaTurma
        Inherits Report

        Public Class Tabela
            Public Property Titulo As String
            Public Property TituloPercentagem As String
            Public Property isGraficoBarras As Boolean
            Public Property SuprimeColunaNumero As Boolean
            Public Property LinhasDaTabela As List(Of Linha)
            Public Property DadosDoGrafico As List(Of Dados)

            Public Class Linha
                Public Property Descricao As String
                Public Property Numero As Integer
                Public Property Percentagem As Double
            End Class

            Public Class Dados
                Public Property SerieName As String
                Public Property FieldName As String
                Public Property TotalField As Integer
            End Class
        End Class
    End Class

    ''' <summary>
    ''' The class characterization section of the class plan: its header, title and tables,
    ''' which are its DataSource.
    ''' </summary>
    Public Class Subreport_CaracterizacaoDaTurma
        Inherits Report

        Public ReadOnly Property Cabecalho As EB205_PlanoTurma.Construtor
        Public ReadOnly Property Titulo As String

        Public Sub New(cabecalho As EB205_PlanoTurma.Construtor, titulo As String)
            Me.Cabecalho = cabecalho
            Me.Titulo = titulo
        End Sub

        Public Sub setToSubTabelaCaracterizacaoDaTurma(tabelas As List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela))
            DataSource = tabelas
        End Sub
    End Class

    ''' <summary>
    ''' The standalone characterization report with charts: its header and tables, which are its
    ''' DataSource.
    ''' </summary>
    Public Class EB206_CaracterizacaoDaTurmaComGraficos
        Inherits Report

        Public Class Construtor
            Public Property AnoLetivoTurma As String
            Public Property IDRelatorio As String
            Public Property NomeTurma As String
        End Class

        Public ReadOnly Property Cabecalho As Construtor
        ''' <summary>
        ''' Set when the report covers several classes together.
        ''' </summary>
        Public ReadOnly Property ModoComVariasTurmas As Boolean

        Public Sub New(cabecalho As Construtor)
            Me.Cabecalho = cabecalho
        End Sub

        Public Sub setToSubTabelaCaracterizacaoDaTurma(tabelas As List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela))
            DataSource = tabelas
        End Sub

        ''' <summary>
        ''' Shows the report as covering several classes, named by turma.
        ''' </summary>
        Public Sub AtivarModoComVariasTurmas(turma As String)
            _ModoComVariasTurmas = True
            Cabecalho.NomeTurma = turma
        End Sub
    End Class

End Namespace
