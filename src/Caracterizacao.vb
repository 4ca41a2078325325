Imports System.Runtime.CompilerServices
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions.Data

Namespace Global.Caracterizacao.Helpers

    Public Enum TipoDeEnsino
        Regular
        Profissional
    End Enum

    ''' <summary>
    ''' How a user-created question is answered. A checkbox answer is a JSON list of the options
    ''' chosen; a SelecaoRelacao answer is a key of the question's Intervalo.
    ''' </summary>
    Public Enum TiposResposta
        MultiSelecao_MarcarCaixa
        MultiSelecao_DropDown
        SelecaoSimples
        SelecaoRelacao
    End Enum

    Public Module Utils

        ''' <summary>
        ''' Whether the text is a JSON list, such as ["A", "B"].
        ''' </summary>
        <Extension()>
        Public Function EJson(texto As String) As Boolean
            If texto Is Nothing Then Return False
            Dim t = texto.Trim()
            Return t.StartsWith("[") AndAlso t.EndsWith("]")
        End Function

    End Module

End Namespace

Namespace Global.Caracterizacao.Config

    Public Class Questionario
        Public Property Id As String
        Public Property Perguntas As New List(Of Pergunta)
    End Class

    Public Class Pergunta
        Public Property PerguntaId As Integer
        Public Property Ordem As Integer
        Public Property Ativo As Boolean
        ''' <summary>
        ''' The key under which the students' answers to this question are stored.
        ''' </summary>
        Public Property Propriadade As String
        Public Property Legenda As String
        Public Property CreatedByUser As Boolean
        Public Property TipoResposta As Helpers.TiposResposta
        ''' <summary>
        ''' For a SelecaoRelacao question: each answer key and the label it stands for, in order.
        ''' </summary>
        Public Property Intervalo As New Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' The characterization questionnaires configured for one school year.
    ''' </summary>
    Public Class ConfigService
        Private ReadOnly ano As Integer

        Public Sub New(ano As Integer)
            Me.ano = ano
        End Sub

        Public Function GetConfig() As List(Of Questionario)
            Dim perguntas = Q(BdItem.Caraterizacao, "select q.Id, p.* from Questionario q left join Pergunta p on p.FK_Questionario = q.Id where q.AnoLectivo = @p0", ano)
            Return perguntas.Rows.Cast(Of DataRow)().GroupBy(Function(r) CStr(r("id"))).Select(
                Function(g) New Questionario With {
                    .Id = g.Key,
                    .Perguntas = g.Where(Function(r) Not r.IsNull("perguntaid")).Select(Function(r) New Pergunta With {
                        .PerguntaId = r("perguntaid"), .Ordem = r("ordem"), .Ativo = r("ativo"), .Propriadade = r("propriadade"),
                        .Legenda = r.Try(Of String)("legenda", Nothing), .CreatedByUser = r("createdbyuser"), .TipoResposta = r.Try("tiporesposta", 0),
                        .Intervalo = If(r.Try("intervalo", "{}").FromJson(Of Dictionary(Of String, String))(), New Dictionary(Of String, String))
                    }).ToList()
                }).ToList()
        End Function
    End Class

End Namespace

Namespace Global.Caracterizacao.Load

    ''' <summary>
    ''' One student's questionnaire answers, as key and value; a student can have several answers
    ''' under one key. A multi-choice answer is a JSON list of strings.
    ''' </summary>
    Public Class CaraterizacaoAluno
        Public Property Respostas As New List(Of KeyValuePair(Of String, String))
    End Class

    ''' <summary>
    ''' Reads the students' answers from the characterization database, the first connection.
    ''' </summary>
    Public Class Loader
        Private ReadOnly caraterizacao As String

        Public Sub New(caraterizacao As String, core As String, pas As String, inovarMais As String, legacyProj4 As String)
            Me.caraterizacao = caraterizacao
        End Sub

        ''' <summary>
        ''' One entry a student, in the order of ids, with the answers given that school year, in
        ''' that kind of school, to that questionnaire.
        ''' </summary>
        Public Function GetCaracterizacaoTurma(ids As IEnumerable(Of Integer), ano As Integer, tipo As Helpers.TipoDeEnsino, idQuestionario As String) As List(Of CaraterizacaoAluno)
            Dim respostas = Q(caraterizacao, "select FK_Aluno, Chave, Valor from RespostaAluno where FK_Aluno = any(@p0) and AnoLectivo = @p1 and TipoEnsino = @p2 and FK_Questionario = @p3 order by Id",
                              ids.ToArray(), ano, CInt(tipo), idQuestionario).Rows.Cast(Of DataRow)().ToLookup(Function(r) CInt(r("fk_aluno")))
            Return ids.Select(Function(id) New CaraterizacaoAluno With {
                .Respostas = respostas(id).Select(Function(r) New KeyValuePair(Of String, String)(r("chave"), r.Try("valor", ""))).ToList()
            }).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Final grades of the regular school, 1 to 5; below 3 is a failing grade.
    ''' </summary>
    Public Class NotasDoRegularLoader

        Private Shared Function Negativas(ids As IEnumerable(Of Integer), ano As Integer) As IEnumerable(Of DataRow)
            Return Q(BdItem.Inovar, "select n.FK_Aluno, n.Nota, d.NomeExtenso from A_NotaFinal n join C_Disciplina d on d.PK_Disciplina = n.FK_Disciplina where n.FK_Aluno = any(@p0) and n.AnoLectivo = @p1 order by d.NomeExtenso",
                     ids.ToArray(), ano).Rows.Cast(Of DataRow)()
        End Function

        ''' <summary>
        ''' Student -> number of failing grades, for the students with grades that year.
        ''' </summary>
        Public Shared Function GetNegativas(ids As IEnumerable(Of Integer), ano As Integer) As Dictionary(Of Integer, Integer)
            Return Negativas(ids, ano).GroupBy(Function(r) CInt(r("fk_aluno"))).ToDictionary(Function(g) g.Key, Function(g) g.Count(Function(r) CInt(r("nota")) < 3))
        End Function

        ''' <summary>
        ''' Student -> the subjects failed that year, for the students who failed any.
        ''' </summary>
        Public Shared Function DaDisciplinasComNegativas(ids As IEnumerable(Of Integer), ano As Integer) As Dictionary(Of Integer, List(Of String))
            Return Negativas(ids, ano).Where(Function(r) CInt(r("nota")) < 3).GroupBy(Function(r) CInt(r("fk_aluno"))).ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(r) CStr(r("nomeextenso"))).ToList())
        End Function

    End Class

    ''' <summary>
    ''' The school path of regular students: the grade level of each school year, from the
    ''' enrolments and from the recorded path. A level seen twice is a retention.
    ''' </summary>
    Public Class RetencoesRegularLoader

        Private Shared Function Percurso(ids As IEnumerable(Of Integer)) As IEnumerable(Of DataRow)
            Return Q(BdItem.Inovar, "select FK_Aluno, FK_Nivel, AnoLectivo from M_Matricula join M_Turma on PK_Turma = FK_Turma where FK_Aluno = any(@p0) and FK_SituacaoDaMatricula <> 7 " &
                     "union select FK_Aluno, FK_AnoEscolar, AnoLectivo from dbo.D_PercursoEscolarAluno where FK_Aluno = any(@p0) order by AnoLectivo",
                     ids.ToArray()).Rows.Cast(Of DataRow)()
        End Function

        ''' <summary>
        ''' Student -> number of repeated years, for the students with a school path.
        ''' </summary>
        Public Shared Function HashHistoricoGlobal(ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, Integer)
            Return Percurso(ids).GroupBy(Function(r) CInt(r("fk_aluno"))).ToDictionary(Function(g) g.Key, Function(g) g.Count() - g.Select(Function(r) CInt(r("fk_nivel"))).Distinct().Count())
        End Function

        ''' <summary>
        ''' Student -> the grade levels of the school path up to that school year, in year order.
        ''' </summary>
        Public Shared Function HashHistoricoAno(ids As IEnumerable(Of Integer), ano As Integer) As Dictionary(Of Integer, List(Of Integer))
            Return Percurso(ids).Where(Function(r) CInt(r("anolectivo")) <= ano).GroupBy(Function(r) CInt(r("fk_aluno"))).ToDictionary(Function(g) g.Key, Function(g) g.Select(Function(r) CInt(r("fk_nivel"))).ToList())
        End Function

    End Class

End Namespace
