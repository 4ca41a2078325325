' Builds chart-and-table datasets that summarize the shared `alunos` list by the mother's and the
' guardian's nationality, education, job situation and kinship, plus a histogram of the `Idade`
' values. Each method follows the same pattern: collect the distinct ids from `alunos`, load their
' designations in one `In` query, then group `alunos` by that id. For each group it adds one chart
' item and one table row. The finished `GraficoETabela` is stored in `dGraficos` under its own
' `GraphType`, replacing any earlier entry. The methods depend only on `alunos` being filled
' beforehand, not on each other, so they can run in any order.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports InovarMais.Core.Extensions.Collections
Imports System.Drawing

Partial Public Class GraficosCaracterizacaoService

#Region "Informação de estudante Mãe"

    ''' <summary>
    ''' Chart of mothers' nationalities. The `In` query is limited to the distinct ids, so only the
    ''' rows actually referenced are loaded.
    ''' </summary>
    Private Sub Mae_Nacionalidade(titulo As String)

        Dim ge As New GraficoETabela
        ge.Circular = True
        ge.Titulo = titulo

        Dim idNacionalidade = (From aluno In alunos
                               Select aluno.Id_NacionalidadeMae).Distinct()
        ' ToDictionary throws if two loaded rows share a key.
        Dim nacionalidades = New InovarDal.DALMISI.Nacionalidade_MisiCollection().Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, idNacionalidade).Load().ToDictionary(Function(x) x.Pk_NacionalidadeMISI, Function(x) x.Designacao)


        ' Each group keeps the order in which its id first appears in `alunos`. The chart items
        ' and table rows are added together, so the chart and the table list categories in the
        ' same order.
        For Each grupo In From aluno In alunos Group aluno By aluno.Id_NacionalidadeMae Into Group
            Dim key = grupo.Id_NacionalidadeMae
            Dim count = grupo.Group.Count()
            ' The `/` operator divides as floating point, so nothing is truncated. For example, 1
            ' of 3 students gives 33.333… and rounds to 33.3. An empty `alunos` produces no
            ' groups, so this division never runs with a zero count.
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ' An id with no loaded row passes `Nothing` as the fallback to `Try`, so the
            ' designation comes from that fallback rather than a lookup failure.
            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = nacionalidades.Try(key, Nothing),
                .SerieName = nacionalidades.Try(key, Nothing),
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = nacionalidades.Try(key, Nothing),
                .Valor = count,
                .Percentagem = percentagem
                })
        Next


        ' Assigning by index overwrites an earlier result for this chart instead of throwing.
        dGraficos(GraphType.Mae_Nacionalidade) = ge
    End Sub

    ''' <summary>
    ''' Same pattern as `Mae_Nacionalidade`, keyed on the mother's education id and using the
    ''' academic-education lookup table.
    ''' </summary>
    Private Sub Mae_Form_Academica(titulo As String)

        Dim ge As New GraficoETabela
        ge.Circular = True
        ge.Titulo = titulo

        Dim idFormAcademica = (From aluno In alunos
                               Select aluno.Id_FormacaoMae).Distinct()
        Dim formacoes = New InovarDal.DALMISI.FormacaoAcademica_MisiCollection().Where(InovarDal.DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, idFormAcademica).Load().ToDictionary(Function(x) x.Pk_FormacaoAcademicaMISI, Function(x) x.Designacao)

        For Each grupo In From aluno In alunos Group aluno By aluno.Id_FormacaoMae Into Group
            Dim key = grupo.Id_FormacaoMae
            Dim count = grupo.Group.Count()
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = formacoes.Try(key, Nothing),
                .SerieName = formacoes.Try(key, Nothing),
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = formacoes.Try(key, Nothing),
                .Valor = count,
                .Percentagem = percentagem
                })
        Next


        dGraficos(GraphType.Mae_Form_Academica) = ge
    End Sub

    ''' <summary>
    ''' Same pattern, keyed on the mother's employment-situation id. As in the other lookups, a
    ''' duplicate key among the loaded rows would make `ToDictionary` throw.
    ''' </summary>
    Private Sub Mae_Sit_Emprego(titulo As String)

        Dim ge As New GraficoETabela
        ge.Circular = True
        ge.Titulo = titulo

        Dim idSitEmprego = (From aluno In alunos
                            Select aluno.Id_SituacaoEmpregoMae).Distinct()
        Dim sitEmprego = New InovarDal.DALMISI.SituacaoEmprego_MisiCollection().Where(InovarDal.DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, idSitEmprego).Load().ToDictionary(Function(x) x.Pk_SituacaoEmpregoMISI, Function(x) x.Designacao)

        For Each grupo In From aluno In alunos Group aluno By aluno.Id_SituacaoEmpregoMae Into Group
            Dim key = grupo.Id_SituacaoEmpregoMae
            Dim count = grupo.Group.Count()
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = sitEmprego.Try(key, Nothing),
                .SerieName = sitEmprego.Try(key, Nothing),
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = sitEmprego.Try(key, Nothing),
                .Valor = count,
                .Percentagem = percentagem
                })
        Next


        dGraficos(GraphType.Mae_Sit_Emprego) = ge
    End Sub

#End Region

#Region "Dados Pessoais"

    ''' <summary>
    ''' Histogram of `Idade` in up to 10 half-open buckets. `Circular` is left unset here, unlike
    ''' the pie-style category charts.
    ''' </summary>
    Private Sub Mae_Idade(titulo As String)

        Dim ge As New GraficoETabela
        ge.Titulo = titulo


        ' Students without an age are excluded from the buckets. The percentages below still
        ' divide by all of `alunos`, so the buckets can total less than 100% when some ages are
        ' missing.
        Dim alunosComIdade As List(Of Aluno) = alunos.FindAll(Function(x) x.Idade.HasValue)

        ' This query is deferred, so `Any`, `Min`, `Max` and each bucket's `Count` re-enumerate
        ' `alunosComIdade`.
        Dim idadesVal = (From aluno In alunosComIdade Select CType(aluno.Idade, Integer))

        Dim min As Integer
        Dim max As Double
        Dim increment As Double
        Dim rangeList = New Dictionary(Of Integer, Integer)

        ' With no ages, the method returns before writing to `dGraficos`, so no entry is produced
        ' for `Mae_Idade`.
        If idadesVal.Any = False Then Return
        min = idadesVal.Min()
        ' Adding one makes `max` an exclusive upper bound, so the oldest age falls inside the last
        ' `[a, b[` bucket.
        max = idadesVal.Max() + 1
        ' The width is a tenth of the span, rounded up, so 10 buckets always reach `max`. For
        ' example, ages 10 to 14 give `min` 10, `max` 15 and a raw width of 1.
        increment = Math.Ceiling((max - min) / 10D)

        ' With a width of 2, ages 10 to 14 produce the buckets [10, 12[, [12, 14[ and a final
        ' truncated [14, 15[.
        If increment < 2 Then increment = 2

        Dim valor As Integer = min
        Dim nextV As Double
        ' `valor` and `increment` are whole numbers because `min` is an integer and `increment`
        ' comes from `Ceiling`. That keeps the implicit Double-to-Integer conversions into
        ' `rangeList` exact.
        For i = 1 To 10
            nextV = valor + increment
            ' A bucket that would overshoot is clipped to `max`, and the loop stops there.
            If nextV > max Then
                ' This case occurs when the previous bucket ended exactly at `max`; ages 10 to 13
                ' give [10, 12[ and [12, 14[, after which `valor` is 14. Since `valor` no longer
                ' changes, every remaining iteration also skips.
                If max = valor Then Continue For
                rangeList(valor) = max
                Exit For
            End If
            rangeList(valor) = nextV
            valor = valor + increment
        Next

        For Each range As KeyValuePair(Of Integer, Integer) In rangeList
            Dim start = range
            ' `start` copies the loop variable so the lambda compares against this bucket's
            ' bounds. The lower bound is inclusive and the upper bound exclusive, matching the
            ' label.
            Dim Cont = idadesVal.Count(Function(i) i >= start.Key AndAlso i < start.Value)
            Dim key = "[" & start.Key & ", " & start.Value & "["
            Dim percentagem = Math.Round(Cont * 100 / alunos.Count, 1)

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                            .Designacao = key,
                            .Valor = Cont,
                            .Percentagem = percentagem
                            })

            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = key,
                .SerieName = key,
                .Value = Cont
                })
        Next

        dGraficos(GraphType.Mae_Idade) = ge
    End Sub
#End Region

#Region "Encarregado de Educação"

    ''' <summary>
    ''' Kinship chart for the guardian. `Circular` is not set here, and the title is assigned only
    ''' after the lookup.
    ''' </summary>
    Private Sub EE_Parentesco(titulo As String)

        Dim ge As New GraficoETabela
        Dim idParentesco = (From aluno In alunos
                            Select aluno.Id_Parentesco).Distinct()
        Dim parentesco = New InovarDal.DALMISI.Parentesco_MisiCollection().Where(InovarDal.DALMISI.Parentesco_Misi.Columns.Id, SubSonic.Comparison.In, idParentesco).Load().ToDictionary(Function(x) x.Id, Function(x) x.Designacao)
        ge.Titulo = titulo

        For Each grupo In From aluno In alunos Group aluno By aluno.Id_Parentesco Into Group
            ' Unlike the other methods, the designation is looked up once per group and reused for
            ' the chart item and the table row.
            Dim key = parentesco.Try(grupo.Id_Parentesco, Nothing)
            Dim count = grupo.Group.Count()
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = key,
                .SerieName = key,
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = key,
                .Valor = count,
                .Percentagem = percentagem
                })
        Next

        dGraficos(GraphType.EE_Parentesco) = ge
    End Sub

    ''' <summary>
    ''' Same pattern as `Mae_Nacionalidade`, but grouped on the guardian's nationality id.
    ''' </summary>
    Private Sub EE_Nacionalidade(titulo As String)

        Dim ge As New GraficoETabela
        ge.Circular = True
        ge.Titulo = titulo

        Dim idNacionalidade = (From aluno In alunos
                               Select aluno.Id_NacionalidadeEE).Distinct()
        Dim nacionalidades = New InovarDal.DALMISI.Nacionalidade_MisiCollection().Where(InovarDal.DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, idNacionalidade).Load().ToDictionary(Function(x) x.Pk_NacionalidadeMISI, Function(x) x.Designacao)


        For Each grupo In From aluno In alunos Group aluno By aluno.Id_NacionalidadeEE Into Group
            Dim key = grupo.Id_NacionalidadeEE
            Dim count = grupo.Group.Count()
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = nacionalidades.Try(key, Nothing),
                .SerieName = nacionalidades.Try(key, Nothing),
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = nacionalidades.Try(key, Nothing),
                .Valor = count,
                .Percentagem = percentagem
                })
        Next

        dGraficos(GraphType.EE_Nacionalidade) = ge
    End Sub

    ''' <summary>
    ''' Same pattern as `Mae_Form_Academica`, grouped on the guardian's education id.
    ''' </summary>
    Private Sub EE_Form_Academica(titulo As String)

        Dim ge As New GraficoETabela
        ge.Circular = True
        ge.Titulo = titulo

        Dim idFormAcademica = (From aluno In alunos
                               Select aluno.Id_FormacaoEE).Distinct()
        Dim formacoes = New InovarDal.DALMISI.FormacaoAcademica_MisiCollection().Where(InovarDal.DALMISI.FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, idFormAcademica).Load().ToDictionary(Function(x) x.Pk_FormacaoAcademicaMISI, Function(x) x.Designacao)

        For Each grupo In From aluno In alunos Group aluno By aluno.Id_FormacaoEE Into Group
            Dim key = grupo.Id_FormacaoEE
            Dim count = grupo.Group.Count()
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = formacoes.Try(key, Nothing),
                .SerieName = formacoes.Try(key, Nothing),
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = formacoes.Try(key, Nothing),
                .Valor = count,
                .Percentagem = percentagem
                })
        Next

        dGraficos(GraphType.EE_Form_Academica) = ge
    End Sub

    ''' <summary>
    ''' Same pattern as `Mae_Sit_Emprego`, grouped on the guardian's employment-situation id.
    ''' </summary>
    Private Sub EE_Sit_Emprego(titulo As String)

        Dim ge As New GraficoETabela
        ge.Circular = True
        ge.Titulo = titulo

        Dim idSitEmprego = (From aluno In alunos
                            Select aluno.Id_SituacaoEmpregoEE).Distinct()
        Dim sitEmprego = New InovarDal.DALMISI.SituacaoEmprego_MisiCollection().Where(InovarDal.DALMISI.SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, idSitEmprego).Load().ToDictionary(Function(x) x.Pk_SituacaoEmpregoMISI, Function(x) x.Designacao)

        For Each grupo In From aluno In alunos Group aluno By aluno.Id_SituacaoEmpregoEE Into Group
            Dim key = grupo.Id_SituacaoEmpregoEE
            Dim count = grupo.Group.Count()
            Dim percentagem = Math.Round(count * 100 / alunos.Count, 1)


            ge.DSGrafico.Add(New GraficoETabela.ItemGrafico With {
                .FieldName = sitEmprego.Try(key, Nothing),
                .SerieName = sitEmprego.Try(key, Nothing),
                .Value = count
                })

            ge.DSTabela.Add(New GraficoETabela.ItemTabela With {
                .Designacao = sitEmprego.Try(key, Nothing),
                .Valor = count,
                .Percentagem = percentagem
                })
        Next

        ' Stored under the guardian's own key, so it does not overwrite the mother's employment
        ' chart.
        dGraficos(GraphType.EE_Sit_Emprego) = ge
    End Sub
#End Region

End Class
