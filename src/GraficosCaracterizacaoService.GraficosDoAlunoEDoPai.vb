' Builds one GraficoETabela, holding chart slices and table rows, for each of several
' characteristics of the students in the shared alunos list, and stores it in the shared dGraficos
' map under its GraphType key. The yes/no methods count the true and false groups of a flag. The
' Pai methods group on a foreign key and label each group with designations loaded in a single
' query. Pai_Idade bins ages into consecutive ranges. Each percentage is taken over alunos.Count,
' so alunos must be filled before any method runs; Aluno_Ensino_articulado also reads myApp.
Imports InovarMais.Core.Shared
Imports MilaLia.Core.Dictionary
Imports InovarMais.Core.Extensions.Collections.Dictionaries
Imports InovarDal
Imports InovarDal.DALMISI

Partial Public Class GraficosCaracterizacaoService


#Region "aluno"


    ''' <summary>
    ''' Counts the students whose EnsinoArticulado is true versus false, as two slices and two table
    ''' rows giving each side's share of the whole list.
    ''' </summary>
    Private Sub Aluno_Ensino_articulado(titulo As String)
        ' This chart is built only for the regular school. For any other application no
        ' entry is stored under key 7.
        If myApp <> AppItem.Inovar Then Exit Sub

        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo
        ' GroupBy yields a group only for a key that occurs, so when every student is on one side,
        ' the other FirstOrDefault returns Nothing and its total falls back to 0.
        Dim grupo = alunos.GroupBy(Function(w) (w.EnsinoArticulado))
        Dim alunoSim = grupo.FirstOrDefault(Function(w) (w.Key))
        Dim alunoNao = grupo.FirstOrDefault(Function(w) (Not w.Key))
        Dim totalSim As Integer = If(alunoSim Is Nothing, 0, alunoSim.Count)
        Dim totalNao As Integer = If(alunoNao Is Nothing, 0, alunoNao.Count)
        ' The / operator on Integers gives a Double, so the share is not truncated: for 7 of 30
        ' students, 700 / 30 = 23.33 rounds to 23.3, and the other side gets 76.7.
        Dim percSim As Double = Math.Round((totalSim * 100) / alunos.Count, 1)
        Dim percNao As Double = Math.Round((totalNao * 100) / alunos.Count, 1)
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Sim", .SerieName = "Sim", .Value = totalSim})
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Não", .SerieName = "Não", .Value = totalNao})
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = totalSim, .Percentagem = percSim})
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Nao", .Valor = totalNao, .Percentagem = percNao})

        ' The GraphType key is implicitly converted to the String "7", and an entry already
        ' stored under that key is replaced.
        dGraficos(GraphType.Aluno_Ensino_articulado) = rGrafico
    End Sub

    ''' <summary>
    ''' Uses the same two-group count as Aluno_Ensino_articulado, keyed on NEE.
    ''' </summary>
    Private Sub Aluno_NEE(titulo As String)
        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo
        Dim grupo = alunos.GroupBy(Function(w) (w.NEE))
        Dim alunoSim = grupo.FirstOrDefault(Function(w) (w.Key))
        Dim alunoNao = grupo.FirstOrDefault(Function(w) (Not w.Key))
        Dim totalSim As Integer = If(alunoSim Is Nothing, 0, alunoSim.Count)
        Dim totalNao As Integer = If(alunoNao Is Nothing, 0, alunoNao.Count)
        Dim percSim As Double = Math.Round((totalSim * 100) / alunos.Count, 1)
        Dim percNao As Double = Math.Round((totalNao * 100) / alunos.Count, 1)
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Sim", .SerieName = "Sim", .Value = totalSim})
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Não", .SerieName = "Não", .Value = totalNao})
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = totalSim, .Percentagem = percSim})
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Nao", .Valor = totalNao, .Percentagem = percNao})

        dGraficos(GraphType.Aluno_NEE) = rGrafico
    End Sub

    ''' <summary>
    ''' Chart and table come from different sources here: the slices split alunos by the enrolment
    ''' list from GetAlunosMatriculadosAPLNM, while the rows count the answers in lRespostas.
    ''' </summary>
    Private Sub Aluno_PLNM(lRespostas As List(Of String), titulo As String)
        Dim lAlunosMatriculadosAPLNM = GetAlunosMatriculadosAPLNM()
        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo
        Dim totalMatriculado = lAlunosMatriculadosAPLNM.Count
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                .SerieName = "Matriculado PLNM",
                                .FieldName = "Matriculado PLNM",
                                .Value = totalMatriculado})
        ' The second slice is found by subtraction, so it equals the students outside the enrolled
        ' list only when every enrolled student is also in alunos.
        Dim totalNaoMatriculado = alunos.Count - lAlunosMatriculadosAPLNM.Count
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {
                                .SerieName = "Não matriculado PLNM",
                                .FieldName = "Não matriculado PLNM",
                                .Value = totalNaoMatriculado})
        ' Only the exact strings "Sim" and "Não" are counted, and any other answer is left out of
        ' both rows.
        Dim RespSim = lRespostas.Where(Function(s) s = "Sim").Count()
        Dim RespNao = lRespostas.Where(Function(s) s = "Não").Count()
        ' Shares are taken over alunos.Count, not over the number of answers. With 20 students and
        ' 10 "Sim" answers, the row shows 50 even if nobody answered "Não".
        Dim percSim As Double = Math.Round((RespSim * 100) / alunos.Count, 1)
        Dim percNao As Double = Math.Round((RespNao * 100) / alunos.Count, 1)
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = RespSim, .Percentagem = percSim})
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Não", .Valor = RespNao, .Percentagem = percNao})
        dGraficos(GraphType.Aluno_PLNM) = rGrafico
    End Sub

    ''' <summary>
    ''' The table rows give the computer-at-home counts, while the slices give the internet-at-home
    ''' counts. Both are grouped true/false over the whole list.
    ''' </summary>
    Private Sub Aluno_Tens_computador_em_casa(titulo As String)
        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo
        Dim grupoSimNao = alunos.GroupBy(Function(w) (w.Tens_computador_em_casa))
        Dim grupoInternet = alunos.GroupBy(Function(w) (w.Tens_internet_em_casa))

        Dim alunoSimInter = grupoInternet.FirstOrDefault(Function(w) (w.Key))
        Dim alunoNaoInter = grupoInternet.FirstOrDefault(Function(w) (Not w.Key))
        Dim totalSimInter As Integer = If(alunoSimInter Is Nothing, 0, alunoSimInter.Count)
        Dim totalNaoInter As Integer = If(alunoNaoInter Is Nothing, 0, alunoNaoInter.Count)

        Dim percSimInter As Double = Math.Round((totalSimInter * 100) / alunos.Count, 1)
        Dim percNaoInter As Double = Math.Round((totalNaoInter * 100) / alunos.Count, 1)

        Dim alunoSim = grupoSimNao.FirstOrDefault(Function(w) (w.Key))
        Dim alunoNao = grupoSimNao.FirstOrDefault(Function(w) (Not w.Key))
        Dim totalSimCasa = If(alunoSim Is Nothing, 0, alunoSim.Count)
        Dim totalNaoCasa = If(alunoNao Is Nothing, 0, alunoNao.Count)

        Dim percSimCasa As Double = Math.Round((totalSimCasa * 100) / alunos.Count, 1)
        Dim percNaoCasa As Double = Math.Round((totalNaoCasa * 100) / alunos.Count, 1)
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Sim", .Valor = totalSimCasa, .Percentagem = percSimCasa})
        rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = "Nao", .Valor = totalNaoCasa, .Percentagem = percNaoCasa})

        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Com internet", .SerieName = "Com internet", .Value = totalSimInter})
        rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = "Sem internet", .SerieName = "Sem internet", .Value = totalNaoInter})

        dGraficos(GraphType.Aluno_Tens_computador_em_casa) = rGrafico
    End Sub
#End Region
#Region "Pai"
    ''' <summary>
    ''' Adds one slice and one row for each distinct Fk_PaisEncDeclMISI among the students, labelled
    ''' with the Designacao of the matching Nacionalidade_Misi record.
    ''' </summary>
    Private Sub Pai_Nacionalidade(titulo As String)
        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo

        ' The distinct keys feed a single SubSonic IN query, so all labels are loaded in one round
        ' trip rather than once per group.
        Dim lPk_PaisEncDeclMISI = (From s In alunos Select s.Fk_PaisEncDeclMISI).Distinct
        Dim dNacionalidade = (New Nacionalidade_MisiCollection()).Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, lPk_PaisEncDeclMISI).Load().ToDictionary(Function(w) w.Pk_NacionalidadeMISI, Function(w) w.Designacao)
        ' GroupBy keeps the order in which each key first appears in alunos, so slices and rows
        ' follow that order.
        For Each g In alunos.GroupBy(Function(w) w.Fk_PaisEncDeclMISI)
            Dim Fk_PaisEncDeclMISI = g.Key
            Dim totalC = g.Count
            ' Each group is divided by the full list, so 25 of 40 students gives 62.5, and the
            ' rows add up to about 100 after rounding.
            Dim percTotal As Double = Math.Round((totalC * 100) / alunos.Count, 1)
            ' Labels are read through the Try extension with Nothing as its fallback argument, so
            ' a key without a loaded record depends on what Try returns in that case.
            rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = dNacionalidade.Try(Fk_PaisEncDeclMISI, Nothing), .SerieName = dNacionalidade.Try(Fk_PaisEncDeclMISI, Nothing), .Value = totalC})
            rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = dNacionalidade.Try(Fk_PaisEncDeclMISI, Nothing), .Valor = totalC, .Percentagem = percTotal})
        Next

        dGraficos(GraphType.Pai_Nacionalidade) = rGrafico
    End Sub

    ''' <summary>
    ''' Follows the Pai_Nacionalidade pattern, grouping on Fk_FormAcadPaiMISI and labelling from
    ''' FormacaoAcademica_Misi.
    ''' </summary>
    Private Sub Pai_Form_Academica(titulo As String)
        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo

        Dim lPK_FormAcadPaiMISI = (From s In alunos Select s.Fk_FormAcadPaiMISI).Distinct
        Dim dFormacao = (New FormacaoAcademica_MisiCollection()).Where(FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, lPK_FormAcadPaiMISI).Load().ToDictionary(Function(w) w.Pk_FormacaoAcademicaMISI, Function(w) w.Designacao)
        For Each g In alunos.GroupBy(Function(w) w.Fk_FormAcadPaiMISI)
            Dim lPK_FormAcadPaiMISI_ID = g.Key
            Dim totalC = g.Count
            Dim percTotal As Double = Math.Round((totalC * 100) / alunos.Count, 1)
            rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = dFormacao.Try(lPK_FormAcadPaiMISI_ID, Nothing), .SerieName = dFormacao.Try(lPK_FormAcadPaiMISI_ID, Nothing), .Value = totalC})
            rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = dFormacao.Try(lPK_FormAcadPaiMISI_ID, Nothing), .Valor = totalC, .Percentagem = percTotal})
        Next

        dGraficos(GraphType.Pai_Form_Academica) = rGrafico
    End Sub

    ''' <summary>
    ''' Follows the Pai_Nacionalidade pattern, grouping on Fk_SituaPaiEmprMISI and labelling from
    ''' SituacaoEmprego_Misi.
    ''' </summary>
    Private Sub Pai_Sit_Emprego(titulo As String)
        Dim rGrafico As New GraficoETabela()
        rGrafico.Circular = True
        rGrafico.Titulo = titulo

        Dim lPK_SituaPaiEmprMISI = (From s In alunos Select s.Fk_SituaPaiEmprMISI).Distinct
        Dim dSituacao = (New SituacaoEmprego_MisiCollection()).Where(SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, lPK_SituaPaiEmprMISI).Load().ToDictionary(Function(w) w.Pk_SituacaoEmpregoMISI, Function(w) w.Designacao)
        For Each g In alunos.GroupBy(Function(w) w.Fk_SituaPaiEmprMISI)
            Dim lPK_SituaPaiEmprMISI_ID = g.Key
            Dim totalC = g.Count
            Dim percTotal As Double = Math.Round((totalC * 100) / alunos.Count, 1)
            rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = dSituacao.Try(lPK_SituaPaiEmprMISI_ID, Nothing), .SerieName = dSituacao.Try(lPK_SituaPaiEmprMISI_ID, Nothing), .Value = totalC})
            rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = dSituacao.Try(lPK_SituaPaiEmprMISI_ID, Nothing), .Valor = totalC, .Percentagem = percTotal})
        Next

        dGraficos(GraphType.Pai_Sit_Emprego) = rGrafico
    End Sub

    ''' <summary>
    ''' Bins the known Idade_IdaPai values into at most ten consecutive ranges of equal width, of
    ''' which the last may be shorter. Unlike the other charts here, this one does not set Circular.
    ''' </summary>
    Private Sub Pai_Idade(titulo As String)
        Dim rGrafico As New GraficoETabela()
        rGrafico.Titulo = titulo

        ' Students without an age are left out of every range but still count in the alunos.Count
        ' denominator, so the rows can add up to less than 100.
        Dim lAlunosComIdade = alunos.FindAll(Function(w) w.Idade_IdaPai IsNot Nothing)
        ' lIdades is a deferred LINQ query, so Any, Min, Max and each Count in the loop below run
        ' it again over lAlunosComIdade.
        Dim lIdades = (From p In lAlunosComIdade Select CInt(p.Idade_IdaPai))
        ' When there are no ages, the method returns before storing anything, and dGraficos gets
        ' no Pai_Idade entry from this call.
        If Not lIdades.Any Then
            Exit Sub
        End If

        Dim iMin = lIdades.Min
        ' Adding 1 turns the top age into an exclusive end, so the oldest age still falls inside
        ' the last half-open range.
        Dim iMax = lIdades.Max + 1

        ' The width is the span divided by ten and rounded up, with a floor of 2. Ten ranges of
        ' that width always reach iMax, so every age lands in some range. For ages 31 to 58 the
        ' span is 28 and the width is 3.
        Dim increment As Double = Math.Ceiling((iMax - iMin) / 10)
        If (increment < 2) Then
            increment = 2
        End If

        Dim dStep As New Dictionary(Of Integer, Integer)


        Dim j = iMin
        ' Ranges start at iMin and advance by the width, and the range that would pass iMax is
        ' clipped to end at iMax, which stops the loop. Ages 31 to 58 give [31,34[ through
        ' [55,58[, then [58,59[.
        For i = 1 To 10
            Dim el = j + increment
            If el > iMax Then
                ' When the previous range ended exactly at iMax, no empty range is added, and
                ' since j no longer moves, each later pass skips too. Ages 40 to 45 give width 2
                ' and the ranges [40,42[, [42,44[ and [44,46[.
                If iMax = j Then
                    Continue For
                Else
                    dStep(j) = iMax
                    Exit For
                End If

            End If
            dStep(j) = el
            j = j + increment
        Next

        For Each kvp In dStep
            Dim iiMin = kvp.Key
            Dim iiMax = kvp.Value
            ' Ranges exclude their end, so an age equal to a shared boundary is counted once,
            ' in the range it starts.
            Dim qtd = lIdades.Count(Function(w) w >= iiMin AndAlso w < iiMax)
            Dim perc = Math.Round((qtd * 100) / alunos.Count, 1)
            ' The label uses the [a, b[ notation for a range that includes a and excludes b.
            Dim str = "[" & kvp.Key & ", " & kvp.Value & "["

            rGrafico.DSTabela.Add(New GraficoETabela.ItemTabela() With {.Designacao = str, .Valor = qtd, .Percentagem = perc})
            rGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico() With {.FieldName = str, .SerieName = str, .Value = qtd})

        Next

        dGraficos(GraphType.Pai_Idade) = rGrafico
    End Sub

#End Region

End Class
