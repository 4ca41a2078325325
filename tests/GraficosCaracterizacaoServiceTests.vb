Imports InovarDal.DataStructRegular
Imports InovarMais.Core.Shared
Imports Relatorios.Alunos

Public Class GraficosCaracterizacaoServiceTests

    Private Shared ReadOnly turma11 As New Lazy(Of GraficosCaracterizacaoService)(Function()
                                                                                    Preparar()
                                                                                    Return New GraficosCaracterizacaoService(11, AppItem.Inovar, New ConfigTurmaCaracterizacao With {.Questionario = "T"})
                                                                                End Function)

    Private Shared Function Relatorio() As Subreport_CaracterizacaoDaTurma
        Return turma11.Value.GenerateRpt("2030/2031", "Ana", "Escola", "7.º A", "Caracterização")
    End Function

    <Fact>
    Public Sub UmaTurmaDoRegularDaOSeuRelatorio()
        Dim rpt = Relatorio()
        Assert.Equal("7.º A", rpt.Cabecalho.NomeDaTurma)
        Assert.Equal("Caracterização", rpt.Titulo)
        Assert.Equal({"Raparigas 7 58.3", "Rapazes 5 41.7"}, Linhas(rpt, "Género"))
        ' The inactive question gives no table.
        Assert.Null(Tabela(rpt, "Com necessidades educativas específicas"))
    End Sub

    <Fact>
    Public Sub TurmaSemQuestionarioUsaOQuestionarioPorOmissao()
        Preparar()
        Dim rpt = New GraficosCaracterizacaoService(12, AppItem.InovarProfissional, New ConfigTurmaCaracterizacao).GenerateRptIsolado("2030/2031", "EB206", "10.º P")
        Assert.Equal({"Género"}, CType(rpt.DataSource, List(Of Subreport_TabelaCaracterizacaoDaTurma.Tabela)).Select(Function(t) t.Titulo))
        Assert.Equal({"Raparigas 4 100"}, Linhas(rpt, "Género"))
    End Sub

    <Fact>
    Public Sub OutrasRespostasJuntaAsRespostasMenosFrequentes()
        ' 14 answers in a pie chart: the 11 most frequent stay, the other 3 are folded.
        Dim linhasDesportos = Linhas(Relatorio(), "Que desportos praticas?")
        Assert.Equal(12, linhasDesportos.Length)
        Assert.Contains("Futebol 11 42.3", linhasDesportos)
        Assert.Contains("Natação 3 11.5", linhasDesportos)
        Assert.Contains("Outras respostas 3 11.4", linhasDesportos)
        Assert.DoesNotContain(linhasDesportos, Function(l) l.StartsWith("Desporto 09"))
        Assert.Contains("Futebol 11", Grafico(Relatorio(), "Que desportos praticas?"))
    End Sub

    <Fact>
    Public Sub ListasJsonContamCadaOpcaoEAsFaltasSaoSemResposta()
        Dim rpt = Relatorio()
        ' One overload: each option chosen counts, and a student with no answer is Sem resposta.
        Assert.Equal("Sem resposta 1 3.8", Linhas(rpt, "Que desportos praticas?").Last())
        ' The other overload: the table pads the missing answers, the chart of JSON lists does not.
        Assert.Equal({"Não 5 41.7", "Sem resposta 2 16.7", "Sim 5 41.7"}, Linhas(rpt, "Tens problemas de saúde?"))
        Assert.Equal({"Alergia 1", "Asma 2"}, Grafico(rpt, "Tens problemas de saúde?"))
        Assert.Equal({"Ventilan 1"}, Grafico(rpt, "Tomas alguma medicação habitualmente?"))
    End Sub

    <Fact>
    Public Sub IdadesDoAlunoA15DeSetembroEDosPaisPorIntervalos()
        Dim rpt = Relatorio()
        Assert.Equal({"Máximo 13 13", "Média 13 12.9", "Mínimo 12 12", "Moda 13 13"}, Linhas(rpt, "Idade a 15 de setembro"))
        ' Mothers aged 30, 31, 35 and 40; the other eight have no birth date.
        Assert.Equal({"[30, 32[ 2 16.7", "[32, 34[ 0 0", "[34, 36[ 1 8.3", "[36, 38[ 0 0", "[38, 40[ 0 0", "[40, 41[ 1 8.3"},
                     Linhas(rpt, "Idade atual da mãe"))
        ' Fathers aged 30 and 32: 32 starts the second range only.
        Assert.Equal({"[30, 32[ 1 8.3", "[32, 33[ 1 8.3"}, Linhas(rpt, "Idade atual do pai"))
    End Sub

    <Fact>
    Public Sub RetencoesENegativasDoPercursoEscolar()
        Dim rpt = Relatorio()
        Assert.Equal({"Não 11 91.7", "Sim 1 8.3"}, Linhas(rpt, "Retenções no ano de escolaridade atual"))
        Assert.Equal({"0 10 83.3", "1 1 8.3", "2 1 8.3"}, Linhas(rpt, "Nº de retenções"))
        Assert.Equal({"5.º ano 1 8.3", "6.º ano 1 8.3", "7.º ano 1 8.3"}, Linhas(rpt, "Ano de escolaridade das retenções"))
        ' Ten students have grades of 2029; the two without are counted with zero failing grades,
        ' all out of the class of twelve.
        Assert.Equal({"0 10 83.3", "1 1 8.3", "2 1 8.3"}, Linhas(rpt, "Nº de negativas no ano anterior"))
        Assert.Equal({"Inglês 1", "Matemática 2"}, Grafico(rpt, "Nº de negativas no ano anterior"))
        ' A class with no student has no school path: only the zero row.
        Dim vazia = New GraficosCaracterizacaoService(13, AppItem.Inovar, New ConfigTurmaCaracterizacao With {.Questionario = "R"}).GenerateRpt("2030/2031", "Ana", "Escola", "7.º B", "")
        Assert.Equal({"0 0"}, Grafico(vazia, "Nº de retenções"))
    End Sub

    <Fact>
    Public Sub PlnmContaAsMatriculasNaDisciplina()
        Assert.Equal({"Matriculado PLNM 1", "Não matriculado PLNM 11"}, Grafico(Relatorio(), "Português é a língua materna?"))
    End Sub

    <Fact>
    Public Sub CalculaIdadeContaAnosCompletos()
        Assert.Equal(13, GraficosCaracterizacaoService.CalculaIdade(#5/20/2000#, #5/19/2014#))
        Assert.Equal(14, GraficosCaracterizacaoService.CalculaIdade(#5/20/2000#, #5/20/2014#))
        Assert.Equal(14, GraficosCaracterizacaoService.CalculaIdade(#5/20/2000#, #1/1/2015#))
    End Sub

End Class
