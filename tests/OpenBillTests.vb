Imports System.Text.RegularExpressions

<Collection("Site")>
Public Class OpenBillTests
    Inherits SiteTest

    Public Sub New(ByVal site As SiteFixture)
        MyBase.New(site)
    End Sub

    ''' <summary>
    ''' Takes the text after the opening tag with that id, up to the next tag, trimmed. If no such
    ''' element exists, the result is empty.
    ''' </summary>
    Friend Shared Function TextOf(ByVal html As String, ByVal id As String) As String
        Return Regex.Match(html, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value.Trim()
    End Function

    ''' <summary>
    ''' Joins group 1 of every match with "|", trimmed, and keeps empty values as empty slots: five
    ''' blank rows and one W7 give "|||||W7".
    ''' </summary>
    Friend Shared Function All(ByVal html As String, ByVal pattern As String) As String
        Return String.Join("|", Regex.Matches(html, pattern).Cast(Of Match)().Select(Function(m) m.Groups(1).Value.Trim()))
    End Function

    <Fact>
    Public Sub OpeningABillShowsThePatientItsTestsAndItsSamples()
        Dim html = browser.GetPage()
        Assert.Equal("P0001|Mr. John Mathew|45Y 3M|Male|OPB1001|14/12/2026",
                     String.Join("|", {"Div_Patient_No", "Div_Patient_Name", "Div_Age", "Div_Gender", "Div_Bill_No", "Div_Bill_Date"}.Select(Function(id) TextOf(html, id))))
        Assert.Contains("data-allergyptno='P0001'", html)
        ' The departments must appear in this order, Biochemistry before Haematology.
        Assert.Matches("Biochemistry</a>.*Haematology</a>", html)
        Assert.Equal("Glucose Fasting|Bilirubin Direct|Bilirubin Total|SGOT|SGPT|Complete Blood Count", All(html, "_tdsubtest_\d+""[^>]*title=""([^""]*)"""))
        ' The durations follow the same row order as the sub test names above.
        Assert.Equal("120|1440|1440|1440|1440|240", All(html, "<tr data-duration='(\d+)'>"))
        Assert.Matches("background-color:#9575CD;"">\s*Lavender Top", html)
        Assert.Contains("data-value=""Fasting since 10 pm""", html)
        ' No barcode row is written until a test has a sample number.
        Assert.DoesNotContain("txtsampleNo_0", html)

        ' Stores a sample for CBC directly, as a generation would, to check how the page shows an
        ' existing number.
        site.Execute("UPDATE LAB_TEST SET SMC_SLNO = 'W7', SMC_DATE = '2026-12-14 11:00:00', SMC_MARKED = 'Y', SMC_OUTLET = 'LAB1' WHERE TSC_PDCODESUB = 'CBC'")
        html = browser.GetPage()
        Assert.Equal("|||||W7", All(html, "RptBillDetails_ctl\d+_txtSampleNo_\d+""[^>]*value=""([^""]*)"""))
        Assert.Equal("W7", All(html, "RptSample_ctl\d+_txtSampleNo_\d+""[^>]*value=""([^""]*)"""))
        Assert.Contains("id='txtsampleNo_0' value='W7'", html)
        ' The stored time is shown day-first with a 12-hour clock.
        Assert.Contains("value=""14/12/2026 11:00:00 AM""", html)
        Assert.Matches("_selWorkGroup_0""[^>]*>\s*<option value=""WG2"">Haematology Bench</option>", html)

        ' Opening by patient with no bill shows the name without its title and puts the visit
        ' number in a hidden field.
        html = browser.GetPage("SampleCollectionInterface.aspx?Pt_No=P0001&IPOP=O")
        Assert.Equal("John Mathew", TextOf(html, "Div_Patient_Name"))
        Assert.Contains("id=""hdnvisitno"" type=""hidden"" value=""V0001""", html)
    End Sub

    <Fact>
    Public Sub EachViewGroupsTheBillsTests()
        ' Y shows one row per ordered procedure, folds the liver tests into Liver Function Test
        ' and hides the sub test column.
        site.Execute("UPDATE LAB_PARAMETER SET LPC_GROUPWISEVIEW = 'Y'")
        Dim html = browser.GetPage()
        Assert.Equal("Glucose Fasting|Liver Function Test|Complete Blood Count", All(html, "class='RemarksFlag' data-value='[^']*' title='([^']*)'"))
        Assert.Matches("_thsubtest"" style=""display:none;", html)

        site.Execute("UPDATE LAB_PARAMETER SET LPC_GROUPWISEVIEW = 'G'")
        html = browser.GetPage()
        ' G shows Bilirubin as one sub group row, flagged by hdnsbgrptest = Y in the second slot,
        ' and the remaining liver tests under Liver Function Test.
        Assert.Equal("Glucose Fasting|Bilirubin|Liver Function Test|Liver Function Test|Complete Blood Count", All(html, "class='RemarksFlag' data-value='[^']*' title='([^']*)'"))
        Assert.Equal("|Y|||", All(html, "_hdnsbgrptest_\d+"" type=""hidden"" value=""([^""]*)"""))

        ' from=Sample brings back one row per sub test whatever the grouping parameter says.
        html = browser.GetPage(SiteFixture.BillPage & "&from=Sample")
        Assert.Equal("Glucose Fasting|Bilirubin Direct|Bilirubin Total|SGOT|SGPT|Complete Blood Count", All(html, "_tdsubtest_\d+""[^>]*title=""([^""]*)"""))
    End Sub

    <Fact>
    Public Sub AnOpCreditBillWithoutItsConsolidatedBillIsFlaggedAndBlockedWhenSetSo()
        Dim warning = "ShowError('Warning','Consolidate bill is not generated.');"
        Dim block = "please generate the bill to continue."
        Assert.DoesNotContain(warning, browser.GetPage())

        ' An op credit bill ('O') without OPC_SLNO gets the warning. Blocking follows only once
        ' SPC_VALUE is Y, and filling OPC_SLNO lifts the block.
        site.Execute("UPDATE BILL_MAST SET BMC_CACR = 'O'")
        Dim html = browser.GetPage()
        Assert.Contains(warning, html)
        Assert.DoesNotContain(block, html)

        site.Execute("UPDATE SYS_PARAMETER SET SPC_VALUE = 'Y'")
        html = browser.GetPage()
        Assert.Contains(block, html)
        Assert.Contains("$('input').prop('disabled',true);", html)

        site.Execute("UPDATE BILL_MAST SET OPC_SLNO = 'C1'")
        Assert.DoesNotContain(block, browser.GetPage())
    End Sub
End Class
