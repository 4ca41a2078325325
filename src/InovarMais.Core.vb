Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Npgsql

Namespace Global.InovarMais.Core.Shared

    Public Enum AppItem
        Inovar
        InovarProfissional
    End Enum

    ''' <summary>
    ''' The school's databases. Each one is a schema of the same name, in lower case, but Ident,
    ''' whose tables are in schema dbo.
    ''' </summary>
    Public Enum BdItem
        Inovar
        InovarProfissional
        Ident
        Caraterizacao
        Core
        PAS
        InovarMais
        LegacyProj4
    End Enum

End Namespace

Namespace Global.InovarMais.Core

    ''' <summary>
    ''' All databases are schemas of the one database that the environment variable
    ''' PLANODETURMA_DB names (an Npgsql connection string).
    ''' </summary>
    Public Module SQL

        Private Function BaseConnection() As NpgsqlConnectionStringBuilder
            Return New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("PLANODETURMA_DB"))
        End Function

        ''' <summary>
        ''' The connection string, searching the item's schema first, then dbo.
        ''' </summary>
        Public Function GetConnectionString(item As [Shared].BdItem) As String
            Dim schema = If(item = [Shared].BdItem.Ident, "dbo", item.ToString().ToLowerInvariant())
            Dim b = BaseConnection()
            b.SearchPath = schema & ",dbo"
            Return b.ConnectionString
        End Function

        ''' <summary>
        ''' The database's name, so that name.dbo.table reaches a table of schema dbo.
        ''' </summary>
        Public Function GetBdName(item As [Shared].BdItem) As String
            Return BaseConnection().Database
        End Function

        Public Function Q(item As [Shared].BdItem, sql As String, ParamArray valores() As Object) As DataTable
            Return Q(GetConnectionString(item), sql, valores)
        End Function

        ''' <summary>
        ''' Runs sql, whose values are the parameters @p0, @p1... in the order of valores.
        ''' </summary>
        Public Function Q(connectionString As String, sql As String, ParamArray valores() As Object) As DataTable
            Using cn As New NpgsqlConnection(connectionString)
                cn.Open()
                Using cmd As New NpgsqlCommand(sql, cn)
                    For i = 0 To valores.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, valores(i))
                    Next
                    Dim t As New DataTable()
                    Using reader = cmd.ExecuteReader()
                        t.Load(reader)
                    End Using
                    Return t
                End Using
            End Using
        End Function

    End Module

End Namespace

Namespace Global.InovarMais.Core.Extensions.Collections

    Public Module Dictionaries

        ''' <summary>
        ''' The value under key, or valorPorOmissao when the key is not there.
        ''' </summary>
        <Extension()>
        Public Function [Try](Of TKey, TValue)(d As Dictionary(Of TKey, TValue), key As TKey, Optional valorPorOmissao As TValue = Nothing) As TValue
            Dim v As TValue
            Return If(d.TryGetValue(key, v), v, valorPorOmissao)
        End Function

    End Module

End Namespace

Namespace Global.InovarMais.Core.Extensions.Data

    Public Module DataExtensions

        ''' <summary>
        ''' The column's value as T, or valorPorOmissao when the row has no such column or it is
        ''' null.
        ''' </summary>
        <Extension()>
        Public Function [Try](Of T)(row As DataRow, column As String, valorPorOmissao As T) As T
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return valorPorOmissao
            Return CType(Convert.ChangeType(row(column), GetType(T)), T)
        End Function

        ''' <summary>
        ''' One T a row, each column filling the property of the same name, whatever its case.
        ''' </summary>
        <Extension()>
        Public Function ToTypedList(Of T As New)(table As DataTable) As List(Of T)
            Dim lista As New List(Of T)
            For Each row As DataRow In table.Rows
                Dim item As New T()
                For Each column As DataColumn In table.Columns
                    Dim prop = GetType(T).GetProperty(column.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If prop Is Nothing OrElse row.IsNull(column) Then Continue For
                    ' PostgreSQL's date arrives as DateOnly.
                    Dim valor = If(TypeOf row(column) Is DateOnly, CType(row(column), DateOnly).ToDateTime(TimeOnly.MinValue), row(column))
                    prop.SetValue(item, Convert.ChangeType(valor, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)))
                Next
                lista.Add(item)
            Next
            Return lista
        End Function

        ''' <summary>
        ''' The column's values, in row order.
        ''' </summary>
        <Extension()>
        Public Function ColumnAsList(table As DataTable, column As String) As List(Of Integer)
            Return table.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(column))).ToList()
        End Function

        ''' <summary>
        ''' The column's values, each once.
        ''' </summary>
        <Extension()>
        Public Function Distinct(table As DataTable, column As String) As List(Of Integer)
            Return table.ColumnAsList(column).Distinct().ToList()
        End Function

    End Module

End Namespace
