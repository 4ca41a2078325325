' Holds the data for characterization charts and tables. GraficoETabela carries a title, table
' rows, chart points and display flags. Aluno carries one student's enrolment, personal and family
' fields, plus a second set of properties grouped under the chart values. Both are nested in the
' partial GraficosCaracterizacaoService class. Aluno.GetIdade passes a fixed mid-September
' reference date to a CalculaIdade helper.
Imports InovarMais.Reporting.Entities
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports InovarMais.Reporting

Partial Public Class GraficosCaracterizacaoService
    Public Class GraficoETabela
        ''' <summary>
        ''' One table row: a label, its value and the matching percentage, kept as separate
        ''' properties rather than computed here.
        ''' </summary>
        Public Class ItemTabela
            Public Property Designacao As String
            Public Property Valor As Double
            Public Property Percentagem As Double
        End Class

        ''' <summary>
        ''' One chart point, keyed by a series name and a field name, so several series can share
        ''' the same fields.
        ''' </summary>
        Public Class ItemGrafico
            Public Property SerieName As String
            Public Property FieldName As String
            Public Property Value As Double
        End Class

        ''' <summary>
        ''' Both lists are created with each instance, so a new GraficoETabela starts with empty
        ''' lists rather than Nothing, ready for Add.
        ''' </summary>
        Public Property DSTabela As New List(Of ItemTabela)
        Public Property DSGrafico As New List(Of ItemGrafico)

        Public Property Titulo As String

        ''' <summary>
        ''' These Boolean flags default to False, so the number column and the percentage title show
        ''' unless set.
        ''' </summary>
        Public Property EscondeColunaNumero As Boolean
        Public Property EscondeTituloPercentagem As Boolean

        Public Property Circular As Boolean
        Public Property Intervalos As Boolean

    End Class

    Public Class Aluno
        Public Property PK_Matricula As Integer
        Public Property NumeroProcesso As Integer
        Public Property PK_IdentAluno As Integer

        Public Property AlunoComNEE As Boolean

        'DADOS pessoais
        Public Property SEXO As String
        Public Property ID_Nacionalidade As Integer
        ''' <summary>
        ''' An unset Date property holds Date.MinValue, which is also what GetIdade then passes on.
        ''' </summary>
        Public Property NASCIMENTO As Date

        Public Property EscalaoAse As String

        Public Property AlunoComEnsinoArticulado As Boolean

        Public Property TemComputador As Boolean
        Public Property TemInternet As Boolean

        'INFORMACOES FAMILIARES DO PAI
        Public Property ID_Nacionalidade_Pai As Integer
        Public Property Codigo_Nivel_Pai As Integer
        Public Property ID_SituacaoEmp_Pai As Integer
        Public Property DataNascimento_Pai As Date
        Public Property ID_Nacionalidade_Mae As Integer
        Public Property Codigo_Nivel_Mae As Integer
        Public Property ID_SituacaoEmp_Mae As Integer
        Public Property DataNascimento_Mae As Date
        Public Property Tipo As Integer

        Public Property FK_Nacionalidade As Integer
        Public Property FK_FormacaoProfissional As Integer
        Public Property FK_SituacaoEmprego As Integer
        Public Property DataNascimento As Date

        'Valores dos gráficos
        Public Property Genero As String
        Public Property PK_Nacionalidade As Integer
        Public Property DesignacaoEscalao As String
        Public Property EnsinoArticulado As Boolean
        Public Property NEE As Boolean
        Public Property Tens_computador_em_casa As Boolean
        Public Property Tens_internet_em_casa As Boolean
        Public Property Fk_PaisEncDeclMISI As Integer
        Public Property Fk_FormAcadPaiMISI As Integer
        Public Property Fk_SituaPaiEmprMISI As Integer
        ''' <summary>
        ''' This is nullable, unlike EE_Idade, so a missing value stays Nothing instead of 0.
        ''' </summary>
        Public Property Idade_IdaPai As Integer?
        Public Property Id_NacionalidadeMae As Integer
        Public Property Id_FormacaoMae As Integer
        Public Property Id_SituacaoEmpregoMae As Integer
        ''' <summary>
        ''' The mother's age.
        ''' </summary>
        Public Property Idade As Integer?
        Public Property Id_Parentesco As Integer
        Public Property Id_NacionalidadeEE As Integer
        Public Property Id_FormacaoEE As Integer
        Public Property Id_SituacaoEmpregoEE As Integer
        ''' <summary>
        ''' The guardian's age, 0 when the guardian's birth date is unset.
        ''' </summary>
        Public Property EE_Idade As Integer

        ''' <summary>
        ''' The student's age on 15 September of the school year ano.
        ''' </summary>
        Public Function GetIdade(ano As Integer) As Integer
            ' The reference date comes from ano with month 9 and day 15, so ano 2023 gives 15
            ' September 2023. A year outside 1 to 9999 makes the Date constructor throw.
            Return CalculaIdade(NASCIMENTO, New Date(ano, 9, 15))
        End Function
    End Class

End Class
