' Builds the chart-and-table data for the student and father characterization report from the
' shared alunos list. Each private method makes one GraficoETabela, sets its title and whether it
' is circular, and fills DSGrafico with chart items (FieldName, SerieName, Value). It also fills
' DSTabela with rows (Designacao, Valor, Percentagem), then stores the object in dGraficos under
' its own GraphType key. The methods share no state except alunos and dGraficos, so they can run
' in any order. Most percentages are count * 100 divided by the number of students, rounded to one
' decimal. The two father methods turn code keys into names with one database query each.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports System.Text.RegularExpressions
Imports InovarMais.Reporting
Imports System.Linq
Imports System.Collections.Generic
Imports SubSonic
Imports InovarDal.DALMISI
Imports Relatorios
Imports InovarMais.Core.Extensions.Collections.Dictionaries

Partial Public Class GraficosCaracterizacaoXService

#Region "Caracterização dos alunos"

    ''' <summary>
    ''' Summarises the students' ages in the given school year. The chart counts students per age,
    ''' and the table gives the minimum, maximum, mode and mean.
    ''' </summary>
    Private Sub Aluno_Idade(ByVal titulo As String, ByVal anoLetivo As Integer)

        ' idade is a deferred query, so Min, Max, Average and each grouping below enumerates
        ' alunos again and calls GetIdade anew.
        Dim idade As IEnumerable(Of Integer) = From a In alunos Select a.GetIdade(anoLetivo)
        ' Min, Max and Average throw InvalidOperationException when alunos is empty, so this
        ' method needs at least one student.
        Dim min As Integer = idade.Min()
        Dim max As Integer = idade.Max()
        Dim media As Double = Math.Round(idade.Average(), 1)
        ' The mode is the age with the largest group. Group By keeps groups in order of first
        ' appearance and Order By is stable, so a tie goes to the age seen first. For ages 12, 13,
        ' 13, 12 both groups have 2 students, so the mode is 12.
        Dim moda As Decimal = Math.Round(CDec((From i In idade Group i By i Into g = Group Order By g.Count Descending Select i).FirstOrDefault), 1)


        Dim graficoETabela As New GraficosCaracterizacaoXService.GraficoETabela
        graficoETabela.Titulo = titulo

        ' The table rows are summary figures rather than counts, so the number column and the
        ' percentage title are hidden.
        graficoETabela.EscondeColunaNumero = True
        graficoETabela.EscondeTituloPercentagem = True

        ' One chart item per distinct age, ascending. For ages 13, 12, 13 this gives "12" with 1
        ' and "13" with 2.
        For Each g In From i In idade Group i By i Into Count() Order By i
            graficoETabela.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {.FieldName = CStr(g.i),
                                                                        .SerieName = CStr(g.i),
                                                                            .Value = g.Count})
        Next


        ' Percentagem is given the same figure as Valor, because these rows have no share to show.
        graficoETabela.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = "Mínimo", .Percentagem = min, .Valor = min})
        graficoETabela.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = "Máximo", .Percentagem = max, .Valor = max})
        graficoETabela.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = "Moda", .Percentagem = moda, .Valor = moda})
        graficoETabela.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {.Designacao = "Média", .Percentagem = media, .Valor = media})

        ' The finished object is stored under its GraphType key, as every method here does.
        dGraficos(GraphType.Aluno_Idade) = graficoETabela


    End Sub


    ''' <summary>
    ''' Pie chart and table of students per social support level (I_Escalao_ASE), one slice per
    ''' distinct value.
    ''' </summary>
    Private Sub Aluno_ASE(ByVal titulo As String)
        Dim graficoETabela As New GraficosCaracterizacaoXService.GraficoETabela()
        graficoETabela.Circular = True
        graficoETabela.Titulo = titulo


        Dim aluno_ase = From a In alunos Group a By a.I_Escalao_ASE Into Group

        For Each linha In aluno_ase
            Dim designacao = linha.I_Escalao_ASE
            Dim total = linha.Group.Count
            ' VB's / operator returns a Double, so there is no integer truncation. For 7 of 30
            ' students, 700 / 30 = 23.33, rounded to 23.3.
            Dim percentagem = Math.Round((total * 100) / alunos.Count, 1)

            ' A student with no level is shown under the label "Sem escalão".
            If String.IsNullOrEmpty(designacao) Then designacao = "Sem escalão"

            graficoETabela.DSGrafico.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemGrafico() With {
                                                .FieldName = designacao,
                                                .SerieName = designacao,
                                                    .Value = total})

            graficoETabela.DSTabela.Add(New GraficosCaracterizacaoXService.GraficoETabela.ItemTabela() With {
                                            .Designacao = designacao,
                                                .Valor = total,
                                                    .Percentagem = percentagem})

        Next

        dGraficos(GraphType.Aluno_ASE) = graficoETabela

    End Sub

    Private Sub Aluno_Ensino_articulado(ByVal titulo As String)

        ' When no student has Necessidades_Especiais set, the method returns before writing
        ' anything, so dGraficos gets no entry for this GraphType.
        If Not alunos.Any(Function(aluno) aluno.Necessidades_Especiais IsNot Nothing) Then

            Exit Sub

        End If

        'Ensino Articulado
        Dim EnsinoArticulado_Lista As List(Of GraficosCaracterizacaoXService.Aluno) = alunos.FindAll(Function(a) a.Necessidades_Especiais IsNot Nothing)
        ' Only students with Necessidades_Especiais set are grouped, by their
        ' Frequenta_Ensino_articulado value.
        Dim GrupoEnsinoArticulado = From a In EnsinoArticulado_Lista Group a By a.Frequenta_Ensino_articulado Into Group _
                                Select Ensino_articulado = Frequenta_Ensino_articulado, Total = Group.Count

        Dim GraficoETabela As New GraficoETabela()
        GraficoETabela.Circular = True
        GraficoETabela.Titulo = titulo

        ' ?. yields Nothing when no group has that key, and If then falls back to 0, so a missing
        ' answer counts as zero.
        Dim Nao As Integer = If(GrupoEnsinoArticulado.FirstOrDefault(Function(a) a.Ensino_articulado = False)?.Total, 0)
        Dim Sim As Integer = If(GrupoEnsinoArticulado.FirstOrDefault(Function(a) a.Ensino_articulado = True)?.Total, 0)

        ' The denominator is the filtered list, not the whole class. For 4 yes answers out of 10
        ' filtered students, this gives 40.
        Dim PercentagemSim As Double = Math.Round(Sim * 100 / EnsinoArticulado_Lista.Count, 1)
        Dim PercentagemNao As Double = Math.Round(Nao * 100 / EnsinoArticulado_Lista.Count, 1)

        GraficoETabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Sim", .SerieName = "Sim", .Value = Sim})
        GraficoETabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Não", .SerieName = "Não", .Value = Nao})

        GraficoETabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = Sim, .Percentagem = PercentagemSim})
        GraficoETabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Nao", .Valor = Nao, .Percentagem = PercentagemNao})

        dGraficos(GraphType.Aluno_Ensino_articulado) = GraficoETabela

    End Sub

    ''' <summary>
    ''' Pie chart and table of students with and without special educational needs, taken from
    ''' Necessidades_Especiais.
    ''' </summary>
    Private Sub Aluno_NEE(ByVal titulo As String)

        Dim graficoETabela As New GraficoETabela()
        graficoETabela.Circular = True
        graficoETabela.Titulo = titulo


        Dim aluno_nee = From a In alunos Group a By a.Necessidades_Especiais Into Group _
                                Select Associacao_NEE = Necessidades_Especiais, Total = Group.Count

        ' The yes group is the one whose key is True, and the no group is the one whose key is
        ' False. A missing group is turned into 0 below.
        Dim alunosSimNEE = aluno_nee.FirstOrDefault(Function(a) a.Associacao_NEE)
        Dim alunosNaoNEE = aluno_nee.FirstOrDefault(Function(a) a.Associacao_NEE = False)

        Dim TotalNao As Integer = If(alunosNaoNEE Is Nothing, 0, alunosNaoNEE.Total)
        Dim TotalSim As Integer = If(alunosSimNEE Is Nothing, 0, alunosSimNEE.Total)

        ' Unlike Aluno_Ensino_articulado, these shares use the whole class as the denominator.
        Dim PercentagemSim As Double = Math.Round((TotalSim * 100) / alunos.Count, 1)
        Dim PercentagemNao As Double = Math.Round((TotalNao * 100) / alunos.Count, 1)


        graficoETabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Sim", .SerieName = "Sim", .Value = TotalSim})
        graficoETabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Não", .SerieName = "Não", .Value = TotalNao})

        graficoETabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = TotalSim, .Percentagem = PercentagemSim})
        graficoETabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Nao", .Valor = TotalNao, .Percentagem = PercentagemNao})

        dGraficos(GraphType.Aluno_NEE) = graficoETabela


    End Sub

    ''' <summary>
    ''' The chart comes from the list of students enrolled in PLNM, but the table comes from
    ''' lRespostas: a non-empty answer counts as yes and an empty one as no.
    ''' </summary>
    Private Sub Aluno_PLNM(ByVal lRespostas As List(Of String), ByVal titulo As String)

        ' Me.alunos is the whole class, and this list holds only the students enrolled in PLNM.
        Dim alunosPLNM As List(Of Integer) = GetAlunosMatriculadosAPLNM()


        Dim graficoTabela As New GraficoETabela()
        graficoTabela.Circular = True
        graficoTabela.Titulo = titulo

        Dim totalAlunos = alunosPLNM.Count
        graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.SerieName = "Matriculado PLNM", .FieldName = "Matriculado PLNM", .Value = totalAlunos})

        ' Not-enrolled is what is left of the class after the enrolled students, so the two slices
        ' add up to alunos.Count.
        Dim totalAlunosN = Me.alunos.Count - alunosPLNM.Count
        graficoTabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.SerieName = "Não matriculado PLNM", .FieldName = "Não matriculado PLNM", .Value = totalAlunosN})


        'GET totais sim e totais nao 
        Dim simCount As Integer = lRespostas.Where(Function(ByVal a) a <> "").Count
        ' VB string equality treats Nothing as "", so a Nothing answer is counted as no.
        Dim naoCount As Integer = lRespostas.Where(Function(ByVal a) a = "").Count

        ' The shares are divided by the class size, not by lRespostas.Count. For 3 non-empty
        ' answers in a class of 25, this gives 12.
        Dim percentagemSim As Double = Math.Round((simCount * 100) / Me.alunos.Count, 1)
        Dim percentagemNao As Double = Math.Round((naoCount * 100) / Me.alunos.Count, 1)

        graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = simCount, .Percentagem = percentagemSim})
        graficoTabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Não", .Valor = naoCount, .Percentagem = percentagemNao})


        dGraficos(GraphType.Aluno_PLNM) = graficoTabela

    End Sub

    ''' <summary>
    ''' Counts students with a computer and with internet at home, each by grouping on its flag.
    ''' </summary>
    Private Sub Aluno_Tens_computador_em_casa(ByVal titulo As String)

        Dim graficoETabela As New GraficoETabela()
        graficoETabela.Circular = True
        graficoETabela.Titulo = titulo

        'Computador
        Dim total_computador = From a In alunos Group a By a.Fl_Computador Into Group
        ' A flag value with no students has no group, so FirstOrDefault returns Nothing and the
        ' count below becomes 0.
        Dim computadorNao = total_computador.FirstOrDefault(Function(a) a.Fl_Computador = False)
        Dim computadorSim = total_computador.FirstOrDefault(Function(a) a.Fl_Computador = True)

        Dim numTotalComputadorNao As Integer = If(computadorNao Is Nothing, 0, computadorNao.Group.Count)
        Dim numTotalComputadorSim As Integer = If(computadorSim Is Nothing, 0, computadorSim.Group.Count)

        Dim percentagemSim As Double = Math.Round((numTotalComputadorSim * 100) / alunos.Count, 1)
        Dim percentagemNao As Double = Math.Round((numTotalComputadorNao * 100) / alunos.Count, 1)

        ' The table holds only the computer answers.
        graficoETabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = numTotalComputadorSim, .Percentagem = percentagemSim})
        graficoETabela.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Nao", .Valor = numTotalComputadorNao, .Percentagem = percentagemNao})

        'Internet
        Dim total_internet = From a In alunos Group a By a.Fl_Internet Into Group
        Dim semInternet = total_internet.FirstOrDefault(Function(a) a.Fl_Internet = False)
        Dim comInternet = total_internet.FirstOrDefault(Function(a) a.Fl_Internet = True)

        Dim numTotalSemInternet As Integer = If(semInternet Is Nothing, 0, semInternet.Group.Count)
        Dim numTotalComInternet As Integer = If(comInternet Is Nothing, 0, comInternet.Group.Count)


        Dim percentagemSimInternet As Double = Math.Round((numTotalComInternet * 100) / alunos.Count, 1)
        Dim percentagemNaoInternet As Double = Math.Round((numTotalSemInternet * 100) / alunos.Count, 1)


        ' The chart holds only the internet answers, so the chart and the table describe different
        ' questions.
        graficoETabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Com internet", .SerieName = "Com internet", .Value = numTotalComInternet})
        graficoETabela.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Sem internet", .SerieName = "Sem internet", .Value = numTotalSemInternet})

        dGraficos(GraphType.Aluno_Tens_computador_em_casa) = graficoETabela

    End Sub

    ''' <summary>
    ''' Pie chart and table of students grouped by the father's nationality code, with each code
    ''' shown by its name.
    ''' </summary>
    Private Sub Pai_Nacionalidade(ByVal titulo As String)

        Dim M As New GraficoETabela
        M.Circular = True
        M.Titulo = titulo
        ' Distinct codes, so the lookup query asks for each nationality only once.
        Dim Nacionalidade As IEnumerable(Of Integer) = alunos.Select(Function(s) s.NACIONALIDADEP_FK).Distinct()
        ' One SubSonic query with an IN clause loads the matching Nacionalidade_Misi rows. They
        ' are turned into a dictionary from code to Designacao, which avoids a query per group.
        Dim DN As Dictionary(Of Integer, String) = New Nacionalidade_MisiCollection().Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, Comparison.In, Nacionalidade).Load().ToDictionary(Of Integer, String)(Function(t) t.Pk_NacionalidadeMISI, Function(t) t.Designacao)

        For Each grupo In From a In alunos Group By a.NACIONALIDADEP_FK Into Group
            Dim codigo = grupo.NACIONALIDADEP_FK
            Dim total = grupo.Group.Count
            Dim percentagem As Double = Math.Round((total * 100) / alunos.Count, 1)
            ' The label is resolved through the Try extension with Nothing as its second argument.
            ' The same label is used for the chart field, the series and the table row.
            M.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = DN.Try(codigo, Nothing), .SerieName = DN.Try(codigo, Nothing), .Value = total})
            M.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = DN.Try(codigo, Nothing), .Valor = total, .Percentagem = percentagem})
        Next
        dGraficos(GraphType.Pai_Nacionalidade) = M
    End Sub

    ''' <summary>
    ''' Same pattern as Pai_Nacionalidade, applied to the father's academic education code.
    ''' </summary>
    Private Sub Pai_Form_Academica(ByVal titulo As String)

        Dim M As New GraficoETabela
        M.Circular = True
        M.Titulo = titulo
        Dim Formacao_Academica As IEnumerable(Of Integer) = alunos.Select(Function(s) s.FORMACAOP_FK).Distinct()
        ' One IN query over the distinct codes builds the dictionary from code to Designacao used
        ' for the labels below.
        Dim DN As Dictionary(Of Integer, String) = New FormacaoAcademica_MisiCollection().Where(FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, Formacao_Academica).Load().ToDictionary(Of Integer, String)(Function(t) t.Pk_FormacaoAcademicaMISI, Function(t) t.Designacao)

        For Each grupo In From a In alunos Group By a.FORMACAOP_FK Into Group
            Dim codigo = grupo.FORMACAOP_FK
            Dim total = grupo.Group.Count
            ' Each share is group size * 100 / number of students, rounded to one decimal. For 5
            ' of 20 students, this gives 25.
            Dim percentagem As Double = Math.Round((total * 100) / alunos.Count, 1)
            M.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = DN.Try(codigo, Nothing), .SerieName = DN.Try(codigo, Nothing), .Value = total})
            M.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = DN.Try(codigo, Nothing), .Valor = total, .Percentagem = percentagem})
        Next
        dGraficos(GraphType.Pai_Form_Academica) = M
    End Sub
#End Region

End Class
