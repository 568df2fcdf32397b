Imports System.Globalization
Imports System.Web
Imports System.Web.UI

''' <summary>Print pages of a bill's samples, which the sample collection page keeps in Session("SampleData"):
''' Page=SamplePrint as HTML, printed as it opens when PrintStat is Y; Page=SampleDosPrint as plain text.</summary>
Partial Public Class LabResult_ResultPrintPreview
    Inherits System.Web.UI.Page

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        ' The session table must hold SMC_SLNO, SAMPLE, SUB and SMC_DATE columns. A missing table
        ' throws.
        Dim samples As DataTable = Session("SampleData")
        Dim lines As New List(Of String())
        ' Builds one line for each distinct sample number, in the order first seen.
        For Each sampleNo In samples.AsEnumerable().Select(Function(row) row("SMC_SLNO").ToString()).Distinct()
            ' Doubling quotes keeps a sample number that contains an apostrophe a literal in the
            ' Select filter.
            Dim rows = samples.Select("SMC_SLNO = '" & sampleNo.Replace("'", "''") & "'")
            ' Sample type and date come from the sample's first row, while all its tests are
            ' joined, e.g. "GLU, TBIL". The date uses 12-hour time with AM/PM.
            lines.Add({sampleNo, rows(0)("SAMPLE").ToString(), String.Join(", ", rows.Select(Function(row) row("SUB").ToString())),
                       CDate(rows(0)("SMC_DATE")).ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)})
        Next
        Dim title = "Samples of bill " & Request("BillNo")
        If Request("Page") = "SampleDosPrint" Then
            Response.ContentType = "text/plain"
            ' Left-aligned columns 12, 16 and 22 characters wide. The date comes before the tests
            ' here, unlike in the HTML table.
            writer.Write(title & vbCrLf & String.Format("{0,-12}{1,-16}{2,-22}{3}", "Sample No", "Sample", "Date", "Tests") & vbCrLf)
            For Each line In lines
                writer.Write(String.Format("{0,-12}{1,-16}{2,-22}{3}", line(0), line(1), line(3), line(2)) & vbCrLf)
            Next
        ElseIf Request("Page") = "SamplePrint" Then
            ' All text is HTML-encoded. Any other Page value writes an empty response.
            writer.Write("<!DOCTYPE html><html><head><title>" & HttpUtility.HtmlEncode(title) & "</title></head><body" & If(Request("PrintStat") = "Y", " onload=""window.print();""", "") & ">")
            writer.Write("<h3>" & HttpUtility.HtmlEncode(title) & "</h3><table border=""1"" cellspacing=""0"" cellpadding=""4""><tr><th>Sample No</th><th>Sample</th><th>Tests</th><th>Date</th></tr>")
            For Each line In lines
                writer.Write("<tr><td>" & String.Join("</td><td>", line.Select(Function(text) HttpUtility.HtmlEncode(text))) & "</td></tr>")
            Next
            writer.Write("</table></body></html>")
        End If
    End Sub
End Class
