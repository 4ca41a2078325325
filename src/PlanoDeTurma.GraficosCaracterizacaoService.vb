' Builds the class-characterisation charts for one class (turma) from questionnaire answers and
' student data, with all work done in the constructor. The constructor loads the class and its
' students from one of two data layers, depending on the app. It runs three enrichment steps on
' each student, then loads the questionnaire answers for those students. It then walks the
' questionnaire's active questions in order, sending each one either to a generic chart builder or
' to a dedicated per-field method. ManageOutros runs once at the end. GetSortableValue reduces a
' bracketed pair string to its first element for use as a sort key.
Partial Public Class GraficosCaracterizacaoService

    ''' <summary>
    ''' Set first thing in the constructor and never changed afterwards.
    ''' </summary>
    Private myApp As InovarMais.Core.Shared.AppItem

    ''' <summary>
    ''' Starts as an empty list, so it is never Nothing even before the constructor replaces it with
    ''' the loaded students.
    ''' </summary>
    Private alunos As New List(Of Aluno)()
    ''' <summary>
    ''' Starts empty and holds GraficoETabela entries keyed by string.
    ''' </summary>
    Private dGraficos As New Dictionary(Of String, GraficoETabela)()

    ''' <summary>
    ''' configQ.Questionario picks the questionnaire; when it is Nothing, a fixed default id is used
    ''' instead.
    ''' </summary>
    Public Sub New(idTurma As Integer, app As InovarMais.Core.Shared.AppItem, configQ As InovarDal.DataStructRegular.ConfigTurmaCaracterizacao)
        myApp = app


        Dim idAno As Integer
        Dim anoAtual As Integer

        ' Only Inovar reads the class from the basic-education data layer; any other app value
        ' takes the professional branch.
        If app = InovarMais.Core.Shared.AppItem.Inovar Then
            Dim t As InovarDal.DALENSINOBASICO.Turma = New InovarDal.DALENSINOBASICO.Turma(idTurma)
            anoAtual = t.AnoLectivo

            idAno = t.Fk_Ano

            alunos = GetAlunos(idTurma)


        Else
            Dim t As InovarProfissionalDAL.DAL.Turma = New InovarProfissionalDAL.DAL.Turma(idTurma)
            anoAtual = t.AnoLectivo
            idAno = t.Fk_Ano
            alunos = GetAlunosPro(idTurma)
        End If


        ' The three Apply_ steps run on every student before the ids are taken below; any value
        ' the lambdas return is discarded by ForEach.
        alunos.ForEach(Function(aluno) Apply_Retencoes_Pais(aluno))
        alunos.ForEach(Function(aluno) Apply_ASE(aluno))
        alunos.ForEach(Function(aluno) Apply_PLNM(aluno))
        ' Distinct means a student listed twice is queried once, but alunos.Count further down
        ' still counts both entries.
        Dim alunosIds = alunos.Select(Function(aluno) aluno.PK_IdentAluno).Distinct()

        ' The loader is given five connection strings: Caraterizacao, Core, PAS, InovarMais and
        ' LegacyProj4.
        Dim l As New Caracterizacao.Load.Loader(InovarMais.Core.SQL.GetConnectionString(InovarMais.Core.Shared.BdItem.Caraterizacao), InovarMais.Core.SQL.GetConnectionString(InovarMais.Core.Shared.BdItem.Core), InovarMais.Core.SQL.GetConnectionString(InovarMais.Core.Shared.BdItem.PAS), InovarMais.Core.SQL.GetConnectionString(InovarMais.Core.Shared.BdItem.InovarMais), InovarMais.Core.SQL.GetConnectionString(InovarMais.Core.Shared.BdItem.LegacyProj4))

        Dim IdQuestionario As String = "994DE5B7-023B-4505-A3C0-F2693879F9C9"
        If Not configQ.Questionario Is Nothing Then
            IdQuestionario = configQ.Questionario
        End If

        ' The teaching type is Regular unless the app is exactly InovarProfissional.
        Dim tipoEnsino As Caracterizacao.Helpers.TipoDeEnsino
        tipoEnsino = Caracterizacao.Helpers.TipoDeEnsino.Regular
        If app = InovarMais.Core.Shared.AppItem.InovarProfissional Then
            tipoEnsino = Caracterizacao.Helpers.TipoDeEnsino.Profissional
        End If

        Dim cr = l.GetCaracterizacaoTurma(alunosIds,
                                     anoAtual,
                                     tipoEnsino, IdQuestionario)
        ' The questionnaire set comes from the current school year's configuration, and the chosen
        ' id is expected to exist in it.
        Dim cfg As New Caracterizacao.Config.ConfigService(anoAtual)
        Dim questionarios = cfg.GetConfig()
        Dim q = questionarios.FirstOrDefault(Function(i) i.Id = IdQuestionario)

        ' Questions are sorted by Ordem, and PerguntaId breaks ties, so charts come out in a
        ' repeatable order.
        Dim perguntas As List(Of Caracterizacao.Config.Pergunta) = q.Perguntas.OrderBy(Function(ii) ii.Ordem).ThenBy(Function(j) j.PerguntaId).ToList

        For Each pergunta In perguntas

            ' Inactive questions produce no chart.
            If Not pergunta.Ativo Then
                Continue For
            End If

            Dim tit = pergunta.Propriadade

            ' Collects every answer whose key equals the question's Propriadade across all
            ' students. A student with several matching entries adds several values, and a student
            ' with none adds nothing.
            Dim respQ1 = cr.SelectMany(Function(i) i.Respostas.Where(Function(j) j.Key = tit)).Select(Function(jj) jj.Value).ToList()
            ' For user-created questions, usarPie is always True for checkbox multi-select. For
            ' dropdown multi-select or single selection it is True only above ten answers: 11
            ' answers gives True, 10 gives False.
            If pergunta.CreatedByUser Then
                Dim usarPie As Boolean = False
                If pergunta.TipoResposta = Caracterizacao.Helpers.TiposResposta.MultiSelecao_MarcarCaixa Then
                    usarPie = True
                End If
                If (pergunta.TipoResposta = Caracterizacao.Helpers.TiposResposta.MultiSelecao_DropDown OrElse pergunta.TipoResposta = Caracterizacao.Helpers.TiposResposta.SelecaoSimples) AndAlso respQ1.Count > 10 Then
                    usarPie = True
                End If

                ' For relation answers, each interval entry adds one bracketed ["key", "value"]
                ' string per matching answer. For example, key A with value B answered three times
                ' adds three ["A", "B"] entries. Answers matching no key are dropped.
                If pergunta.TipoResposta = Caracterizacao.Helpers.TiposResposta.SelecaoRelacao Then
                    Dim arr As New List(Of String)()
                    For Each kv In pergunta.Intervalo
                        Dim totalItemsAnswered = respQ1.Where(Function(i) i = kv.Key).Count()
                        For i = 1 To totalItemsAnswered
                            arr.Add("[" & Chr(34) & kv.Key & Chr(34) & ", " & Chr(34) & kv.Value & Chr(34) & "]")

                        Next

                    Next
                    ' Pads with empty strings up to the student count: with 25 students and 20
                    ' entries, 5 blanks are added. If there are more entries than students, the
                    ' loop range is empty and nothing is added.
                    Dim hasDiff As Boolean = arr.Count <> alunos.Count
                    If hasDiff Then

                        For i = 1 To alunos.Count - arr.Count
                            arr.Add("")

                        Next
                    End If

                    GraficoGenerico(arr, pergunta.Legenda, usarPie, True)

                Else
                    ' Non-relation custom questions pass the raw answers unchanged.
                    GraficoGenerico(respQ1, pergunta.Legenda, usarPie)
                End If
            Else
                ' Built-in questions are matched by the exact Propriadade text; text matching no
                ' case produces no chart.
                Select Case pergunta.Propriadade
                    Case "Saúde"
                        ' The health chart combines the main answers with the answers stored under
                        ' "Problemas de Saúde", using the two-list overload.
                        Dim respQ = cr.SelectMany(Function(i) i.Respostas.Where(Function(j) j.Key = "Problemas de Saúde")).Select(Function(jj) jj.Value).ToList()

                        GraficoGenerico(respQ1, respQ, "Tens problemas de saúde?", True)

                    Case "Medicação"
                        ' Medication likewise pairs the main answers with those keyed
                        ' "SaudeMedicacao".
                        Dim respQ2 = cr.SelectMany(Function(i) i.Respostas.Where(Function(j) j.Key = "SaudeMedicacao")).Select(Function(jj) jj.Value).ToList()
                        GraficoGenerico(respQ1, respQ2, "Tomas alguma medicação habitualmente?", True)


                    Case "Agregado"
                        GraficoGenerico(respQ1, "Com quem vives habitualmente?", True)
                    Case "Aprendizagem"
                        GraficoGenerico(respQ1, "Em que situação aprendes melhor?", True)
                    Case "Disciplina favorita"
                        GraficoGenerico(respQ1, "Qual a tua disciplina favorita?", True)
                    Case "Disciplina difícil"
                        GraficoGenerico(respQ1, "Qual a disciplina de que menos gostas?", True)
                    Case "Insucesso"
                        GraficoGenerico(respQ1, "O que contribui mais para o insucesso escolar dos alunos?", True)
                    Case "Gosto pelo estudo"
                        GraficoGenerico(respQ1, "Gostas de estudar?", True)
                    Case "Tempos livres"
                        GraficoGenerico(respQ1, "O que costumas fazer nos tempos livres?", True)
                    Case "Local de estudo"
                        GraficoGenerico(respQ1, "Onde costumas estudar?", True)
                    Case "Apoio no estudo"
                        GraficoGenerico(respQ1, "Tens ajuda no estudo?", True)
                    Case "Profissão"
                        GraficoGenerico(respQ1, "Que profissão gostarias de ter?", True)
                    Case "Horas de descanso"
                        ' From here down to "Hábitos de estudo" the last argument is False, while
                        ' the questions above pass True.
                        GraficoGenerico(respQ1, "Quantas horas costumas dormir por dia?", False)
                    Case "Pequeno-almoço"
                        GraficoGenerico(respQ1, "Onde costumas tomar o pequeno-almoço?", False)
                    Case "Diálogo sobre escola"
                        GraficoGenerico(respQ1, "Em casa, falas sobre escola/estudo?", False)
                    Case "Autoavaliação"
                        GraficoGenerico(respQ1, "Consideras-te um aluno...", False)
                    Case "Expetativa"
                        GraficoGenerico(respQ1, "Até quando pensas estudar?", False)
                    Case "Hábitos de estudo"
                        GraficoGenerico(respQ1, "Quando estudas?", False)

                    ' The record-based fields below call dedicated methods; only these two receive
                    ' the school year or the class's year id.
                    Case "Nº de negativas no ano anterior"
                        Aluno_Num_de_negativas_no_ano_anterior(anoAtual, "Nº de negativas no ano anterior")
                    Case "Retenções no ano de escolaridade atual"
                        Aluno_Retencoes_no_ano_de_escolaridade_atual(idAno, anoAtual, "Retenções no ano de escolaridade atual")
                    Case "Nº de retenções"
                        Aluno_Num_de_retencoes("Nº de retenções")
                    Case "Ano de escolaridade das retenções"
                        Aluno_Ano_de_escolaridade_das_retencoes("Ano de escolaridade das retenções")
                    Case "Sexo"
                        ' The "Sexo" question is charted under the title "Género".
                        Aluno_Genero("Género")
                    Case "Nacionalidade"
                        Aluno_Nacionalidade("Nacionalidade")
                    Case "Idade 15 Set"
                        Aluno_Idade("Idade a 15 de setembro", anoAtual)
                    Case "Escalão ASE"
                        Aluno_ASE("ASE")
                    Case "Ensino articulado"
                        Aluno_Ensino_articulado("Ensino articulado")
                    Case "NEE"
                        Aluno_NEE("Com necessidades educativas específicas")
                    Case "PLNM"
                        ' PLNM uses the answers keyed "PLNM" rather than respQ1.
                        Dim respQ2 = cr.SelectMany(Function(i) i.Respostas.Where(Function(j) j.Key = "PLNM")).Select(Function(jj) jj.Value).ToList()
                        Aluno_PLNM(respQ2, "Português é a língua materna?")
                    Case "PC"
                        Aluno_Tens_computador_em_casa("Com computador")
                    Case "Nacionalidade Pai"
                        Pai_Nacionalidade("Nacionalidade do pai")
                    Case "Form. Académica do Pai"
                        Pai_Form_Academica("Formação académica do pai")
                    Case "Sit. Emprego do Pai"
                        Pai_Sit_Emprego("Situação profissional do pai")
                    Case "Idade Pai"
                        Pai_Idade("Idade atual do pai")
                    Case "Nacionalidade Mãe"
                        Mae_Nacionalidade("Nacionalidade da mãe")
                    Case "Form. Académica da Mãe"
                        Mae_Form_Academica("Formação académica da mãe")
                    Case "Sit. Emprego da Mãe"
                        Mae_Sit_Emprego("Situação profissional da mãe")
                    Case "Idade Mãe"
                        Mae_Idade("Idade atual da mãe")

                    Case "Parentesco do Encarregado de Educação"
                        ' This single question produces two charts: the guardian's relationship
                        ' and the guardian's age.
                        EE_Parentesco("Encarregado de educação")
                        EE_Idade("Idade atual do EE")
                    Case "Nacionalidade Encarregado de Educação"
                        EE_Nacionalidade("Nacionalidade do EE")
                    Case "Form. Académica do Encarregado de Educação"
                        EE_Form_Academica("Formação académica do EE")
                    Case "Sit. Emprego do Encarregado de Educação"
                        EE_Sit_Emprego("Situação profissional do EE")

                End Select
            End If
        Next
        ' Runs once, after every question has been handled.
        ManageOutros()
    End Sub




    ''' <summary>
    ''' Nothing gives "". A value starting with "[" has all "[" removed, is cut at its first comma
    ''' and trimmed, so ["A", "B"] gives "A" with its quotes kept. Any other value, including "", is
    ''' returned unchanged.
    ''' </summary>
    Private Function GetSortableValue(val As String) As String
        If val Is Nothing Then
            Return ""
        End If

        If val.StartsWith("[") Then
            Dim aux2 As String = val.Replace("[", "")
            ' A key that itself contains a comma is cut short at that comma.
            Dim aux = aux2.Split(",")(0)
            Return aux.Trim()
        Else
            Return val
        End If
    End Function

End Class
