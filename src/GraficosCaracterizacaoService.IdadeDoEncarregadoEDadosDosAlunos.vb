' Builds the class-characterisation data: it loads a class's students from the regular or
' vocational database, copies their raw columns into the properties the charts read, and works out
' retentions, Portuguese-as-a-non-native-language enrolments and ages. The class's shared `alunos`
' list is filled first. Every later query and chart in this file reads from it. EE_Idade groups
' the guardians' ages into at most ten half-open ranges. It stores the counts and percentages as
' one table-and-chart entry in `dGraficos`.
Imports Caracterizacao.ViewLogic
Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.SQL
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions.Data

Partial Public Class GraficosCaracterizacaoService



    ''' <summary>
    ''' Builds a histogram of guardian ages from `EE_Idade`, which Apply_PLNM sets to 0 when the
    ''' birth date is unset. Those students therefore land in the lowest range.
    ''' </summary>
    Private Sub EE_Idade(ByVal titulo As String)

        Dim prop As New GraficoETabela
        prop.Titulo = titulo

        Dim idades = From aluno In alunos Select aluno.EE_Idade

        ' With no students, no chart is added at all.
        If Not idades.Any() Then Exit Sub

        Dim min As Integer = idades.Min()
        ' One is added so that max works as an exclusive upper bound and the oldest age still
        ' falls inside a range.
        Dim max As Integer = idades.Max() + 1

        ' The division is floating point, so the ceiling gives a whole step that lets ten ranges
        ' span min..max. Example: ages 30 to 52 give max 53, 23/10 = 2.3, a step of 3, and ranges
        ' [30,33[ … [48,51[ then a final [51,53[.
        Dim increment As Double = Math.Ceiling((max - min) / 10)

        ' A step of at least 2 keeps narrow spreads from producing one-year ranges. Ages all equal
        ' to 40 give the single range [40,41[.
        If increment < 2 Then
            increment = 2
        End If

        Dim dictionary As New Dictionary(Of Integer, Integer)

        Dim startR As Integer = min
        For x = 1 To 10

            Dim endR = startR + increment

            ' The last range is cut short at max. If a previous range already ended exactly at
            ' max, startR equals max and no empty range is added.
            If endR > max Then
                If max <> startR Then
                    dictionary(startR) = max
                End If
                Exit For
            End If

            dictionary(startR) = endR
            startR = startR + increment
        Next

        For Each fieldName In dictionary
            ' Each range is half-open, so an age on a boundary is counted only in the higher
            ' range, matching the "[a, b[" label.
            Dim count = idades.Count(Function(i) (i >= fieldName.Key) And (i < fieldName.Value))

            Dim newName = "[" & fieldName.Key & ", " & fieldName.Value & "["

            ' The percentage is taken over all students and rounded to one decimal place.
            Dim perc = Math.Round(((count * 100) / alunos.Count), 1)

            prop.DSTabela.Add(New GraficoETabela.ItemTabela() _
                                     With {.Designacao = newName,
                                           .Valor = count,
                                           .Percentagem = perc})

            prop.DSGrafico.Add(New GraficoETabela.ItemGrafico() _
                                     With {.FieldName = newName,
                                           .SerieName = newName,
                                           .Value = count})
        Next

        ' Both the table and the chart go under the key "*".
        dGraficos.Add("*", prop)
    End Sub


    ''' <summary>
    ''' Lists the students taking Portuguese as a non-native language. Any other application gets an
    ''' empty list. The students' enrolment ids go straight into the IN list, so the list of
    ''' students must not be empty.
    ''' </summary>
    Private Function GetAlunosMatriculadosAPLNM() As List(Of Integer)

        ' The two application variants reach the discipline through different join paths.
        ' Enrolments with situation 5 are excluded in both.
        If myApp = AppItem.Inovar Then
            Dim query As String = "select Distinct FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula " &
                                  "      inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                                  "      inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular " &
                                  "     inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular " &
                                  "      inner join  M_Turma on M_Matricula.FK_Turma = PK_Turma " &
                                  "     inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina " &
                                  " where NomeExtenso like 'Português Língua Não Materna%'" &
                                  " and FK_SituacaoMatricula <> 5 " &
                                  " and PK_Matricula in (" & String.Join(", ", alunos.Select(Function(x) x.PK_Matricula)) &
                                  ") "
            Dim tAPLNM As DataTable = Q(BdItem.Inovar, query)

            Return tAPLNM.ColumnAsList("FK_Aluno")

        ElseIf myApp = AppItem.InovarProfissional Then
            ' The vocational path adds C_DistribuicaoCurricular, and it takes the class from the
            ' curricular offer rather than from the enrolment.
            Dim query As String = "select Distinct FK_Aluno from M_Matricula inner join M_LinhaMatricula on PK_Matricula = FK_Matricula " &
                                  "      inner join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                                  "      inner join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular " &
                                  "     inner join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular " &
                                  "    inner join C_MatrizCurricular on FK_MatrizCurricular = PK_MatrizCurricular " &
                                  "      inner join  M_Turma on M_OfertaCurricular.FK_Turma = PK_Turma " &
                                  "     inner join  C_Disciplina on C_MatrizCurricular.FK_Disciplina = PK_Disciplina " &
                                  " where NomeExtenso like 'Português Língua Não Materna%'" &
                                  " and FK_SituacaoMatricula <> 5 " &
                                  " and PK_Matricula in (" & String.Join(", ", alunos.Select(Function(x) x.PK_Matricula)) &
                                  ") "
            Dim tAPLNM As DataTable = Q(BdItem.InovarProfissional, query)

            Return tAPLNM.ColumnAsList("FK_Aluno")
        End If

        ' Any other application gets an empty list, and no query is run.
        Return New List(Of Integer)


    End Function


    Private Function GetRetencoes() As Dictionary(Of Integer, Integer)
        ' Passes the students' identity ids, not their enrolment ids, to the shared loader.
        Return Caracterizacao.Load.RetencoesRegularLoader.HashHistoricoGlobal(alunos.Select(Function(a) a.PK_IdentAluno))
    End Function

    Private Function GetAnosRetencoes() As Dictionary(Of Integer, List(Of Integer))
        ' Unions enrolments above level 4 (situation 7 excluded) with the prior school path from
        ' the identity database. It then keeps each student/level pair seen more than once. UNION
        ' drops rows that are identical in student, level and year. As a result, a level repeated
        ' in two distinct years gives count 2 and Total 1. Total is not read below.
        Dim tRets As DataTable = Q(BdItem.Inovar, "select      count(FK_Nivel) - 1 Total ,      FK_Aluno ,      fk_nivel   from  " &
                                         "((select       FK_Aluno ,      fk_nivel  , " & vbTab & "AnoLectivo   " &
                                         "    from M_Matricula  join M_Turma on pk_turma = fk_turma  where FK_Aluno in (" &
                                         String.Join(", ", alunos.Select(Function(x) x.PK_IdentAluno)) &
                                         ") and FK_SituacaoDaMatricula <> 7 and fk_nivel > 4 " &
                                         " union SELECT      Pk_IdentAluno as FK_Aluno,     FK_AnoEscolar as FK_Nivel, " & vbTab & "AnoLectivo   " & vbTab & vbTab & "FROM " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_PercursoEscolarAluno" & vbTab & " " & vbTab & vbTab &
                                         "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno on Pk_IdentAluno = FK_Aluno where FK_Aluno in (" &
                                         String.Join(", ", alunos.Select(Function(x) x.PK_IdentAluno)) & ") and FK_AnoEscolar > 4   " &
                                         ")) as mergedtable group by FK_Aluno ,fk_nivel  having count(FK_Nivel)  > 1 order by FK_Aluno")

        Dim hash As New Dictionary(Of Integer, List(Of Integer))

        ' Every student gets an entry, with an empty list when no level was repeated.
        For Each x As Aluno In alunos
            Dim rows() As DataRow = tRets.Select("FK_Aluno = " & x.PK_IdentAluno)

            Dim anosR As New List(Of Integer)

            For Each row In rows
                anosR.Add(row.Try("fk_nivel", 0))
            Next

            hash(x.PK_IdentAluno) = anosR
        Next

        Return hash
    End Function

    Private Function GetRetencaoNoAno(anoLetivo As Integer) As Dictionary(Of Integer, List(Of Integer))
        ' Same loader as GetRetencoes, restricted to the given school year.
        Return Caracterizacao.Load.RetencoesRegularLoader.HashHistoricoAno(alunos.Select(Function(a) a.PK_IdentAluno), anoLetivo)
    End Function

    Private Function GetAlunos(idTurma As Integer) As List(Of Aluno)
        ' Takes students of the class with enrolment situation 1, 6 or 8. The guardian is
        ' left-joined, so students without one still appear, with empty guardian columns.
        Return Q(BdItem.Inovar, "select PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, AlunoComEnsinoArticulado, TemComputador, TemInternet, AlunoComNEE, " &
                                "ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, DataNascimento_Pai, " &
                                "ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae, " &
                                "ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, ee.FK_SituacaoEmprego, ee.DataNascimento" &
                                " from M_Matricula join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EncarregadoEducacao ee on FK_EncarregadoEducacao = ee.PK_EncarregadoEducacao where FK_Turma = " & idTurma & " and FK_SituacaoDaMatricula in (1, 6, 8)").ToTypedList(Of Aluno)
    End Function

    ''' <summary>
    ''' The parents' values of the student, for the father's and mother's charts.
    ''' </summary>
    Private Function Apply_Retencoes_Pais(a As Aluno) As Aluno
        ' Field names don't match their meaning here. The father's nationality, education and
        ' employment go into properties whose names mention neither father nor mother.
        a.Fk_PaisEncDeclMISI = a.ID_Nacionalidade_Pai
        a.Fk_FormAcadPaiMISI = a.Codigo_Nivel_Pai
        a.Fk_SituaPaiEmprMISI = a.ID_SituacaoEmp_Pai
        a.Idade_IdaPai = IdadeAtual(a.DataNascimento_Pai)
        a.Id_NacionalidadeMae = a.ID_Nacionalidade_Mae
        a.Id_FormacaoMae = a.Codigo_Nivel_Mae
        a.Id_SituacaoEmpregoMae = a.ID_SituacaoEmp_Mae
        ' The mother's age is stored in `Idade`, not in a mother-specific property.
        a.Idade = IdadeAtual(a.DataNascimento_Mae)
        Return a
    End Function

    ''' <summary>
    ''' The student's own values: social support tier, gender, nationality, needs, computer.
    ''' </summary>
    Private Function Apply_ASE(a As Aluno) As Aluno
        a.DesignacaoEscalao = a.EscalaoAse
        a.Genero = a.SEXO
        a.PK_Nacionalidade = a.ID_Nacionalidade
        a.EnsinoArticulado = a.AlunoComEnsinoArticulado
        a.NEE = a.AlunoComNEE
        a.Tens_computador_em_casa = a.TemComputador
        a.Tens_internet_em_casa = a.TemInternet
        Return a
    End Function

    ''' <summary>
    ''' The guardian's values, for the guardian's charts.
    ''' </summary>
    Private Function Apply_PLNM(a As Aluno) As Aluno
        a.Id_Parentesco = a.Tipo
        a.Id_NacionalidadeEE = a.FK_Nacionalidade
        a.Id_FormacaoEE = a.FK_FormacaoProfissional
        a.Id_SituacaoEmpregoEE = a.FK_SituacaoEmprego
        ' GetValueOrDefault turns an unset guardian birth date into age 0.
        a.EE_Idade = IdadeAtual(a.DataNascimento).GetValueOrDefault()
        Return a
    End Function

    ''' <summary>
    ''' The age today of someone born on dn; Nothing for an unset date.
    ''' </summary>
    Private Shared Function IdadeAtual(dn As Date) As Integer?
        ' Date.MinValue is treated as "no date", so it is not turned into an age of about two
        ' thousand years.
        If dn = Date.MinValue Then Return Nothing
        Return CalculaIdade(dn, Date.Today)
    End Function

    Private Function GetAlunosPro(idTurma As Integer) As List(Of Aluno)
        ' Reaches the class through the curricular offer and its shifts. DISTINCT stops a student
        ' enrolled in several shifts of the class from appearing more than once. Only situation 1
        ' is accepted. AlunoComEnsinoArticulado is not selected. The guardian table is read from
        ' the current database, not from the identity database.
        Return Q(BdItem.InovarProfissional, "select distinct PK_Matricula, NumeroProcesso, PK_IdentAluno, i.SEXO, ID_Nacionalidade, NASCIMENTO, EscalaoAse, " &
                                         "TemComputador, TemInternet, AlunoComNEE,  ID_Nacionalidade_Pai, Codigo_Nivel_Pai, ID_SituacaoEmp_Pai, DataNascimento_Pai,  " &
                                         " ID_Nacionalidade_Mae, Codigo_Nivel_Mae, ID_SituacaoEmp_Mae, DataNascimento_Mae,  " &
                                         " ee.Tipo, ee.FK_Nacionalidade, ee.FK_FormacaoProfissional, ee.FK_SituacaoEmprego, ee.DataNascimento " &
                                         "  from M_OfertaCurricular " &
                                         "join M_OfertaTurno on PK_OfertaCurricular = FK_OfertaCurricular join M_LinhaMatricula on PK_OfertaTurno = FK_OfertaTurno " &
                                         "join M_Matricula  on FK_Matricula = PK_Matricula " &
                                         "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno  " &
                                         " left join  D_EncarregadoEducacao ee on EncarregadoEducacao = ee.PK_EncarregadoEducacao  " &
                                         " where FK_Turma = " & idTurma & " and FK_SituacaoMatricula = 1").ToTypedList(Of Aluno)
    End Function


    Public Shared Function CalculaIdade(dn As Date, outraData As Date) As Integer
        ' Takes the year difference, then subtracts one if the birthday has not yet come in
        ' outraData's year. Someone born on 20 May is 13 on 19 May fourteen years later, and 14 on
        ' 20 May. A 29 February birth counts on 1 March in non-leap years.
        Dim idade As Integer = outraData.Year - dn.Year
        If (outraData.Month < dn.Month OrElse (outraData.Month = dn.Month AndAlso outraData.Day < dn.Day)) Then
            idade -= 1
        End If
        Return idade
    End Function


End Class
