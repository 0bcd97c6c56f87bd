' The rules that the jobs rest on, each at its edges.
Public Class RuleTests
    <Fact>
    Sub AutoFreezeTakesDuesFromFzdaysOnAndAboveFzamt()
        Reset()
        ' On the day and above the amount; a day short; on the amount; exempt; cleared cheques; an uncleared one.
        For Each code In {"A", "B", "C", "D", "E", "F"}
            ' D gets zero for both values, which makes it the exempt case; every other code gets
            ' 180 and 1000, the limits its dues below sit at, just under or just over.
            Customer("Brnmasters", code, "01", If(code = "D", 0, 180), If(code = "D", 0, 1000), 99999)
        Next
        Insert("Brnmasters", "age_dr", {"01", "A", DaysAgo(180), "1001"}, {"01", "B", DaysAgo(179), "5000"}, {"01", "C", DaysAgo(180), "1000"}, {"01", "D", DaysAgo(400), "5000"})
        ' Uncleared cheques count only when the last field is "T": E at 1001 and 180 days
        ' qualifies, while F's 5000 at 200 days is marked "F" and is ignored.
        Insert("Brnmasters", "permdccd", {"01", "E", DaysAgo(180), "1001", "T"}, {"01", "F", DaysAgo(200), "5000", "F"})
        JobTests.Branch01().Button1_Click(New Object, New EventArgs)
        ' Only A (exactly 180 days, 1001 > 1000) and E pass; B is one day short, C equals the
        ' amount rather than exceeding it, and D is exempt despite 400 days and 5000.
        Assert.Equal({"A", "E"}, Values("Brnmasters", "select repcode from freeze order by repcode"))
    End Sub

    <Fact>
    Sub StockReturnLevel1IsFourToTenDaysAndLevel2Beyond()
        Reset()
        Customer("Brnmasters", "C006", "01", 180, 1000)
        Insert("Brnmasters", "titledet", {"ISBN1", "10", "10"})
        Insert("Brnmasters", "invdet01", {"C006", "ISBN1", "1", "R3", DaysAgo(3), "5", "100", "10"}, {"C006", "ISBN1", "1", "R10", DaysAgo(10), "5", "100", "10"},
               {"C006", "ISBN1", "1", "R11", DaysAgo(11), "5", "100", "10"})
        Dim ageing = JobTests.Branch01()
        ageing.StkrtnAlertRBH3Days(JobTests.Level1, "1")
        ageing.StkrtnAlertRBH3Days(JobTests.Level2, "2")
        Dim level1 = MailAbout("Raised But Not Authorized Even After 3 Days")
        Dim level2 = MailAbout("Raised But Not Authorized Even After 10 Days")
        ' Exactly 10 days still falls in level 1, 11 moves to level 2, and 3 days is in neither.
        Assert.Contains(Cell("R10"), level1.Body)
        Assert.DoesNotContain(Cell("R11"), level1.Body)
        Assert.DoesNotContain(Cell("R3"), level1.Body)
        Assert.Contains(Cell("R11"), level2.Body)
        Assert.DoesNotContain(Cell("R10"), level2.Body)
        Assert.Equal("stock@lanvador.example", level1.Cc)
        ' Level 2 copies the stock address plus two more recipients.
        Assert.Equal("stock@lanvador.example, rm@lanvador.example, head1@lanvador.example", level2.Cc)
    End Sub

    ' yearst in 2025: the archive years are Brnmasters2425 and Brnmasters2324, not Brnmasters2526.
    <Fact>
    Sub ArchiveYearsFollowYearst()
        Reset()
        Query("Brnmasters", "update curloc set yearst='2025-04-01'")
        Insert("Brnmasters", "custmast(custcode,offcode,name,typcust)", {"C012", "01", "In 2324", "1"}, {"C013", "01", "In 2526", "1"})
        Insert("Brnmasters2324", "artrans", {"01", "C012", DaysAgo(100)})
        Insert("Brnmasters2526", "artrans", {"01", "C013", DaysAgo(100)})
        JobTests.Branch01().CustNoTrnsFrzAbv18Mths_Click(New Object, New EventArgs)
        ' C012's 100-day-old entry in the archive year counts as activity; C013's sits in
        ' Brnmasters2526, which is not read, so C013 is frozen.
        Assert.Equal({"C013"}, Values("Brnmasters", "select repcode from freeze"))
    End Sub
End Class
