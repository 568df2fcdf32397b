Imports System.Text.RegularExpressions

<Collection("Site")>
Public Class BarcodeTests
    Inherits SiteTest

    Public Sub New(ByVal site As SiteFixture)
        MyBase.New(site)
    End Sub

    ''' <summary>What the barcode popup's script sends: each barcode row of the page with its number of copies.</summary>
    Friend Shared Function LabelRows(ByVal html As String, ByVal ParamArray copies() As Integer) As List(Of Dictionary(Of String, String))
        ' Each match is one barcode row. Group 1 is its index N, which picks copies(N) and the
        ' hdnSampleType_N hidden field, and group 2 is its sample number. copies needs an entry
        ' for every index on the page, or the lookup throws. BmcSlno is the Bsno of BillPage. With
        ' S1 at index 0 and W1 at index 1, LabelRows(html, 3, 1) sends PrintQty 3 for S1 and 1 for
        ' W1.
        Return Regex.Matches(html, "id='txtsampleNo_(\d+)' value='([^']*)'").Cast(Of Match)().Select(Function(row) New Dictionary(Of String, String) From {
            {"BmcSlno", "1001"}, {"SampleNo", row.Groups(2).Value}, {"PrintQty", CStr(copies(CInt(row.Groups(1).Value)))},
            {"sampletype", Regex.Match(html, "id='hdnSampleType_" & row.Groups(1).Value & "' value='([^']*)'").Groups(1).Value}}).ToList()
    End Function

    ''' <summary>
    ''' One line per queued label, with its fields joined by spaces and the rows joined by '|', so a
    ''' whole queue can be compared as a single string.
    ''' </summary>
    Friend Const Queue As String = "SELECT GROUP_CONCAT(BQN_NO || ' ' || SMC_SLNO || ' ' || SAMPLETYPE || ' ' || COPIES || ' ' || SAMPLECHAR, '|') FROM BARCODE_QUEUE"

    <Fact>
    Public Sub BarCodePrintQueuesEachSampleWithItsCopies()
        Dim html = browser.Generate()
        Assert.Matches("id=""btnbarCode"" type=""button"" accesskey=""B"" value="" BarCode \[Alt\+B\] "" tabindex", html)
        ' The answer matches the BQN_NO these rows are queued under. The repeat call below is
        ' answered 2.
        Assert.Equal("1", browser.CallMethod("BarCodePrint", New With {.SubData = LabelRows(html, 3, 1)}))
        Assert.Equal("1 S1 Serum 3 BIO|1 W1 Whole Blood 1 BIO", site.Value(Queue))
        Assert.Equal("P0001 Mr.JOHN MATHEW OPB1001 45Y Male Cash OP Dr. Meera Nair SV-778 U001",
                     site.Value("SELECT PT_NO || ' ' || PTC_NAME || ' ' || BM_NO || ' ' || AGE || ' ' || GENDER || ' ' || BILLTYPE || ' ' || PTYPE || ' ' || DOC_NAME || ' ' || PTC_SERVNO || ' ' || USC_CODE FROM BARCODE_QUEUE WHERE SMC_SLNO = 'W1'"))
        ' Only the first 16 characters, up to the minute, are compared, so a difference in seconds
        ' between the two stores does not fail the test.
        Assert.Equal(site.Value("SELECT substr(SMC_DATE, 1, 16) FROM LAB_TEST WHERE TSC_PDCODESUB = 'CBC'"), site.Value("SELECT substr(SAMPLEDATE, 1, 16) FROM BARCODE_QUEUE WHERE SMC_SLNO = 'W1'"))
        Assert.Equal("2", browser.CallMethod("BarCodePrint", New With {.SubData = LabelRows(html, 1, 1)}))
    End Sub

    <Fact>
    Public Sub BarCodePrintGroupQueuesEachGroupsDefaultCopies()
        site.Execute("UPDATE LAB_PARAMETER SET LPC_BARCODEQTYFROMPG = 'Y'")
        ' Setting the parameter above is what makes the page write BarCodePopup = "Y".
        Assert.Contains("var BarCodePopup = ""Y"";", browser.Generate())
        Assert.Equal("1", browser.CallMethod("BarCodePrintGroup", New With {.SubData = "1001"}))
        ' Only the bill serial is sent here, with no copies. S1 is queued twice and W1 once, all
        ' at one copy, and W1 is under HAEM rather than BIO.
        Assert.Equal("1 S1 Serum 1 BIO|1 S1 Serum 1 BIO|1 W1 Whole Blood 1 HAEM", site.Value(Queue))
    End Sub
End Class

''' <summary>The site with LabResultBarcodeBasedonSample set to 1.</summary>
Public Class SampleBasedLabelsSite
    Inherits SiteFixture

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {{"LabResultBarcodeBasedonSample", "1"}})
    End Sub
End Class

''' <summary>
''' As a class fixture outside the "Site" collection, this class starts its own server with the
''' changed setting instead of sharing the collection's server.
''' </summary>
Public Class SampleBasedBarcodeTests
    Inherits SiteTest
    Implements IClassFixture(Of SampleBasedLabelsSite)

    Public Sub New(ByVal site As SampleBasedLabelsSite)
        MyBase.New(site)
    End Sub

    <Fact>
    Public Sub SampleBasedLabelsNameTheTestsOfTheirSample()
        Assert.Equal("1", browser.CallMethod("BarCodePrint", New With {.SubData = BarcodeTests.LabelRows(browser.Generate(), 2, 1)}))
        ' With sample-based labels, the last field lists the tests on that sample.
        Assert.Equal("1 S1 Serum 2 FBS,LFT|1 W1 Whole Blood 1 CBC", site.Value(BarcodeTests.Queue))
    End Sub
End Class
