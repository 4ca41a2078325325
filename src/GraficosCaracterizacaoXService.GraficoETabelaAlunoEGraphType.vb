' Declares the data shapes for characterization charts, nested in the partial service class.
' GraficoETabela carries one chart's table rows and plot points plus display flags. Aluno holds
' values as loaded, and three Manage methods copy them into a second, normalized set of
' properties. These methods are independent and can run in any order, but each normalized property
' keeps its default until its method has run. GraphType names each chart with a fixed integer.
Imports Telerik.Reporting
Imports Caracterizacao.BLL
Imports st = Telerik.Reporting.Shape
Imports ta = Telerik.Reporting.TextItemBase
Imports Telerik.Reporting.Drawing
Imports InovarDAL
Imports InovarMais.Reporting
Imports System.Xml.Serialization
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports ObjInovarPlan.HelperPlanoTurma

Partial Public Class GraficosCaracterizacaoXService

    ''' <summary>
    ''' Holds both data sources for a single chart: DSTabela rows pair a designation with a count
    ''' and its percentage, and DSGrafico holds the plotted points. The four Boolean flags are only
    ''' carried here; nothing in this class reads them.
    ''' </summary>
    Public Class GraficoETabela
        Public Class ItemTabela
            Public Property Designacao As String
            Public Property Valor As Double
            Public Property Percentagem As Double
        End Class
        ''' <summary>
        ''' Each point is one value placed by its series name and its field name.
        ''' </summary>
        Public Class ItemGrafico
            Public Property SerieName As String
            Public Property FieldName As String
            Public Property Value As Double
        End Class
        ''' <summary>
        ''' The As New initializers make both lists start empty rather than Nothing, so items can be
        ''' added at once. A caller can still assign Nothing to either list.
        ''' </summary>
        Public Property DSTabela As New List(Of ItemTabela)
        Public Property DSGrafico As New List(Of ItemGrafico)
        Public Property Titulo As String
        Public Property EscondeColunaNumero As Boolean
        Public Property EscondeTituloPercentagem As Boolean
        Public Property Circular As Boolean
        Public Property Intervalo As Boolean
    End Class


    ''' <summary>
    ''' The properties above the Genero block hold values as loaded. Genero and everything after it
    ''' are written only by ManageAluno, ManageEducandoAsNumber and ManageEncarregado.
    ''' </summary>
    Public Class Aluno
        Public Property PK_Matricula As Integer
        Public Property NumeroProcesso As Integer
        Public Property PK_IdentAluno As Integer
        Public Property AlunoComNEE As Boolean
        Public Property SEXO As String
        Public Property ID_Nacionalidade As Integer
        Public Property NASCIMENTO As DateTime
        Public Property EscalaoAse As String
        Public Property AlunoComEnsinoArticulado As Boolean
        Public Property TemComputador As Boolean
        Public Property TemInternet As Boolean

        Public Property ID_Nacionalidade_Pai As Integer
        Public Property Codigo_Nivel_Pai As Integer
        Public Property ID_SituacaoEmp_Pai As Integer
        ''' <summary>
        ''' An unassigned DateTime keeps DateTime.MinValue, and IdadeAtual reads that value as an
        ''' unknown birth date.
        ''' </summary>
        Public Property DataNascimento_Pai As DateTime
        Public Property ID_Nacionalidade_Mae As Integer
        Public Property Codigo_Nivel_Mae As Integer
        Public Property ID_SituacaoEmp_Mae As Integer
        Public Property DataNascimento_Mae As DateTime
        Public Property Tipo As Integer
        Public Property FK_Nacionalidade As Integer
        Public Property FK_FormacaoProfissional As Integer
        Public Property FK_SituacaoEmprego As Integer
        Public Property DataNascimento As DateTime
        Public Property App As AppItem

        ''' <summary>
        ''' Normalized properties, filled from the loaded values above.
        ''' </summary>
        Public Property Genero As String
        Public Property FK_NacionalidadeMisi As Integer
        Public Property I_Escalao_ASE As String
        ''' <summary>
        ''' This property is nullable, but ManageAluno always assigns it a Boolean, so it is Nothing
        ''' only before that method runs.
        ''' </summary>
        Public Property Necessidades_Especiais As Boolean?
        Public Property Frequenta_Ensino_articulado As Boolean
        Public Property Fl_Computador As Boolean
        Public Property Fl_Internet As Boolean
        Public Property TipoEnsino As Caracterizacao.Helpers.TipoDeEnsino
        Public Property SOResultado As InovarDal._Cache.SO_RESULTADOS
        Public Property NACIONALIDADEP_FK As Integer
        Public Property FORMACAOP_FK As Integer
        Public Property Pais_SituacaoEmpregoId As Integer
        ''' <summary>
        ''' Stays Nothing when the father's birth date was never set.
        ''' </summary>
        Public Property Pais_IdadeAprox As Integer?
        Public Property Mae_NacionalidadeId As Integer
        Public Property Mae_FormacaoId As Integer
        Public Property Mae_SituacaoEmpregoId As Integer
        Public Property Mae_IdadeAprox As Integer?
        Public Property EE_GrauParentescoId As Integer
        Public Property EE_NacionalidadeId As Integer

        ''' <summary>
        ''' The student's own values. No column gives the school result, so every student counts
        ''' as Final_Pos_Recurso.
        ''' </summary>
        Public Sub ManageAluno()
            Genero = SEXO
            FK_NacionalidadeMisi = ID_Nacionalidade
            I_Escalao_ASE = EscalaoAse
            Necessidades_Especiais = AlunoComNEE
            Frequenta_Ensino_articulado = AlunoComEnsinoArticulado
            Fl_Computador = TemComputador
            Fl_Internet = TemInternet
            ' Only AppItem.Inovar maps to Regular. Any other App value, including the enum's
            ' default, gives Profissional.
            TipoEnsino = If(App = AppItem.Inovar, Caracterizacao.Helpers.TipoDeEnsino.Regular, Caracterizacao.Helpers.TipoDeEnsino.Profissional)
            SOResultado = InovarDal._Cache.SO_RESULTADOS.Final_Pos_Recurso
        End Sub

        ''' <summary>
        ''' The parents' values.
        ''' </summary>
        Public Sub ManageEducandoAsNumber()
            NACIONALIDADEP_FK = ID_Nacionalidade_Pai
            FORMACAOP_FK = Codigo_Nivel_Pai
            Pais_SituacaoEmpregoId = ID_SituacaoEmp_Pai
            ' For example, if DataNascimento_Pai was never assigned, Pais_IdadeAprox becomes
            ' Nothing instead of an age counted from year 1.
            Pais_IdadeAprox = IdadeAtual(DataNascimento_Pai)
            Mae_NacionalidadeId = ID_Nacionalidade_Mae
            Mae_FormacaoId = Codigo_Nivel_Mae
            Mae_SituacaoEmpregoId = ID_SituacaoEmp_Mae
            Mae_IdadeAprox = IdadeAtual(DataNascimento_Mae)
        End Sub

        ''' <summary>
        ''' The guardian's values.
        ''' </summary>
        Public Sub ManageEncarregado()
            ' The guardian's Tipo value is stored as the kinship id.
            EE_GrauParentescoId = Tipo
            EE_NacionalidadeId = FK_Nacionalidade
        End Sub

        ''' <summary>
        ''' The student's age on 15 September of the school year ano.
        ''' </summary>
        Public Function GetIdade(ano As Integer) As Integer
            ' For ano = 2023 the reference date is 15 September 2023. The DateTime constructor
            ' throws ArgumentOutOfRangeException when ano is outside 1 to 9999.
            Return CalculaIdade(NASCIMENTO, New DateTime(ano, 9, 15))
        End Function

        ''' <summary>
        ''' The age today of someone born on dn; Nothing for an unset date.
        ''' </summary>
        Private Shared Function IdadeAtual(dn As DateTime) As Integer?
            ' DateTime.MinValue is the default of an unset date property, so it stands for a
            ' missing date.
            If dn = DateTime.MinValue Then Return Nothing
            ' Because the reference is today's date, the same birth date can give a different
            ' result on a later run.
            Return CalculaIdade(dn, DateTime.Today)
        End Function
    End Class

    ''' <summary>
    ''' Values are explicit and contiguous from 0 to 42, so a name keeps its number even if members
    ''' are reordered. Student charts use 0 to 29, father 30 to 33, mother 34 to 37, and guardian 38
    ''' to 42.
    ''' </summary>
    Public Enum GraphType As Integer
        Aluno_Genero = 0
        Aluno_Retencoes_no_ano_de_escolaridade_atual = 1
        Aluno_Num_de_retencoes = 2
        Aluno_Ano_de_escolaridade_das_retencoes = 3
        Aluno_Nacionalidade = 4
        Aluno_Idade = 5
        Aluno_ASE = 6
        Aluno_Ensino_articulado = 7
        Aluno_NEE = 8
        Aluno_PLNM = 9
        Aluno_Num_de_negativas_no_ano_anterior = 10
        Aluno_Tens_computador_em_casa = 11
        Aluno_Com_quem_vives_habitualmente = 12
        Aluno_Quantas_horas_costumas_dormir_por_dia = 13
        Aluno_Onde_costumas_tomar_o_pequeno_almoco = 14
        Aluno_Tens_problemas_de_saude = 15
        Aluno_Tomas_alguma_medicacao_habitualmente = 16
        Aluno_Em_que_situacao_aprendes_melhor = 17
        Aluno_Em_casa_falas_sobre_escola_estudo = 18
        Aluno_Qual_a_tua_disciplina_favorita = 19
        Aluno_Qual_a_disciplina_de_que_menos_gostas = 20
        Aluno_O_que_contribui_mais_para_o_insucesso_escolar_dos_alunos = 21
        Aluno_Consideraste_um_aluno = 22
        Aluno_Ate_quando_pensas_estudar = 23
        Aluno_Gostas_de_estudar = 24
        Aluno_O_que_costumas_fazer_nos_tempos_livres = 25
        Aluno_Quando_estudas = 26
        Aluno_Onde_costumas_estudar = 27
        Aluno_Tens_ajuda_no_estudo = 28
        Aluno_Que_profissao_gostarias_de_ter = 29
        Pai_Nacionalidade = 30
        Pai_Form_Academica = 31
        Pai_Sit_Emprego = 32
        Pai_Idade = 33
        Mae_Nacionalidade = 34
        Mae_Form_Academica = 35
        Mae_Sit_Emprego = 36
        Mae_Idade = 37
        EE_Parentesco = 38
        EE_Nacionalidade = 39
        EE_Form_Academica = 40
        EE_Sit_Emprego = 41
        EE_Idade = 42
    End Enum

End Class
