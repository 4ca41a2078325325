Imports Telerik.Reporting

Namespace Global.Relatorios.PAA

    ''' <summary>
    ''' The header data of every page of the annual activity plan.
    ''' </summary>
    Public Class Construtor
        Public ReadOnly Property AnoLetivo As String
        Public ReadOnly Property NomeDaTurma As String
        Public ReadOnly Property DiretorTurma As String
        Public ReadOnly Property NomeDaEscola As String

        Public Sub New(anoLetivo As String, nomeDaTurma As String, diretorTurma As String, nomeDaEscola As String)
            Me.AnoLetivo = anoLetivo
            Me.NomeDaTurma = nomeDaTurma
            Me.DiretorTurma = diretorTurma
            Me.NomeDaEscola = nomeDaEscola
        End Sub
    End Class

    ''' <summary>
    ''' A page of the plan: the header data, when it shows one, and its formula, Conteudo, which
    ''' is also its DataSource.
    ''' </summary>
    Public MustInherit Class PaginaPAA(Of TFormula)
        Inherits Report

        Public ReadOnly Property Cabecalho As Construtor
        Public ReadOnly Property Conteudo As TFormula

        Protected Sub New(comCabecalho As Boolean, dados As Construtor)
            If comCabecalho Then Cabecalho = dados
        End Sub

        Public Sub SetFormula(formula As TFormula)
            _Conteudo = formula
            DataSource = formula
        End Sub
    End Class

    ''' <summary>
    ''' The activities of one term, or of the whole year; one row a activity, column -> value.
    ''' </summary>
    Public Class PAA_002Tabela
        Inherits PaginaPAA(Of PAA_002Tabela.Formula)

        Public Class Formula
            Public Property Designacao As String
            Public Property Tabela As List(Of Dictionary(Of String, String))
        End Class

        ''' <summary>
        ''' The title shown when the page is in the class plan; Nothing otherwise.
        ''' </summary>
        Public ReadOnly Property Titulo As String

        Public Sub New(comCabecalho As Boolean, dados As Construtor)
            MyBase.New(comCabecalho, dados)
        End Sub

        Public Sub AtivarModoPlanoTurma(titulo As String)
            _Titulo = titulo
        End Sub

        Public Sub setToReport(formula As Formula)
            SetFormula(formula)
        End Sub
    End Class

    ''' <summary>
    ''' The overview of the plan; one row a line, column -> value.
    ''' </summary>
    Public Class PAA_002Global
        Inherits PaginaPAA(Of PAA_002Global.Formula)

        Public Class Formula
            Public Property Linhas As List(Of Dictionary(Of String, String))
        End Class

        Public Sub New(comCabecalho As Boolean, dados As Construtor)
            MyBase.New(comCabecalho, dados)
        End Sub
    End Class

    ''' <summary>
    ''' The statistics table of the plan; one row a line, column -> value.
    ''' </summary>
    Public Class PAA_002TabelaEstatistica
        Inherits PaginaPAA(Of PAA_002TabelaEstatistica.formula)

        Public Class formula
            Public Property Linhas As List(Of Dictionary(Of String, String))
        End Class

        Public Sub New(comCabecalho As Boolean, dados As Construtor)
            MyBase.New(comCabecalho, dados)
        End Sub
    End Class

    ''' <summary>
    ''' The plan's charts: chart title -> (label -> number of activities).
    ''' </summary>
    Public Class PAA_002Graficos
        Inherits PaginaPAA(Of PAA_002Graficos.formula)

        Public Class formula
            Public Property Graficos As Dictionary(Of String, Dictionary(Of String, Integer))
        End Class

        Public Sub New(comCabecalho As Boolean, dados As Construtor)
            MyBase.New(comCabecalho, dados)
        End Sub
    End Class

    ''' <summary>
    ''' A stacked bar chart: one bar a group (a term), stacked by series.
    ''' </summary>
    Public Class PAA_002Graficos_BarrasStackadas
        Inherits PaginaPAA(Of PAA_002Graficos_BarrasStackadas.formula)

        Public Class Dados
            Public Property Grupo As String
            Public Property Serie As String
            Public Property Valor As Integer
        End Class

        Public Class formula
            Public Property Titulo As String
            Public Property SubTitulo As String
            Public Property graficoBarrasStackadas As List(Of Dados)
        End Class

        Public Sub New(comCabecalho As Boolean, dados As Construtor)
            MyBase.New(comCabecalho, dados)
        End Sub
    End Class

End Namespace

Namespace Global.Relatorios.PAA.Classes

    ''' <summary>
    ''' The annual activity plan as its JSON holds it.
    ''' </summary>
    Public Class ObjPAA
        Public Property momentos As List(Of PAA_002Tabela.Formula)
        Public Property momento1 As PAA_002Tabela.Formula
        Public Property momento2 As PAA_002Tabela.Formula
        Public Property momento3 As PAA_002Tabela.Formula
        Public Property aoLongoDoAno As PAA_002Tabela.Formula
        Public Property VisaoGlobal As PAA_002Global.Formula
        Public Property GeraGraficosTabela As PAA_002TabelaEstatistica.formula
        Public Property GeraGraficos As PAA_002Graficos.formula
        Public Property GeraGraficoCategoriaModalidadeStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
        Public Property GeraGraficoEstruturaAreaStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
        Public Property GeraGraficoAnoStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
        Public Property GeraGraficoPublicoAlvoStack As List(Of PAA_002Graficos_BarrasStackadas.Dados)
    End Class

End Namespace
