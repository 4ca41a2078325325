' Stand-in for the SubSonic data-access library, which cannot be had here: Comparison and the
' small base that the DAL classes query through. It runs real SQL on the database with Npgsql.
Imports System.Reflection
Imports Npgsql

Namespace SubSonic

    Public Enum Comparison
        [In]
    End Enum

    ''' <summary>
    ''' One row of a table. A DAL class names its connection, the query that selects its columns
    ''' (under the names of its properties) and its key column; the row's values fill the
    ''' properties of the same name, whatever their case.
    ''' </summary>
    Public MustInherit Class RecordBase
        Protected Friend MustOverride ReadOnly Property ConnectionString As String
        Protected Friend MustOverride ReadOnly Property SelectSql As String
        Protected Friend MustOverride ReadOnly Property KeyColumn As String

        ''' <summary>
        ''' Fills this record from the row whose key is id.
        ''' </summary>
        Protected Sub LoadByKey(id As Object)
            For Each row As DataRow In Query(ConnectionString, SelectSql & " where " & KeyColumn & " = @p", id).Rows
                Fill(row)
            Next
        End Sub

        Friend Sub Fill(row As DataRow)
            For Each column As DataColumn In row.Table.Columns
                Dim prop = Me.GetType().GetProperty(column.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop Is Nothing OrElse row.IsNull(column) Then Continue For
                Dim target = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                prop.SetValue(Me, Convert.ChangeType(row(column), target))
            Next
        End Sub

        Friend Shared Function Query(connectionString As String, sql As String, value As Object) As DataTable
            Using cn As New NpgsqlConnection(connectionString)
                cn.Open()
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("p", value)
                    Dim table As New DataTable()
                    Using reader = cmd.ExecuteReader()
                        table.Load(reader)
                    End Using
                    Return table
                End Using
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The rows of one table that a Where condition selects, read by Load.
    ''' </summary>
    Public Class RecordCollection(Of TRecord As {RecordBase, New})
        Inherits List(Of TRecord)

        Private condition As String
        Private value As Object

        Public Function Where(column As String, comparison As Comparison, values As IEnumerable) As RecordCollection(Of TRecord)
            condition = column & " = any(@p)"
            value = values.Cast(Of Object)().Select(Function(v) CInt(v)).ToArray()
            Return Me
        End Function

        Public Function Load() As RecordCollection(Of TRecord)
            Dim shape As New TRecord()
            For Each row As DataRow In RecordBase.Query(shape.ConnectionString, shape.SelectSql & " where " & condition, value).Rows
                Dim record As New TRecord()
                record.Fill(row)
                Add(record)
            Next
            Return Me
        End Function
    End Class

End Namespace
