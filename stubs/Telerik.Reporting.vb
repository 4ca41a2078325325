' Stand-in for the Telerik Reporting engine, which cannot be had here. It is not rebuilt: a
' report only keeps the data it is given, and nothing is rendered.
Namespace Telerik.Reporting

    ''' <summary>
    ''' A report: the data it shows is kept in DataSource.
    ''' </summary>
    Public Class Report
        Public Property DataSource As Object
    End Class

    ''' <summary>
    ''' A book of reports, printed one after another in the order of Reports.
    ''' </summary>
    Public Class ReportBook
        Public ReadOnly Property Reports As New List(Of Report)
    End Class

End Namespace
