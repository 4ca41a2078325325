' Builds chart-plus-table data for parent and guardian attributes of the students in the shared
' alunos list, storing each result in the shared dGraficos dictionary under its GraphType key. The
' categorical methods collect the distinct codes for one field, load only those rows from a lookup
' table through a SubSonic IN query, group the students by the code and add one chart item and one
' table row per group. The age methods instead split the known ages into at most ten half-open
' class intervals and count the ages in each. Every percentage is relative to alunos.Count, so
' alunos must be loaded before any method runs; no method reads another's output, so their order
' does not matter.
Imports InovarMais.Core.Extensions.Enums
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Linq
Imports InovarDal.DALMISI

Partial Public Class GraficosCaracterizacaoXService

#Region "Pai_ProjVida"
#Region "Pai_ProjVida_Grafico"
    ''' <summary>
    ''' Pie chart of the Pais_SituacaoEmpregoId field, one slice per distinct code.
    ''' </summary>
    Private Sub Pai_Sit_Emprego(titulo As String)

        Dim oGrafico As New GraficoETabela With {.Circular = True, .Titulo = titulo}

        ' Only the codes that actually occur are sent to the lookup query, which keeps the IN list
        ' as short as the number of groups.
        Dim cods As IEnumerable(Of Integer) = (From a In alunos Select a.Pais_SituacaoEmpregoId).Distinct()

        ' ToDictionary is keyed by the table's primary key, so duplicate keys cannot arise; a code
        ' with no row in the table is simply absent from desigs.
        Dim desigs = (New SituacaoEmprego_MisiCollection).Where(SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, cods).Load.ToDictionary(Function(ot) ot.Pk_SituacaoEmpregoMISI, Function(ot) ot.Designacao)
        For Each grp In alunos.GroupBy(Function(al) al.Pais_SituacaoEmpregoId)

            Dim key = grp.Key
            Dim v = grp.Count()
            ' VB's / operator divides as Double, so 1 of 3 students gives 33.3 rather than 0.
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)
            ' Try is called with Nothing as the fallback, so a code missing from desigs still
            ' yields a slice and a row, with that fallback as its label.
            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = desigs.Try(key, Nothing), .SerieName = desigs.Try(key, Nothing), .Value = v})
            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = desigs.Try(key, Nothing), .Valor = v, .Percentagem = percent})

        Next

        ' Assigning through the indexer replaces any chart already stored under this key.
        dGraficos(GraphType.Pai_Sit_Emprego) = oGrafico

    End Sub
    ''' <summary>
    ''' Bar chart of father ages grouped into class intervals.
    ''' </summary>
    Private Sub Pai_Idade(titulo As String)

        Dim oGrafico As New GraficoETabela With {.Titulo = titulo}


        Dim als = alunos.FindAll(Function(a) a.Pais_IdadeAprox IsNot Nothing)
        Dim idades As IEnumerable(Of Integer) = From a In als Select a.Pais_IdadeAprox.Value

        ' With no known ages the method returns before assigning, so dGraficos gets no new entry
        ' for Pai_Idade.
        If Not idades.Any Then Exit Sub

        'gerar as class intervals
        Dim min = idades.Min()
        ' One is added so the oldest age still falls inside the last half-open interval.
        Dim max = idades.Max() + 1
        ' Example: ages 30 to 55 give max 56 and a width of Ceiling(26 / 10) = 3, yielding [30,33[
        ' up to [51,54[ plus a final [54,56[.
        Dim interval As Double = Math.Ceiling((max - min) / 10)
        ' A width of at least 2 keeps very narrow ranges from producing one-year buckets; ages all
        ' equal to 18 give a single interval [18,19[.
        If interval < 2 Then interval = 2
        Dim intervals As New Dictionary(Of Integer, Integer)
        Dim lastmin As Integer = min
        For v = 1 To 10
            Dim posLimit = lastmin + interval
            ' The last interval is clipped to max instead of overshooting it.
            If posLimit > max Then
                ' Reached after an interval ended exactly on max, e.g. min 18, max 20, width 2
                ' gives [18,20[ and lastmin 20; skipping the remaining iterations avoids adding an
                ' empty [20,20[.
                If max = lastmin Then 'corner case do intervalo repetido dos 18 aos 18)
                    Continue For
                Else
                    intervals(lastmin) = max
                Exit For
                End If
            Else
                ' Integer dictionary keys and values need whole numbers; the width is already a
                ' whole Double because of Ceiling.
                intervals(lastmin) = CInt(posLimit)
                lastmin = CInt(lastmin + interval)
            End If
        Next

        For Each intervalo In intervals

            ' Lower bound inclusive and upper bound exclusive, matching the "[a, b[" label built
            ' below.
            Dim v = (From i In idades Where i >= intervalo.Key AndAlso i < intervalo.Value Select i).Count()
            Dim s = "[" & intervalo.Key & ", " & intervalo.Value & "["
            ' The divisor includes students with no age, so these percentages can total less than
            ' 100.
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)

            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = s, .Valor = v, .Percentagem = percent})
            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = s, .SerieName = s, .Value = v})

        Next

        dGraficos(GraphType.Pai_Idade) = oGrafico

    End Sub
#End Region
#End Region


#Region "MaeProjVida"
#Region "MaeProjVida_Gráfico"



    ''' <summary>
    ''' Pie chart of the Mae_NacionalidadeId field, built the same way as Pai_Sit_Emprego.
    ''' </summary>
    Private Sub Mae_Nacionalidade(titulo As String)

        Dim oGrafico As New GraficoETabela With {.Circular = True, .Titulo = titulo}

        Dim cods As IEnumerable(Of Integer) = (From a In alunos Select a.Mae_NacionalidadeId).Distinct()

        Dim desigs = (New Nacionalidade_MisiCollection).Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, cods).Load.ToDictionary(Function(ot) ot.Pk_NacionalidadeMISI, Function(ot) ot.Designacao)
        For Each grp In alunos.GroupBy(Function(al) al.Mae_NacionalidadeId)

            Dim key = grp.Key
            Dim v = grp.Count()
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)

            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = desigs.Try(key, Nothing), .SerieName = desigs.Try(key, Nothing), .Value = v})
            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = desigs.Try(key, Nothing), .Valor = v, .Percentagem = percent})

        Next

        dGraficos(GraphType.Mae_Nacionalidade) = oGrafico

    End Sub
    ''' <summary>
    ''' Pie chart of the Mae_FormacaoId field, labelled from the academic-training lookup table.
    ''' </summary>
    Private Sub Mae_Form_Academica(titulo As String)

        Dim oGrafico As New GraficoETabela With {.Circular = True, .Titulo = titulo}

        Dim cods As IEnumerable(Of Integer) = (From a In alunos Select a.Mae_FormacaoId).Distinct()

        Dim desigs = (New FormacaoAcademica_MisiCollection).Where(FormacaoAcademica_Misi.Columns.Pk_FormacaoAcademicaMISI, SubSonic.Comparison.In, cods).Load.ToDictionary(Function(ot) ot.Pk_FormacaoAcademicaMISI, Function(ot) ot.Designacao)
        For Each grp In alunos.GroupBy(Function(al) al.Mae_FormacaoId)

            Dim key = grp.Key
            Dim v = grp.Count()
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)

            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = desigs.Try(key, Nothing), .SerieName = desigs.Try(key, Nothing), .Value = v})
            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = desigs.Try(key, Nothing), .Valor = v, .Percentagem = percent})

        Next

        dGraficos(GraphType.Mae_Form_Academica) = oGrafico
    End Sub
    ''' <summary>
    ''' Pie chart of the Mae_SituacaoEmpregoId field, using the same lookup table as
    ''' Pai_Sit_Emprego.
    ''' </summary>
    Private Sub Mae_Sit_Emprego(titulo As String)


        Dim oGrafico As New GraficoETabela With {.Circular = True, .Titulo = titulo}

        Dim cods As IEnumerable(Of Integer) = (From a In alunos Select a.Mae_SituacaoEmpregoId).Distinct()

        Dim desigs = (New SituacaoEmprego_MisiCollection).Where(SituacaoEmprego_Misi.Columns.Pk_SituacaoEmpregoMISI, SubSonic.Comparison.In, cods).Load.ToDictionary(Function(ot) ot.Pk_SituacaoEmpregoMISI, Function(ot) ot.Designacao)
        For Each grp In alunos.GroupBy(Function(al) al.Mae_SituacaoEmpregoId)

            Dim key = grp.Key
            Dim v = grp.Count()
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)


            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = desigs.Try(key, Nothing), .SerieName = desigs.Try(key, Nothing), .Value = v})
            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = desigs.Try(key, Nothing), .Valor = v, .Percentagem = percent})

        Next

        dGraficos(GraphType.Mae_Sit_Emprego) = oGrafico

    End Sub
    ''' <summary>
    ''' Mother ages, using the same interval algorithm as Pai_Idade.
    ''' </summary>
    Private Sub Mae_Idade(titulo As String)

        Dim oGrafico As New GraficoETabela With {.Titulo = titulo}


        Dim als = alunos.FindAll(Function(a) a.Mae_IdadeAprox IsNot Nothing)
        Dim idades As IEnumerable(Of Integer) = From a In als Select a.Mae_IdadeAprox.Value

        ' No chart is stored when no mother age is known.
        If Not idades.Any Then Exit Sub

        'gerar as class intervals
        Dim min = idades.Min()
        Dim max = idades.Max() + 1
        Dim interval As Double = Math.Ceiling((max - min) / 10)
        If interval < 2 Then interval = 2
        Dim intervals As New Dictionary(Of Integer, Integer)
        Dim lastmin As Integer = min
        For v = 1 To 10
            Dim posLimit = lastmin + interval
            If posLimit > max Then
                ' Skips the empty interval left when the previous bucket ended exactly on max.
                If max = lastmin Then 'corner case do intervalo repetido dos 18 aos 18)
                    Continue For
                Else
                    intervals(lastmin) = max
                Exit For
                End If
            Else
                intervals(lastmin) = CInt(posLimit)
                lastmin = CInt(lastmin + interval)
            End If
        Next

        For Each intervalo In intervals

            Dim v = (From i In idades Where i >= intervalo.Key AndAlso i < intervalo.Value Select i).Count()
            Dim s = "[" & intervalo.Key & ", " & intervalo.Value & "["
            ' Percent is again relative to all students, not only those with a known age.
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)

            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = s, .Valor = v, .Percentagem = percent})
            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = s, .SerieName = s, .Value = v})

        Next

        dGraficos(GraphType.Mae_Idade) = oGrafico

    End Sub
#End Region
#End Region


#Region "EE"
#Region "EE_Grafico"
    ''' <summary>
    ''' Unlike the other categorical charts, Circular is left unset, so this one is not flagged as a
    ''' pie.
    ''' </summary>
    Private Sub EE_Parentesco(titulo As String)
        Dim oGrafico As New GraficoETabela With {.Titulo = titulo}

        Dim cods As IEnumerable(Of Integer) = (From a In alunos Select a.EE_GrauParentescoId).Distinct()

        ' This lookup table is keyed by an Id column rather than a Pk_ column.
        Dim desigs = (New Parentesco_MisiCollection).Where(Parentesco_Misi.Columns.Id, SubSonic.Comparison.In, cods).Load.ToDictionary(Function(ot) ot.Id, Function(ot) ot.Designacao)

        For Each grp In alunos.GroupBy(Function(al) al.EE_GrauParentescoId)

            ' The label is looked up once and reused for the chart item and the table row.
            Dim s = desigs.Try(grp.Key, Nothing)
            Dim v = grp.Count()
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)

            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = s, .SerieName = s, .Value = v})
            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = s, .Valor = v, .Percentagem = percent})

        Next

        dGraficos(GraphType.EE_Parentesco) = oGrafico

    End Sub
    ''' <summary>
    ''' Pie chart of the EE_NacionalidadeId field, built from the same nationality table as
    ''' Mae_Nacionalidade.
    ''' </summary>
    Private Sub EE_Nacionalidade(titulo As String)

        Dim oGrafico As New GraficoETabela With {.Circular = True, .Titulo = titulo}

        Dim cods As IEnumerable(Of Integer) = (From a In alunos Select a.EE_NacionalidadeId).Distinct()

        Dim desigs = (New Nacionalidade_MisiCollection).Where(Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI, SubSonic.Comparison.In, cods).Load.ToDictionary(Function(ot) ot.Pk_NacionalidadeMISI, Function(ot) ot.Designacao)
        For Each grp In alunos.GroupBy(Function(al) al.EE_NacionalidadeId)

            Dim key = grp.Key
            Dim v = grp.Count()
            Dim percent = Math.Round(v * 100 / alunos.Count, 1)

            oGrafico.DSGrafico.Add(New GraficoETabela.ItemGrafico With {.FieldName = desigs.Try(key, Nothing), .SerieName = desigs.Try(key, Nothing), .Value = v})
            oGrafico.DSTabela.Add(New GraficoETabela.ItemTabela With {.Designacao = desigs.Try(key, Nothing), .Valor = v, .Percentagem = percent})

        Next

        ' Stored under its own key, so it does not overwrite Mae_Nacionalidade.
        dGraficos(GraphType.EE_Nacionalidade) = oGrafico

    End Sub
#End Region
#End Region

End Class
