' Builds the charts and tables for one characterisation questionnaire across a set of classes, and
' stores them in the shared alunos and dGraficos fields. The constructor first gathers the
' students of the regular and professional classes and prepares each of them. It then loads their
' questionnaire answers and walks the active questions in order, handing each one to a chart
' builder. Questions created by users all go through GraficoGenerico, with the chart type chosen
' from the answer type and the number of answers. Built-in questions are matched by property name
' to specific builder methods, and ManageOutros runs once after every question has been handled.
Imports Caracterizacao
Imports Caracterizacao.Config
Imports Caracterizacao.Helpers
Imports Caracterizacao.Load
Imports Caracterizacao.ViewLogic
Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarProfissionalDAL

Partial Public Class GraficosCaracterizacaoXService
    ''' <summary>
    ''' Students of every class passed to the constructor, regular and professional together; its
    ''' count is also used to pad relation answers to one entry per student.
    ''' </summary>
    Dim alunos As List(Of Aluno)
    ''' <summary>
    ''' Created empty at construction, keyed by string.
    ''' </summary>
    Dim dGraficos As Dictionary(Of String, GraficoETabela)

    ''' <summary>
    ''' For a value starting with "[", removes every "[" and keeps the trimmed text before the first
    ''' comma: "[ 3, Três]" becomes "3". A relation entry such as ["a", "b"] becomes "a" with its
    ''' quotes kept. Any other value is returned unchanged.
    ''' </summary>
    Private Function GetSortableValue(ByVal val As String) As String
        If val.StartsWith("[") Then
            Dim valsplit As String = val.Replace("[", "")
            valsplit = valsplit.Split(","c)(0)
            Return valsplit.Trim
        Else
            Return val
        End If
    End Function

    ''' <summary>
    ''' Keys are class ids and values the application they belong to. Only Inovar and
    ''' InovarProfissional entries are read; any other entry is ignored.
    ''' </summary>
    Public Sub New(ByVal lIdsTurma As Dictionary(Of Integer, AppItem), idQuestionario As String)
        alunos = New List(Of Aluno)
        dGraficos = New Dictionary(Of String, GraficoETabela)

        ' Both years come from the first class id of a group; when both groups are present the
        ' professional class overwrites them, and with neither they stay 0.
        Dim anoLet As Integer
        Dim anoCurri As Integer

        If lIdsTurma.Any(Function(r) r.Value = AppItem.Inovar) Then
            Dim lIdsTurmas As List(Of Integer) = (From r In lIdsTurma Where r.Value = AppItem.Inovar Select r.Key).ToList
            ' Only the first Inovar class is read for the years, so all classes in the group are
            ' taken to share them.
            Dim dT As New DALENSINOBASICO.Turma(lIdsTurmas.First)
            anoLet = dT.AnoLectivo
            anoCurri = dT.Fk_Ano
            alunos.AddRange(GetAlunos(lIdsTurmas))
        End If

        If lIdsTurma.Any(Function(r) r.Value = AppItem.InovarProfissional) Then
            Dim lIdsTurmas As List(Of Integer) = (From r In lIdsTurma Where r.Value = AppItem.InovarProfissional Select r.Key).ToList
            Dim dT As New InovarProfissionalDAL.DAL.Turma(lIdsTurmas.First)
            anoLet = dT.AnoLectivo
            anoCurri = dT.Fk_Ano
            alunos.AddRange(GetAlunosPro(lIdsTurmas))
        End If

        ' Each student is prepared by these three passes, in this order, before any answers are
        ' loaded.
        alunos.ForEach(Sub(a) a.ManageAluno())
        alunos.ForEach(Sub(a) a.ManageEducandoAsNumber())
        alunos.ForEach(Sub(a) a.ManageEncarregado())

        ' The loader gets five connection strings, one per database it may need.
        Dim oLoader As New Loader(SQL.GetConnectionString(BdItem.Caraterizacao),
                              SQL.GetConnectionString(BdItem.Core),
                              SQL.GetConnectionString(BdItem.PAS),
                              SQL.GetConnectionString(BdItem.InovarMais),
                              SQL.GetConnectionString(BdItem.LegacyProj4))

        Dim resps As List(Of CaraterizacaoAluno) = New List(Of CaraterizacaoAluno)

        ' Answers are fetched separately per teaching type, each with the ids of only the matching
        ' students, the same school year and the same questionnaire id; both results are appended
        ' to resps.
        If alunos.Any(Function(a) a.TipoEnsino = TipoDeEnsino.Regular) Then
            resps.AddRange(oLoader.GetCaracterizacaoTurma(alunos.FindAll(Function(a) a.TipoEnsino = TipoDeEnsino.Regular).Select(Function(a) a.PK_IdentAluno), anoLet, TipoDeEnsino.Regular, idQuestionario))
        End If
        If alunos.Any(Function(a) a.TipoEnsino = TipoDeEnsino.Profissional) Then
            resps.AddRange(oLoader.GetCaracterizacaoTurma(alunos.FindAll(Function(a) a.TipoEnsino = TipoDeEnsino.Profissional).Select(Function(a) a.PK_IdentAluno), anoLet, TipoDeEnsino.Profissional, idQuestionario))
        End If

        ' Takes the question list of the configuration whose Id equals idQuestionario for that
        ' school year, sorted by Ordem and then by PerguntaId, so charts are built in display
        ' order.
        Dim pergs = (New Caracterizacao.Config.ConfigService(anoLet)).GetConfig.FirstOrDefault(Function(r) r.Id = idQuestionario).Perguntas.OrderBy(Function(p) p.Ordem).ThenBy(Function(p) p.PerguntaId).ToList

        For Each pergunta As Pergunta In pergs
            If Not pergunta.Ativo Then
                Continue For
            End If

            ' The question's property name is the key under which its answers are stored in each
            ' response.
            Dim pergUtilizador As String = pergunta.Propriadade

            ' Flattens all responses into one value per stored answer under that key; a student
            ' whose response lacks the key adds nothing.
            Dim UserAnswer As List(Of String) = (From r In resps From kp In r.Respostas Where kp.Key = pergUtilizador Select kp.Value).ToList

            If pergunta.CreatedByUser Then

                Dim usarPie As Boolean = False

                ' Checkbox multi-selection always uses a pie chart, whatever the number of
                ' answers.
                If pergunta.TipoResposta = TiposResposta.MultiSelecao_MarcarCaixa Then
                    usarPie = True
                End If

                ' Combo answers use a pie chart only when there are more than 10 values.
                If (pergunta.TipoResposta = TiposResposta.MultiSelecao_DropDown OrElse pergunta.TipoResposta = TiposResposta.SelecaoSimples) AndAlso UserAnswer.Count > 10 Then
                    usarPie = True
                End If

                ' For relation questions, adds one ["key", "value"] entry for each answer that
                ' equals an interval key. For example, key "1" with value "Sim" answered three
                ' times gives three identical entries. Answers that match no key are dropped.
                If pergunta.TipoResposta = TiposResposta.SelecaoRelacao Then
                    Dim LinhasVals As New List(Of String)

                    For Each kp As KeyValuePair(Of String, String) In pergunta.Intervalo
                        Dim countanswers = (From r In UserAnswer Where r = kp.Key).Count

                        Dim count = 1
                        While (count <= countanswers)
                            LinhasVals.Add("[""" + kp.Key + """, """ + kp.Value + """]")
                            count += 1
                        End While
                    Next

                    ' Pads with empty strings up to one entry per student; for example, 20
                    ' students and 14 entries add 6 blanks. With more entries than students, the
                    ' loop range is empty and nothing is added.
                    If LinhasVals.Count <> alunos.Count Then
                        For count = 1 To (alunos.Count - LinhasVals.Count)
                            LinhasVals.Add("")
                        Next
                    End If

                    ' The last argument marks these entries as relation pairs instead of raw
                    ' answers.
                    GraficoGenerico(LinhasVals, pergunta.Legenda, usarPie, True)
                    Continue For
                End If

                ' Any other user-created answer type is charted from the raw answers.
                GraficoGenerico(UserAnswer, pergunta.Legenda, usarPie, False)
                Continue For
            End If

            ' Built-in questions are identified by their property name, and the chart title is
            ' fixed per case; a name matching no case produces no chart.
            Select Case pergunta.Propriadade
                Case "Saúde"
                    ' Health and medication call the overload that takes a second list, read from
                    ' a separate answer key.
                    Dim LinhasVals As List(Of String) = (From r In resps From kp In r.Respostas Where kp.Key = "SaudeProblemas" Select kp.Value).ToList
                    GraficoGenerico(UserAnswer, LinhasVals, "Tens problemas de saúde?", True)
                Case "Medicação"
                    Dim LinhasVals As List(Of String) = (From r In resps From kp In r.Respostas Where kp.Key = "SaudeMedicacao" Select kp.Value).ToList
                    GraficoGenerico(UserAnswer, LinhasVals, "Tomas alguma medicação habitualmente?", True)
                Case "Agregado"
                    ' In these cases the third argument is True, while from Horas de descanso
                    ' onward it is False.
                    GraficoGenerico(UserAnswer, "Com quem vives habitualmente?", True, False)
                Case "Aprendizagem"
                    GraficoGenerico(UserAnswer, "Em que situação aprendes melhor?", True, False)
                Case "Disciplina favorita"
                    GraficoGenerico(UserAnswer, "Qual a tua disciplina favorita?", True, False)
                Case "Disciplina difícil"
                    GraficoGenerico(UserAnswer, "Qual a disciplina de que menos gostas?", True, False)
                Case "Insucesso"
                    GraficoGenerico(UserAnswer, "O que contribui mais para o insucesso escolar dos alunos?", True, False)
                Case "Gosto pelo estudo"
                    GraficoGenerico(UserAnswer, "Gostas de estudar?", True, False)
                Case "Tempos livres"
                    GraficoGenerico(UserAnswer, "O que costumas fazer nos tempos livres?", True, False)
                Case "Local de estudo"
                    GraficoGenerico(UserAnswer, "Onde costumas estudar?", True, False)
                Case "Apoio no estudo"
                    GraficoGenerico(UserAnswer, "Tens ajuda no estudo?", True, False)
                Case "Profissão"
                    GraficoGenerico(UserAnswer, "Que profissão gostarias de ter?", True, False)
                Case "Horas de descanso"
                    GraficoGenerico(UserAnswer, "Quantas horas costumas dormir por dia?", False, False)
                Case "Pequeno-almoço"
                    GraficoGenerico(UserAnswer, "Onde costumas tomar o pequeno-almoço?", False, False)
                Case "Diálogo sobre escola"
                    GraficoGenerico(UserAnswer, "Em casa, falas sobre escola/estudo?", False, False)
                Case "Autoavaliação"
                    GraficoGenerico(UserAnswer, "Consideras-te um aluno...", False, False)
                Case "Expetativa"
                    GraficoGenerico(UserAnswer, "Até quando pensas estudar?", False, False)
                Case "Hábitos de estudo"
                    GraficoGenerico(UserAnswer, "Quando estudas?", False, False)
                Case "Nº de negativas no ano anterior"
                    ' Only this case and the retentions case below are given the school year, and
                    ' only the retentions case gets the curricular year.
                    Aluno_Num_de_negativas_no_ano_anterior(anoLet, "Nº de negativas no ano anterior")
                Case "Retenções no ano de escolaridade atual"
                    Aluno_Retencoes_no_ano_de_escolaridade_atual(anoCurri, anoLet, "Retenções no ano de escolaridade atual")
                Case "Nº de retenções"
                    Aluno_Num_de_retencoes("Nº de retenções")
                Case "Ano de escolaridade das retenções"
                    Aluno_Ano_de_escolaridade_das_retencoes("Ano de escolaridade das retenções")

                Case "Sexo"
                    ' The property is Sexo, but the chart title is Género.
                    Aluno_Genero("Género")
                Case "Nacionalidade"
                    Aluno_Nacionalidade("Nacionalidade")
                Case "Idade 15 Set"
                    Aluno_Idade("Idade a 15 de setembro", anoLet)
                Case "Escalão ASE"
                    Aluno_ASE("ASE")
                Case "Ensino articulado"
                    Aluno_Ensino_articulado("Ensino articulado")
                Case "NEE"
                    Aluno_NEE("Com necessidades educativas específicas")
                Case "Portugues lingua não materna"
                    Dim LinhasVals As List(Of String) = (From r In resps From kp In r.Respostas Where kp.Key = "AlunoPortugues" Select kp.Value).ToList
                    Aluno_PLNM(LinhasVals, "Português é a língua materna?")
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
                ' The property named just Idade is charted as the mother's age.
                Case "Idade"
                    Mae_Idade("Idade atual da mãe")

                Case "Parentesco do Encarregado de Educação"
                    ' This case adds two charts: the guardian's relationship and the guardian's
                    ' age.
                    EE_Parentesco("Encarregado de educação")
                    EE_Idade("Idade atual EE")
                Case "Nacionalidade Encarregado de Educação"
                    EE_Nacionalidade("Nacionalidade do EE")
                Case "Form. Académica do Encarregado de Educação"
                    EE_Form_Academica("Formação académica do EE")
                Case "Sit. Emprego do Encarregado de Educação"
                    EE_Sit_Emprego("Situação profissional do EE")

            End Select
        Next

        ' Runs once, after every active question has been processed.
        ManageOutros()
    End Sub
End Class
