''' <summary>
''' Drives sample acceptance through the shared "Site" fixture, whose tests xUnit runs one at a
''' time. The tests read the acceptance list from the page HTML and call GenerateWorkNo and
''' UpdateAccept as the page's script would. They then check LAB_TEST and WORK_GROUP in the
''' database. One test follows the successful path with work numbers. The other checks refusal for
''' missing work numbers, a wrong password and a missing right, and that no test ends up accepted.
''' </summary>
<Collection("Site")>
Public Class AcceptTests
    Inherits SiteTest

    Public Sub New(ByVal site As SiteFixture)
        MyBase.New(site)
    End Sub

    ''' <summary>What the accept dialog's script sends for each row of the acceptance list, without work numbers.</summary>
    Private Shared Function AcceptRows(ByVal html As String, Optional ByVal userName As String = "", Optional ByVal password As String = "") As List(Of Dictionary(Of String, String))
        Dim form = Browser.FormOf(html)
        ' Each row's control prefix comes from a field ending in hidSmcSlno, e.g.
        ' "RptAccept$ctl00$hidSmcSlno" gives "RptAccept$ctl00$". The row's other hidden fields are
        ' read under that prefix.
        Return form.Keys.Where(Function(name) name.StartsWith("RptAccept$") AndAlso name.EndsWith("$hidSmcSlno")).Select(Function(name) name.Replace("hidSmcSlno", "")).Select(
            Function(row) New Dictionary(Of String, String) From {
                {"BmcSlno", form(row & "hidbmc_slno")}, {"Bmccnt", form(row & "hidbmccount")}, {"Pdcode", form(row & "hidMainpdcode")},
                {"Pdsubcode", form(row & "hidsubpdcode")}, {"SmcSlno", form(row & "hidSmcSlno")}, {"WorkGroupCode", form(row & "selWorkGroup")},
                {"WorkListNo", ""}, {"UserName", userName}, {"Password", password}}).ToList()
    End Function

    <Fact>
    Public Sub AcceptingSamplesGivesThemWorkNumbersAndMovesTheWorkGroupsOn()
        Dim html = browser.Generate()
        Assert.Matches("id=""btnAccept""[^>]*display:inline", html)
        Dim rows = AcceptRows(html)
        ' Sends each row's work group only. The reply items hold Code, LastNo (the work number)
        ' and LastInt (the new counter).
        Dim numbers = CType(browser.CallMethod("GenerateWorkNo", New With {.Data = rows.Select(Function(row) New With {.WorkGroupCode = row("WorkGroupCode")}).ToList()}), Object()).Cast(Of Dictionary(Of String, Object))().ToList()
        Assert.Equal("WG1 BC101 101|WG2 HM51 51", String.Join("|", numbers.Select(Function(n) n("Code") & " " & n("LastNo") & " " & n("LastInt"))))
        For Each row In rows
            ' Rows of the same work group share one work number and counter value.
            Dim number = numbers.First(Function(n) n("Code").Equals(row("WorkGroupCode")))
            row("WorkListNo") = number("LastNo")
            row("LastNo") = number("LastInt")
        Next
        Assert.Equal("Success", browser.CallMethod("UpdateAccept", New With {.Data = rows, .Worklist = "Y"}))
        ' All six tests are accepted, CBC into WG2 and the rest into WG1.
        Assert.Equal("CBC=Y WG2 HM51 DBIL=Y WG1 BC101 GLU=Y WG1 BC101 SGOT=Y WG1 BC101 SGPT=Y WG1 BC101 TBIL=Y WG1 BC101", site.Tests("SMC_ACCEPTED || ' ' || WG_CODE || ' ' || SMC_WORKNO"))
        ' The stored counters equal the numbers that were handed out.
        Assert.Equal("101 51", site.Value("SELECT GROUP_CONCAT(WGN_LASTNO, ' ') FROM (SELECT WGN_LASTNO FROM WORK_GROUP ORDER BY WG_CODE)"))
        ' Accepted samples drop out of the acceptance list.
        Assert.Empty(AcceptRows(browser.GetPage()))
    End Sub

    <Fact>
    Public Sub AcceptingRefusesMissingWorkNumbersAWrongPasswordAndAUserWithoutTheRight()
        Dim html = browser.Generate()
        ' Worklist Y with empty work numbers is refused before anything is saved.
        Assert.Equal("Please generate work order number.", browser.CallMethod("UpdateAccept", New With {.Data = AcceptRows(html), .Worklist = "Y"}))

        ' Turning on acceptance authorization makes UpdateAccept check the user name and password.
        site.Execute("UPDATE LAB_PARAMETER SET LPC_ACCEPTAUTH = 'Y'")
        Assert.Equal("Invalid user name or password", browser.CallMethod("UpdateAccept", New With {.Data = AcceptRows(html, "LABUSER", "wrong"), .Worklist = "N"}))

        ' Removing the menu right makes a correct login fail too.
        site.Execute("DELETE FROM USER_RIGHTS WHERE CMENU_UNIQUEID = 'SAMPLEACCEPTFROM_SAMPCOLL'")
        Assert.Equal("You have no Right", browser.CallMethod("UpdateAccept", New With {.Data = AcceptRows(html, "LABUSER", "lab123"), .Worklist = "N"}))
        ' No refused call accepted any test.
        Assert.Equal("CBC=N DBIL=N GLU=N SGOT=N SGPT=N TBIL=N", site.Tests("SMC_ACCEPTED"))
    End Sub
End Class
