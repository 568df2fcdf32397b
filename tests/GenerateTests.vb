Imports System.Globalization
Imports System.Text.RegularExpressions

<Collection("Site")>
Public Class GenerateTests
    Inherits SiteTest

    Public Sub New(ByVal site As SiteFixture)
        MyBase.New(site)
    End Sub

    <Fact>
    Public Sub GeneratingGivesTheChosenTestsOneSampleNumberASampleType()
        ' CBC is left unchosen, and GLU's row is marked as sent outside with a remark.
        Dim html = browser.Generate(skip:={"CBC"}, changes:=New Dictionary(Of String, String) From {{"GLU$chkoutTest", "on"}, {"GLU$txtRemarks", "Sent to City Lab"}})
        Assert.Contains("ShowError('Info','Sample number generated successfully')", html)
        ' The chosen tests of one sample type share the single number S1. CBC was not chosen, so
        ' it stays empty.
        Assert.Equal("CBC= DBIL=S1 GLU=S1 SGOT=S1 SGPT=S1 TBIL=S1", site.Tests())
        Assert.Equal("CBC= DBIL=U001 LAB1 GLU=U001 LAB1 SGOT=U001 LAB1 SGPT=U001 LAB1 TBIL=U001 LAB1", site.Tests("SMC_USER || ' ' || SMC_OUTLET"))
        Assert.Equal("CBC=N  DBIL=N  GLU=Y Sent to City Lab SGOT=N  SGPT=N  TBIL=N ", site.Tests("TSC_TESTOUTSIDE || ' ' || IFNULL(TSC_TESTOUTSIDEREMARKS, '')"))
        Assert.Equal("S1|S1|S1|S1|S1|", OpenBillTests.All(html, "RptBillDetails_ctl\d+_txtSampleNo_\d+""[^>]*value=""([^""]*)"""))
        ' The five numbered rows come back with disabled checkboxes, so they cannot be picked
        ' again.
        Assert.Equal(5, Regex.Matches(html, "_ChkGenSlno_\d+""[^>]*disabled=""disabled""").Count)
        Assert.Equal("S1|S1|S1|S1|S1", OpenBillTests.All(html, "RptSample_ctl\d+_txtSampleNo_\d+""[^>]*value=""([^""]*)"""))
        Assert.Contains("id='txtsampleNo_0' value='S1'", html)
        Assert.Contains("$('#divExpTime').show()", html)

        ' A plain second Generate posts only CBC, since disabled checkboxes drop out of the form.
        ' CBC gets W1, and S1 is left untouched.
        browser.Generate()
        Assert.Equal("CBC=W1 DBIL=S1 GLU=S1 SGOT=S1 SGPT=S1 TBIL=S1", site.Tests())
    End Sub

    <Fact>
    Public Sub SampleNumbersTakeTheirPrefixByTheNumberingTypeAndCountOn()
        ' GLU gets its own prefix G. The stored counter 41 for prefix S makes the next S number
        ' S42, while G has no counter row and starts at 1.
        site.Execute("UPDATE PROCEDURES SET PDC_BARCODECHAR = 'G' WHERE PD_CODE = 'GLU'; INSERT INTO SAMPLE_NUMBER VALUES ('HO1', 'S', 41);")
        browser.Generate()
        Assert.Equal("CBC=W1 DBIL=S42 GLU=G1 SGOT=S42 SGPT=S42 TBIL=S42", site.Tests())

        ' Each numbering type needs fresh data, because numbers already taken would shift the
        ' results.
        site.ResetDatabase()
        site.Execute("UPDATE LAB_PARAMETER SET LPC_SAMPNOGENTYPE = 'N'")
        browser.Generate()
        Assert.Equal("CBC=H1 DBIL=B1 GLU=B1 SGOT=B1 SGPT=B1 TBIL=B1", site.Tests())

        site.ResetDatabase()
        ' Type X drops the prefix except where a procedure has its own barcode character, here Q
        ' on CBC.
        site.Execute("UPDATE LAB_PARAMETER SET LPC_SAMPNOGENTYPE = 'X'; UPDATE PROCEDURES SET PDC_BARCODECHAR = 'Q' WHERE PD_CODE = 'CBC';")
        browser.Generate()
        Assert.Equal("CBC=Q1 DBIL=1 GLU=1 SGOT=1 SGPT=1 TBIL=1", site.Tests())
    End Sub

    <Fact>
    Public Sub EveryViewStoresTheSameSampleNumbers()
        ' The first character is the parameter value, and any rest is added to the page address.
        ' "G&from=Sample" sets G and opens BillPage with "&from=Sample".
        For Each view In {"N", "G", "Y", "G&from=Sample"}
            site.ResetDatabase()
            site.Execute("UPDATE LAB_PARAMETER SET LPC_GROUPWISEVIEW = '" & view.Substring(0, 1) & "'")
            Dim html = browser.Generate(page:=SiteFixture.BillPage & If(view.Contains("&"), view.Substring(1), ""))
            Assert.Contains("Sample number generated successfully", html)
            Assert.Equal("CBC=W1 DBIL=S1 GLU=S1 SGOT=S1 SGPT=S1 TBIL=S1", site.Tests())
            Assert.Equal("CBC=Y DBIL=Y GLU=Y SGOT=Y SGPT=Y TBIL=Y", site.Tests("SMC_MARKED"))
        Next
    End Sub

    <Fact>
    Public Sub TheDeliveryTimeMovesPastASundayAndAHoliday()
        Dim today = Date.Today
        ' This is the next Sunday after today and never today itself. DayOfWeek counts Sunday as
        ' 0, so a Wednesday (3) adds 4 and a Sunday adds 7.
        Dim sunday = today.AddDays(If(today.DayOfWeek = DayOfWeek.Sunday, 7, 7 - today.DayOfWeek))
        site.Execute("DELETE FROM HOLIDAY; INSERT INTO HOLIDAY VALUES ('HO1', '" & sunday.AddDays(1).ToString("yyyy-MM-dd") & "')")
        ' The maximum duration is the minutes from midnight today to that Sunday, so the delivery
        ' time lands on the Sunday. Skipping the Sunday and the holiday Monday gives the Tuesday,
        ' two days later.
        Dim html = browser.Generate(changes:=New Dictionary(Of String, String) From {{"hdnmaxduration", CStr((sunday - today).TotalMinutes)}})
        Dim shown = Date.ParseExact(OpenBillTests.TextOf(html, "lblExpTime"), "ddd, dd-MMM-yyyy hh:mm tt", CultureInfo.InvariantCulture)
        Assert.Equal(sunday.AddDays(2), shown.Date)
    End Sub

    <Fact>
    Public Sub GeneratingRefusesNoChoiceABlankLocationAndASubTestChosenTwice()
        Dim html = browser.Generate(skip:={"GLU", "DBIL", "TBIL", "SGOT", "SGPT", "CBC"})
        Assert.Contains("ShowError('Warning','Please select a procedure')", html)

        html = browser.Generate(changes:=New Dictionary(Of String, String) From {{"GLU$txtlocation", ""}})
        Assert.Contains("ShowError('Warning','Test location cannot be blank  ');", html)

        site.Execute("INSERT INTO BILL_DETL VALUES ('1001', '4', 'GLU', '')")
        Dim form = Browser.FormOf(browser.GetPage())
        ' ToList copies the keys first, because setting entries while enumerating the dictionary's
        ' own keys would throw.
        For Each row In form.Keys.Where(Function(name) name.EndsWith("$hidsubpdcode")).ToList()
            form(row.Replace("hidsubpdcode", "ChkGenSlno")) = "on"
        Next
        form("btSave") = " Generate "
        Assert.Contains("There are duplicate procedures selected for sample generation", browser.PostBack(form))
        ' The refusal leaves every test without a number, both GLU entries included.
        Assert.Equal("CBC= DBIL= GLU= GLU= SGOT= SGPT= TBIL=", site.Tests())
    End Sub
End Class
