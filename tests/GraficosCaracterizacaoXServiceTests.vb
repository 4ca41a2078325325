Imports InovarMais.Core.Shared
Imports Relatorios.Alunos

Public Class GraficosCaracterizacaoXServiceTests

    ''' <summary>
    ''' The service is built once, lazily, after Preparar has loaded the data. It covers classes 11
    ''' (regular) and 12 (professional) with questionnaire "T".
    ''' </summary>
    Private Shared ReadOnly turmas As New Lazy(Of GraficosCaracterizacaoXService)(Function()
                                                                                    Preparar()
                                                                                    Return New GraficosCaracterizacaoXService(New Dictionary(Of Integer, AppItem) From {{11, AppItem.Inovar}, {12, AppItem.InovarProfissional}}, "T")
                                                                                End Function)

    Private Shared Function Relatorio() As EB206_CaracterizacaoDaTurmaComGraficos
        Return turmas.Value.GenerateRptIsolado("2030/2031", "EB206", "7.º A, 10.º P")
    End Function

    <Fact>
    Public Sub VariasTurmasDaoUmRelatorioComTodosOsAlunos()
        Dim rpt = Relatorio()
        Assert.True(rpt.ModoComVariasTurmas)
        Assert.Equal("7.º A, 10.º P", rpt.Cabecalho.NomeTurma)
        ' There are 16 students: 11/16 = 68.75 rounds to 68.8 and 5/16 = 31.25 to 31.2, since
        ' Math.Round rounds halves to even.
        Assert.Equal({"Raparigas 11 68.8", "Rapazes 5 31.2"}, Linhas(rpt, "Género"))
        ' The enrolments in the subject come from both schools.
        Assert.Equal({"Matriculado PLNM 2", "Não matriculado PLNM 14"}, Grafico(rpt, "Português é a língua materna?"))
        ' Out of all sixteen students, those without grades in the zero row.
        Assert.Equal({"0 14 87.5", "1 1 6.2", "2 1 6.2"}, Linhas(rpt, "Nº de negativas no ano anterior"))
    End Sub

    <Fact>
    Public Sub SoTurmasDoProfissionalNaoTemPercursoDoRegular()
        Preparar()
        Dim rpt = New GraficosCaracterizacaoXService(New Dictionary(Of Integer, AppItem) From {{12, AppItem.InovarProfissional}}, "T").GenerateRptIsolado("2030/2031", "EB206", "10.º P")
        ' The professional class's four students all fall in the zero row. Retentions show only a
        ' zero row, and the retention-year table has no rows.
        Assert.Equal({"0 4 100"}, Linhas(rpt, "Nº de negativas no ano anterior"))
        Assert.Equal({"0 0 0"}, Linhas(rpt, "Nº de retenções"))
        Assert.Empty(Tabela(rpt, "Ano de escolaridade das retenções").LinhasDaTabela)
    End Sub

    <Fact>
    Public Sub OutrasRespostasJaExistenteJuntaSeAoGrupo()
        ' 4 "Outras respostas" answers and 12 clubs of one answer each, in a pie of 12.
        Dim linhasClube = Linhas(Relatorio(), "Que clube frequentas?")
        ' The 11 rows are ten clubs and Outras respostas, which takes the two folded clubs on top
        ' of its own 4 answers, giving 6.
        Assert.Equal(11, linhasClube.Length)
        Assert.Equal("Outras respostas 6 37.4", linhasClube.Single(Function(l) l.StartsWith("Outras")))
    End Sub

    <Fact>
    Public Sub RespostasDeIntervaloSeguemAOrdemDoIntervalo()
        ' Rows follow numeric order, so 10 comes after 5 rather than before 2 as text would sort.
        ' Sem resposta comes last: 10 of 16 is 62.5.
        Assert.Equal({"2 3 18.8", "5 1 6.2", "10 2 12.5", "Sem resposta 10 62.5"}, Linhas(Relatorio(), "Horas de estudo"))
    End Sub

    ''' <summary>
    ''' Ranges start at 40 in steps of 2, and the last closes at 53, just above the oldest, 52.
    ''' Thirteen of 16 is 81.25, which rounds to even, giving 81.2.
    ''' </summary>
    <Fact>
    Public Sub IdadeDoEncarregadoVemDaSuaDataDeNascimento()
        ' Guardians aged 52, 45 and 40 (thirteen); one guardian has no birth date.
        Assert.Equal({"[40, 42[ 13 81.2", "[42, 44[ 0 0", "[44, 46[ 1 6.2", "[46, 48[ 0 0", "[48, 50[ 0 0", "[50, 52[ 0 0", "[52, 53[ 1 6.2"},
                     Linhas(Relatorio(), "Idade atual EE"))
    End Sub

End Class
