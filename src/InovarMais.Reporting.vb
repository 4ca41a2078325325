Imports System.Runtime.CompilerServices
Imports Telerik.Reporting

Namespace Global.InovarMais.Reporting

    Public Module ReportBookExtensions

        ''' <summary>
        ''' Adds report as the book's next page.
        ''' </summary>
        <Extension()>
        Public Sub AddPage(book As ReportBook, report As Report)
            book.Reports.Add(report)
        End Sub

    End Module

End Namespace
