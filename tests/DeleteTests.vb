''' <summary>
''' Checks deleting a generated sample number through the DeleteEntry page method, building the
''' dialog's payload from the hidden fields of the page's sample list. A successful delete frees
''' that sample's tests and records the number, date, test, patient, user and reason in
''' SAMPLE_DELETED. It leaves the other sample in place after a refresh. A number the bill lacks is
''' answered Failure and changes nothing.
''' </summary>
<Collection("Site")>
Public Class DeleteTests
    Inherits SiteTest

    Public Sub New(ByVal site As SiteFixture)
        MyBase.New(site)
    End Sub

    ''' <summary>What the delete dialog's script sends for the row of the list whose sample number is sampleNo.</summary>
    Private Shared Function DeleteRow(ByVal form As Dictionary(Of String, String), ByVal sampleNo As String, ByVal reason As String) As Dictionary(Of String, String)
        ' Finds the sample-list field whose hidSmcSlno holds sampleNo and keeps its control
        ' prefix, so the row's other hidden fields can be read. First throws if no row has that
        ' number.
        Dim row = form.First(Function(field) field.Key.StartsWith("RptSample$") AndAlso field.Key.EndsWith("$hidSmcSlno") AndAlso field.Value = sampleNo).Key.Replace("hidSmcSlno", "")
        Return New Dictionary(Of String, String) From {
            {"BillSlno", form(row & "hidbmc_slno")}, {"MainPdCode", form(row & "hidMainpdcode")}, {"SubPdCode", form(row & "hidsubpdcode")},
            {"BillCnt", form(row & "hidbmccount")}, {"SampleNo", sampleNo}, {"Remarks", reason}, {"PatientName", "Mr. John Mathew"},
            {"PatientID", "P0001"}, {"Sampledate", form(row & "hidSampleDate")}, {"SampleName", form(row & "hidSubName")}, {"SampCollRequired", "A"}}
    End Function

    <Fact>
    Public Sub DeletingASampleNumberFreesItsTestsAndKeepsTheOtherSample()
        browser.Generate()
        ' A fixed evening time makes the check below show the page's day-first, 12-hour format:
        ' 21:04:03 comes back as 09:04:03 PM.
        site.Execute("UPDATE LAB_TEST SET SMC_DATE = '2026-01-05 21:04:03' WHERE TSC_PDCODESUB = 'CBC'")
        Dim form = Browser.FormOf(browser.GetPage())
        Assert.Equal("5/1/2026 09:04:03 PM", form.First(Function(field) field.Key.EndsWith("$hidSampleDate") AndAlso field.Value.StartsWith("5/")).Value)
        Assert.Equal("Success", browser.CallMethod("DeleteEntry", New With {.Data = {DeleteRow(form, "W1", "Wrong tube")}}))
        Assert.Equal("CBC= DBIL=S1 GLU=S1 SGOT=S1 SGPT=S1 TBIL=S1", site.Tests())
        Assert.Equal("W1 2026-01-05 21:04:03 CBC P0001 U001 Wrong tube", site.Value("SELECT SMC_SLNO || ' ' || SMC_DATE || ' ' || TSC_PDCODESUB || ' ' || PT_NO || ' ' || SDC_USER || ' ' || SDC_REASON FROM SAMPLE_DELETED"))

        form("__EVENTTARGET") = "btnRefresh"
        Dim html = browser.PostBack(form)
        ' The trailing empty slot is the CBC row, which now has no number.
        Assert.Equal("S1|S1|S1|S1|S1|", OpenBillTests.All(html, "RptBillDetails_ctl\d+_txtSampleNo_\d+""[^>]*value=""([^""]*)"""))
        form = Browser.FormOf(html)
        ' CBC's checkbox is in the form again because FormOf drops disabled fields and the row is
        ' no longer locked.
        Assert.Contains(Browser.RowOf(form, "CBC") & "ChkGenSlno", form.Keys)
        form("__EVENTTARGET") = "btnDummyNew"
        Assert.Equal("S1|S1|S1|S1|S1", OpenBillTests.All(browser.PostBack(form), "RptSample_ctl\d+_txtSampleNo_\d+""[^>]*value=""([^""]*)"""))
    End Sub

    <Fact>
    Public Sub DeletingASampleNumberThatIsNotThereFails()
        ' The payload is W1's real row with only the number changed, so the failure comes from the
        ' number alone.
        Dim row = DeleteRow(Browser.FormOf(browser.Generate()), "W1", "Wrong tube")
        row("SampleNo") = "W9"
        Assert.Equal("Failure", browser.CallMethod("DeleteEntry", New With {.Data = {row}}))
        Assert.Equal("CBC=W1 DBIL=S1 GLU=S1 SGOT=S1 SGPT=S1 TBIL=S1", site.Tests())
        Assert.Equal("0", site.Value("SELECT COUNT(*) FROM SAMPLE_DELETED"))
    End Sub
End Class
