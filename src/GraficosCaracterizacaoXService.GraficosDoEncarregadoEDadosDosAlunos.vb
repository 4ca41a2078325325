' Builds the guardian charts (academic training, employment situation and age bands) and the
' student lookups used by the GraficosCaracterizacaoXService charts. Each chart method reads the
' shared alunos list and fills a GraficoETabela with matching chart items and table rows, then
' stores it in dGraficos under its GraphType. GetAlunos and GetAlunosPro load students from the
' regular and the vocational database and tag each one with its App. The PLNM and retention
' helpers use that tag to send each student's query to the matching database. Every percentage is
' taken over the full alunos count.
Imports System.Linq
Imports InovarDal.DALMISI
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Math
Imports InovarMais.Core.Shared
Imports System.Text.RegularExpressions
Imports ServiceStack.Text
Imports ServiceStack.Common
Imports ServiceStack.Common.Extensions
Imports SubSonic
Imports InovarMais.Core.Extensions.Objects
Imports Ionic.Zip
Imports PlanosDeTurmaCommon
Imports System.Web
Imports System.Data
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Services
Imports Caracterizacao.Dimensao
Imports Caracterizacao.ViewLogic
Imports Caracterizacao.Load
Imports Caracterizacao.Config


Partial Public Class GraficosCaracterizacaoXService

#Region "PG inovar Midia"

    '------------------------------------------------------
    '--------- B – Enc. Educação ------------------------
    '------------------------------------------------------
    Private Sub EE_Form_Academica(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        ' The IDs are made distinct so the IN filter loads each designation once; the dictionary
        ' maps each ID to the text used for both the chart slice and the table row.
        Dim lIDsform As IEnumerable(Of Integer) = alunos.Select(Function(x) x.FK_FormacaoProfissional).Distinct


        Dim dDsFa = New FormacaoAcademica_MisiCollection().Where(FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, Comparison.In, lIDsform).Load().ToDictionary(Function(x) x.Pk_FormacaoAcademicaMISI, Function(x) x.Designacao)


        ' Produces one slice and one table row per distinct guardian value, in the order each
        ' value first appears in alunos.
        For Each grupo In alunos.GroupBy(Function(x) x.FK_FormacaoProfissional)
            Dim idFormacao As Integer
            idFormacao = grupo.Key

            Dim numAl As Integer
            numAl = grupo.Count

            ' VB's / yields a Double, so 3 of 8 students gives 3 * 100 / 8 = 37.5. The loop only
            ' runs when alunos has items, so the divisor is never zero here.
            Dim perc As Double = Math.Round(numAl * 100 / alunos.Count, 1)
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = dDsFa.Try(idFormacao), .SerieName = dDsFa.Try(idFormacao), .Value = numAl})
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = dDsFa.Try(idFormacao), .Valor = numAl, .Percentagem = perc})

        Next


        ' The GraphType key becomes the String "40" and replaces any chart already stored in that
        ' slot.
        dGraficos(GraphType.EE_Form_Academica) = gt
    End Sub
    '------------------------------------------------------
    '--------- B – Enc. Educação ------------------------
    '------------------------------------------------------
    Private Sub EE_Sit_Emprego(ByVal titulo As String)
        Dim gt As New GraficoETabela
        gt.Circular = True
        gt.Titulo = titulo

        ' This follows the same scheme as EE_Form_Academica, grouped by the guardian's employment
        ' situation; designations are loaded only for IDs present among the students.
        Dim lIDs As IEnumerable(Of Integer) = alunos.Select(Function(x) x.FK_SituacaoEmprego).Distinct


        Dim dDsEm = New SituacaoEmprego_MisiCollection().Where(SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, Comparison.In, lIDs).Load().ToDictionary(Function(x) x.Pk_SituacaoEmpregoMISI, Function(x) x.Designacao)


        For Each grupo In alunos.GroupBy(Function(x) x.FK_SituacaoEmprego)
            Dim idsitemprego As Integer
            idsitemprego = grupo.Key

            Dim numAl As Integer
            numAl = grupo.Count

            Dim perc As Double = Math.Round(numAl * 100 / alunos.Count, 1)
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = dDsEm.Try(idsitemprego), .SerieName = dDsEm.Try(idsitemprego), .Value = numAl})
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = dDsEm.Try(idsitemprego), .Valor = numAl, .Percentagem = perc})

        Next


        dGraficos(GraphType.EE_Sit_Emprego) = gt
    End Sub
    '---------------------------------------------------
    '-------------- C – Idade ---------------------
    '---------------------------------------------------
    Private Sub EE_Idade(ByVal titulo As String)

        Dim gt As New GraficoETabela
        gt.Titulo = titulo
        Dim filtroAlunos = alunos.FindAll(Function(x) x.DataNascimento <> Date.MinValue)
        ' The guardian's age today, from the guardian's birth date. Students without a guardian's
        ' birth date are left out of the bands.
        Dim lIdades As IEnumerable(Of Integer) = filtroAlunos.Select(Function(x) CalculaIdade(x.DataNascimento, DateTime.Now))
        ' lIdades is a lazy query, re-run by each Min, Max and Count below. With no dated guardian
        ' the method returns before storing, so this call leaves the EE_Idade slot of dGraficos
        ' untouched.
        If Not lIdades.Any Then Exit Sub

        Dim minX As Integer = lIdades.Min

        ' maxX is one past the oldest age, so the half-open bands [k, next[ still include the
        ' oldest guardian.
        Dim maxX As Integer = lIdades.Max + 1
        ' This aims for about ten bands. For ages 34 to 58, maxX is 59 and (59 - 34) / 10 = 2.5,
        ' which rounds up to a step of 3.
        Dim step1 As Double = Math.Ceiling((maxX - minX) / 10)

        ' A minimum step of 2 keeps a narrow range from being split into one-year bands.
        If step1 < 2 Then step1 = 2

        Dim dIntervalos As New Dictionary(Of Integer, Integer)
        Dim k As Integer = minX
        ' There are at most ten bands, and since step1 is at least a tenth of the range, ten steps
        ' from minX always reach maxX. In the 34 to 58 example the bands are [34, 37[ up to [55,
        ' 58[, plus a last one cut short to [58, 59[.
        For i = 1 To 10
            Dim x As Double = (k + step1)
            If x > maxX Then
                ' When the previous band ended exactly on maxX nothing is left to cover; k no
                ' longer changes, so every remaining iteration skips as well. Ages 40 to 41 give
                ' step 2 and the single band [40, 42[.
                If maxX = k Then Continue For
                dIntervalos(k) = maxX
                Exit For
            End If
            ' The Double x goes into an Integer value; step1 comes from Math.Ceiling, so it is
            ' already a whole number.
            dIntervalos(k) = x
            k += step1
        Next

        For Each v As KeyValuePair(Of Integer, Integer) In dIntervalos
            Dim count As Integer = lIdades.Count(Function(j) j >= v.Key And j < v.Value)
            Dim ss As String = "[" & v.Key & ", " & v.Value & "["

            ' This divides by all students, including those left out for lack of a birth date, so
            ' the band percentages can add up to less than 100.
            Dim perc As Double = Math.Round(count * 100 / alunos.Count, 1)
            gt.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = ss, .Valor = count, .Percentagem = perc})
            gt.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = ss, .SerieName = ss, .Value = count})
        Next
        dGraficos(GraphType.EE_Idade) = gt
    End Sub
#End Region

#Region "Dados dos alunos"
    ''' <summary>
    ''' Returns the students enrolled in the discipline named 'Português Língua Não Materna' among
    ''' the loaded enrolments, excluding enrolment situation 5. Each database is asked only about
    ''' the PK_Matricula values tagged with its own App.
    ''' </summary>
    Private Function GetAlunosMatriculadosAPLNM() As List(Of Integer)

        Dim dt As DataTable
        Dim lAlunosPLNM As New List(Of Integer)

        '-- alunos LO com aplnm

        Dim tem As Boolean = alunos.Any(Function(x) x.App = AppItem.Inovar)

        ' The guard keeps the IN list from being empty when no regular student is loaded.
        If tem Then

            dt = SQL.Q(BdItem.Inovar, "select          FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula       inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno       inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular      inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular       inner join  M_Turma on M_Matricula.FK_Turma = PK_Turma      inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina  where NomeExtenso like 'Português Língua Não Materna' and FK_SituacaoDaMatricula <> 5  and PK_Matricula in (" & String.Join(", ", alunos.FindAll(Function(x) x.App = AppItem.Inovar).Select(Function(x) x.PK_Matricula)) & ") ")

            ' Kept, so the vocational students are added to the regular ones below.
            lAlunosPLNM.AddRange(dt.Distinct("FK_Aluno"))

        End If

        '-- alunos PRO com aplnm

        tem = alunos.Any(Function(x) x.App = AppItem.InovarProfissional)

        If tem Then

            ' In the vocational schema the class is reached through M_OfertaCurricular, the join
            ' passes through C_DistribuicaoCurricular, and the situation column is
            ' FK_SituacaoMatricula.
            dt = SQL.Q(BdItem.InovarProfissional, "select          FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula       inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno       inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular      inner join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular     inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular       inner join  M_Turma on M_OfertaCurricular.FK_Turma = PK_Turma      inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina  where NomeExtenso like 'Português Língua Não Materna' and FK_SituacaoMatricula <> 5  and PK_Matricula in (" & String.Join(", ", alunos.FindAll(Function(x) x.App = AppItem.InovarProfissional).Select(Function(x) x.PK_Matricula)) & ") ")

            ' The two result sets are appended one after the other, and nothing removes a value
            ' returned by both databases.
            lAlunosPLNM.AddRange(dt.Distinct("FK_Aluno"))

        End If

        '-- sem alunos

        Return lAlunosPLNM


    End Function

    Private Function GetRetencoes() As Dictionary(Of Integer, Integer)
        ' Only regular students are passed to the loader.
        Return RetencoesRegularLoader.HashHistoricoGlobal(alunos.FindAll(Function(x) x.App = AppItem.Inovar).Select(Function(x) x.PK_IdentAluno))
    End Function

    Private Function GetAnosRetencoes() As Dictionary(Of Integer, List(Of Integer))
        ' With no regular student the IN lists below would be empty, so every student gets an
        ' empty list at once.
        If Not alunos.Any(Function(x) x.App = AppItem.Inovar) Then Return alunos.Select(Function(x) x.PK_IdentAluno).Distinct.ToDictionary(Function(id) id, Function(id) New List(Of Integer))
        ' This merges regular enrolments (situation other than 7) with the identity database's
        ' school history, both restricted to levels above 4. UNION drops rows repeated across the
        ' two sources, so the same student, level and year counts once. A level kept by HAVING
        ' count > 1 was attended in more than one school year. For example, student 12 at level 7
        ' in two different AnoLectivo values yields one row, so retorno(12) becomes [7]. Total is
        ' not read below.
        Dim dtHist As DataTable = SQL.Q(BdItem.Inovar, "select " & _
                                     "     count(FK_Nivel) - 1 Total ," & _
                                     "      FK_Aluno ," & _
                                     "      fk_nivel  " & _
                                     " from  ((select  " & _
                                     "     FK_Aluno ," & _
                                     "      fk_nivel  , " & _
                                     "	AnoLectivo   " & _
                                     "    from M_Matricula  join M_Turma on pk_turma = fk_turma " & _
                                     " where FK_Aluno in (" & String.Join(", ", alunos.FindAll(Function(x) x.App = AppItem.Inovar).Select(Function(x) x.PK_IdentAluno)) & ") and FK_SituacaoDaMatricula <> 7 and fk_nivel > 4 " & _
                                     " union" & _
                                     " SELECT     " & _
                                     " Pk_IdentAluno as FK_Aluno," & _
                                     "     FK_AnoEscolar as FK_Nivel," & _
                                     " 	AnoLectivo  " & _
                                     " 	" & _
                                     "	FROM " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_PercursoEscolarAluno	" & _
                                     " 	" & _
                                     "	join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno" & _
                                     " on Pk_IdentAluno = FK_Aluno" & _
                                     " where FK_Aluno in (" & String.Join(", ", alunos.FindAll(Function(x) x.App = AppItem.Inovar).Select(Function(x) x.PK_IdentAluno)) & ") and FK_AnoEscolar > 4   " & _
                                     ")) as mergedtable group by FK_Aluno ,fk_nivel  having count(FK_Nivel)  > 1 order by FK_Aluno")

        Dim retorno As New Dictionary(Of Integer, List(Of Integer))

        ' Every student in alunos gets a key, including vocational ones. Their list stays empty
        ' because the query covered only regular students. A repeated PK_IdentAluno simply
        ' overwrites its entry with the same list.
        For Each aluno In alunos

            ' DataTable.Select filters the rows already fetched in memory, with one scan per
            ' student.
            Dim r() As DataRow = dtHist.Select("FK_Aluno = " & aluno.PK_IdentAluno)
            Dim lIdsNiveis As New List(Of Integer)

            For Each drAnoClasse As DataRow In r
                lIdsNiveis.Add(drAnoClasse.Try("fk_nivel", 0))
            Next
            retorno(aluno.PK_IdentAluno) = lIdsNiveis
        Next
        Return retorno

    End Function

    ''' <summary>
    ''' Uses the same split as GetRetencoes: only regular students are passed, together with the
    ''' school year, to the loader.
    ''' </summary>
    Private Function GetRetencaoNoAno(anoLetivo As Integer) As Dictionary(Of Integer, List(Of Integer))
        Return RetencoesRegularLoader.HashHistoricoAno(alunos.FindAll(Function(x) x.App = AppItem.Inovar).Select(Function(x) x.PK_IdentAluno), anoLetivo)
    End Function

    ''' <summary>
    ''' Loads the students of the given classes from the regular database with enrolment situations
    ''' 1, 6 and 8, joined with their identity record. The left join keeps students without a
    ''' guardian, whose guardian columns come back empty.
    ''' </summary>
    Private Function GetAlunos(lIdsTurma As List(Of Integer)) As List(Of Aluno)
        Dim dt As DataTable = SQL.Q(BdItem.Inovar, "select PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, " & _
                                    "AlunoComEnsinoArticulado, TemComputador, TemInternet, AlunoComNEE, ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, " & _
                                    "DataNascimento_Pai, ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae, " & _
                                    "ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, ee.FK_SituacaoEmprego, ee.DataNascimento from M_Matricula " & _
                                    "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " & _
                                    "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EncarregadoEducacao ee on FK_EncarregadoEducacao = ee.PK_EncarregadoEducacao " & _
                                    "where FK_Turma in (" & lIdsTurma.ToCsv & ") and FK_SituacaoDaMatricula in (1, 6, 8)")


        Dim lAlunos As List(Of Aluno) = dt.ToTypedList(Of Aluno)()

        ' The App tag is what the other methods filter on to route each student's queries to its
        ' own database.
        lAlunos.ForEach(Sub(x) x.App = AppItem.Inovar)

        Return lAlunos
    End Function

    Private Function GetAlunosPro(lIdsTurma As List(Of Integer)) As List(Of Aluno)
        ' DISTINCT is needed because joining through curricular offers, shifts and enrolment lines
        ' repeats an enrolment once per line. Only situation 1 is kept, and the guardian table is
        ' read from the vocational database itself rather than the identity one.
        Dim dt As DataTable = SQL.Q(BdItem.InovarProfissional, "select distinct PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, " & _
  "TemComputador, TemInternet, AlunoComNEE,  ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, DataNascimento_Pai,   " & _
"ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae,   ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, " & _
"ee.FK_SituacaoEmprego, ee.DataNascimento  " & _
" from M_OfertaCurricular join M_OfertaTurno on PK_OfertaCurricular = FK_OfertaCurricular" & _
" join M_LinhaMatricula on PK_OfertaTurno = FK_OfertaTurno" & _
" join M_Matricula  on FK_Matricula = PK_Matricula" & _
" join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno  " & _
                                    " left join  D_EncarregadoEducacao ee on EncarregadoEducacao = ee.PK_EncarregadoEducacao  " & _
                                    " where FK_Turma in (" & lIdsTurma.ToCsv & ") and FK_SituacaoMatricula = 1")

        Dim lAlunos As List(Of Aluno) = dt.ToTypedList(Of Aluno)()

        lAlunos.ForEach(Sub(x) x.App = AppItem.InovarProfissional)

        Return lAlunos
    End Function

#End Region


    ''' <summary>
    ''' Returns the completed years between dn and outraData: the year difference, minus one when
    ''' outraData falls before the birthday in its year. For someone born on 15 March, on 14 March
    ''' of a later year the months match but 14 &lt; 15, so one is subtracted; on 15 March nothing
    ''' is subtracted.
    ''' </summary>
    Public Shared Function CalculaIdade(ByVal dn As DateTime, ByVal outraData As DateTime) As Integer
        Dim r As Integer = outraData.Year - dn.Year


        If outraData.Month >= dn.Month AndAlso (outraData.Month <> dn.Month OrElse outraData.Day >= dn.Day) Then
        Else
            r -= 1
        End If

        Return r
    End Function


End Class
