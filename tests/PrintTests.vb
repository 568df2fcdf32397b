''' <summary>
''' Checks the two print buttons after a generation: each postback answers with the script that
''' opens a preview. The preview page for bill 1001 lists the samples, either as HTML that prints
''' itself on load or as plain text with CRLF line ends.
''' </summary>
<Collection("Site")>
Public Class PrintTests
    Inherits SiteTest

    Public Sub New(ByVal site As SiteFixture)
        MyBase.New(site)
    End Sub

    ''' <summary>
    ''' Generates first so the bill has samples, then posts the returned form with the button named
    ''' as __EVENTTARGET.
    ''' </summary>
    Private Function ClickAfterGenerate(ByVal button As String) As String
        Dim form = Browser.FormOf(browser.Generate())
        form("__EVENTTARGET") = button
        Return browser.PostBack(form)
    End Function

    <Fact>
    Public Sub PrintPreviewShowsTheBillsSamples()
        Assert.Contains("PrintPreview('ResultPrintPreview.aspx?Page=SamplePrint&PrintStat=Y&BillNo=1001');", ClickAfterGenerate("btnPrint"))
        Dim html = browser.GetPage("ResultPrintPreview.aspx?Page=SamplePrint&PrintStat=Y&BillNo=1001")
        Assert.Contains("onload=""window.print();""", html)
        Assert.Matches("<tr><td>S1</td><td>Serum</td><td>Glucose Fasting, Bilirubin Direct, SGOT, SGPT, Bilirubin Total</td><td>\d\d/\d\d/\d{4} \d\d:\d\d [AP]M</td></tr>" &
                       "<tr><td>W1</td><td>Whole Blood</td><td>Complete Blood Count</td>", html)
    End Sub

    <Fact>
    Public Sub DosPrintGivesTheSamplesAsPlainText()
        Assert.Contains("confirmPrint();", ClickAfterGenerate("btnDosPrint"))
        Dim text = browser.GetPage("ResultPrintPreview.aspx?Page=SampleDosPrint&PrintStat=Y&BillNo=1001")
        ' The pattern is anchored at both ends, so the text must hold exactly these lines and
        ' nothing more.
        Assert.Matches("^Samples of bill 1001\r\nSample No.*\r\nS1 +Serum +\d\d/\d\d/\d{4} \d\d:\d\d [AP]M +Glucose Fasting, Bilirubin Direct, SGOT, SGPT, Bilirubin Total\r\nW1 +Whole Blood +.* Complete Blood Count\r\n$", text)
    End Sub
End Class
