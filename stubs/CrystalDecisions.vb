' Stand-in for the Crystal Reports runtime, which can't be had here: only what the page uses.
' A printer is a device, so PrintToPrinter writes the job (report file, printer, copies and every
' table and row of the data source) as one text file into the spool folder named by the PRINT_SPOOL
' environment variable (else print-spool in the temp folder), one subfolder per printer name.
Namespace CrystalDecisions.CrystalReports.Engine
    Public Class PrintOptions
        Public PrinterName As String = ""
    End Class

    Public Class ReportDocument
        Implements IDisposable
        Public ReadOnly PrintOptions As New PrintOptions
        Private reportFile As String
        Private dataSource As DataSet

        Public Sub Load(filename As String)
            If Not IO.File.Exists(filename) Then Throw New IO.FileNotFoundException("Load report failed.", filename)
            reportFile = filename
        End Sub

        Public Sub SetDataSource(dataSet As DataSet)
            dataSource = dataSet
        End Sub

        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Dim spool As String = If(Environment.GetEnvironmentVariable("PRINT_SPOOL"), IO.Path.Combine(IO.Path.GetTempPath(), "print-spool"))
            Dim folder As String = IO.Path.Combine(spool, PrintOptions.PrinterName)
            Dim job As New Text.StringBuilder
            job.AppendLine("Report: " & IO.Path.GetFileName(reportFile.Replace("\", "/")))
            job.AppendLine("Printer: " & PrintOptions.PrinterName)
            job.AppendLine("Copies: " & nCopies & ", collated: " & collated & ", pages: " & startPageN & "-" & endPageN)
            For Each table As DataTable In dataSource.Tables
                job.AppendLine("[" & table.TableName & "]")
                job.AppendLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each row As DataRow In table.Rows
                    job.AppendLine(String.Join(vbTab, row.ItemArray))
                Next
            Next
            IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllText(IO.Path.Combine(folder, Now.ToString("yyyyMMdd-HHmmss-fffffff") & ".txt"), job.ToString())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            reportFile = Nothing
            dataSource = Nothing
        End Sub
    End Class
End Namespace

Namespace CrystalDecisions.Web
    ''' <summary>The report viewer control: renders nothing here.</summary>
    Public Class CrystalReportViewer
        Inherits System.Web.UI.Control
    End Class
End Namespace
