' One test for each job of the two programs: the jobs that run at any hour through a run of the
' program's start, the morning and Monday jobs through the calls that ConnectModule.main makes.
Public Class JobTests
    ''' <summary>
    ''' The translator turns each DATEDIFF(day,...) into the Prelude's datediff('day',...), which
    ''' subtracts the two dates, so Level1 keeps retreqdt values 4 to 10 days before today:
    ''' DaysAgo(7) gives 7, inside the window, while Level2 keeps those older than 10.
    ''' </summary>
    Public Const Level1 As String = "and DATEDIFF(day,retreqdt,getdate())>3 and DATEDIFF(day,retreqdt,getdate())<=10"
    Public Const Level2 As String = "and DATEDIFF(day,retreqdt,getdate())>10"

    Public Shared Function Branch01() As Ageing210Sch
        Return New Ageing210Sch With {.MCurloc = "01"}
    End Function

    <Fact>
    Sub AutoFreezeFreezesTheOverdueCustomer()
        Reset()
        Customer("Brnmasters", "C001", "01", 180, 1000, 5000)
        Customer("Brnmasters", "C002", "01", 180, 1000, 5000)
        ' Both customers owe 5000 against fzdays 180 and fzamt 1000 and differ only in the age of
        ' their debit: 200 days for C001, past 180, and 10 days for C002, so only C001 is expected
        ' in freeze.
        Insert("Brnmasters", "age_dr", {"01", "C001", DaysAgo(200), "5000"}, {"01", "C002", DaysAgo(10), "5000"})
        Run("FreezeUnfreeze.exe")
        Dim frozen = Query("Brnmasters", "select repcode,letternum,remarks from freeze")
        Assert.Equal(1, frozen.Rows.Count)
        Assert.Equal("C001", frozen.Rows(0)("repcode"))
        Assert.Equal("AC:4739/15-1-14", frozen.Rows(0)("letternum"))
        Assert.Equal("AUTO FREEZE - EXCEEDING 180 + DAYS OVERDUE CUSTOMERS FOR AN AMOUNT OF Rs. 1000/- AND ABOVE", frozen.Rows(0)("remarks"))
        Assert.Equal(1, Query("Brnmasters", "select * from freezetrans where repcode='C001' and opcode='AUTOFREEZE' and status='FREEZE'").Rows.Count)
        ' Assert.Equal on an array also demands exactly one ERRLOGREP row whose name is like
        ' FREEZE.
        Assert.Equal({"SUCCEDED"}, Log("Brnmasters", "FREEZE"))
    End Sub

    <Fact>
    Sub AutoUnfreezeWhenTheDuesWithinUfzdaysEqualTheBalance()
        Reset()
        Customer("Brnmasters", "C003", "01", 180, 1000, 2000)
        Customer("Brnmasters", "C004", "01", 180, 1000, 5000)
        ' C003 is frozen at location 02 too, which its unfreeze at 01 leaves.
        Insert("Brnmasters", "freeze(loc,repcode,name,letternum)", {"01", "C003", "Name of C003", "AC:4739/15-1-14"}, {"01", "C004", "Name of C004", "AC:4739/15-1-14"},
               {"02", "C003", "Name of C003", "AC:4739/15-1-14"})
        ' Customer sets ufzdays to 180. C003's dues within it are the 2000 of 30 days ago, equal
        ' to its balance of 2000, so it is expected to be unfrozen. C004's are also 2000, but the
        ' 3000 debit 200 days old makes its balance 5000, so it stays frozen.
        Insert("Brnmasters", "age_dr", {"01", "C003", DaysAgo(30), "2000"}, {"01", "C004", DaysAgo(30), "2000"}, {"01", "C004", DaysAgo(200), "3000"})
        Run("FreezeUnfreeze.exe")
        ' loc+repcode relies on the Prelude's text + operator; ordering by loc puts 01C004 before
        ' the untouched 02C003.
        Assert.Equal({"01C004", "02C003"}, Values("Brnmasters", "select loc+repcode from freeze order by loc"))
        Assert.Equal(1, Query("Brnmasters", "select * from freezetrans where repcode='C003' and opcode='AUTOUNFRZ' and status='UNFREEZE'").Rows.Count)
        Assert.Equal({"SUCCEDED"}, Log("Brnmasters", "UNFREEZE"))
    End Sub

    ' C001, overdue, to be frozen, and C003, frozen before, to be unfrozen.
    Shared Sub FreezeAndUnfreeze()
        Reset()
        Customer("Brnmasters", "C001", "01", 180, 1000, 5000)
        Customer("Brnmasters", "C003", "01", 180, 1000, 2000)
        Insert("Brnmasters", "freeze(loc,repcode,name,letternum)", {"01", "C003", "Name of C003", "AC:4739/15-1-14"})
        ' These are the figures of the two tests above, where C001 is expected to be frozen and
        ' C003 unfrozen.
        Insert("Brnmasters", "age_dr", {"01", "C001", DaysAgo(200), "5000"}, {"01", "C003", DaysAgo(30), "2000"})
    End Sub

    <Fact>
    Sub TheFreezeUnfreezeReportGoesToTheDivision()
        FreezeAndUnfreeze()
        ' Each freezetrans row takes over a second, so the unfreeze step starts seconds after the freeze.
        Query("Brnmasters", "create or replace function slow_row() returns trigger language plpgsql as 'begin perform pg_sleep(1.1); return new; end';" &
              "create trigger slow_row after insert on freezetrans for each row execute function slow_row()")
        Run("FreezeUnfreeze.exe")
        Dim mail = MailAbout("Hyderabad Branch - Customers (BOOKS) Accounts Auto Freeze / Auto Unfreeze for the day")
        Assert.Equal("exec1@lanvador.example", mail.To)
        ' c001.rep@ and c003.rep@ are the fzuzrsmse values that Customer writes, head1@ is the F2
        ' user of Reset's mktuser rows, and fz@, acct@, stock@, rm@ and care@ are columns of
        ' location 01's offcode row.
        For Each address In {"fz@", "acct@", "stock@", "rm@", "head1@", "c001.rep@", "c003.rep@", "care@"}
            Assert.Contains(address & "lanvador.example", mail.Cc)
        Next
        ' Splitting on "<table" leaves the text before the first table at index 0, so tables(1) is
        ' the first table, expected to list the frozen C001, and tables(2) is the second, with the
        ' unfrozen C003.
        Dim tables = mail.Body.Split({"<table"}, StringSplitOptions.None)
        Assert.Contains(Cell("C001"), tables(1))
        Assert.Contains(Cell("C003"), tables(2))
    End Sub

    <Fact>
    Sub TheDaysFreezesAndUnfreezesReachTheOtherBranch()
        FreezeAndUnfreeze()
        ' BR02.Brnmasters names one schema both ways: the tests' InitialCatalog goes through
        ' SchemaOf("BR02.Brnmasters"), and a three-part name such as BR02.Brnmasters.dbo.freeze
        ' goes through SchemaOf("Brnmasters", "BR02"), and both give "br02.brnmasters".
        Customer("BR02.Brnmasters", "C001", "02", 180, 1000)
        Customer("BR02.Brnmasters", "C003", "02", 180, 1000)
        Insert("BR02.Brnmasters", "freeze(loc,repcode,name,letternum)", {"01", "C003", "Name of C003", "AC:4739/15-1-14"})
        Run("FreezeUnfreeze.exe")
        ' Branch 02 is expected to gain the day's freeze of C001, lose its location 01 row for
        ' C003, and record both operations in its freezetrans.
        Assert.Equal({"C001"}, Values("BR02.Brnmasters", "select repcode from freeze"))
        Assert.Equal({"AUTOFREEZE", "AUTOUNFRZ"}, Values("BR02.Brnmasters", "select opcode from freezetrans order by opcode"))
    End Sub

    <Fact>
    Sub AdvanceAlertOfTheAccountsThatGoOnHoldWithinTenDays()
        Reset()
        Customer("Brnmasters", "C005", "01", 180, 1000, 4900)
        Insert("Brnmasters", "age_dr", {"01", "C005", DaysAgo(175), "5000"})
        ' C005's 5000 debit less its 100 credit is 4900, its curbln. The debit is 175 days old
        ' against fzdays 180, so it reaches 180 days in 5, inside the ten days the subject names.
        ' C015 has a debit of the same age and no credit.
        Insert("Brnmasters", "age_cr", {"01", "C005", DaysAgo(5), "100"})
        ' C015 has no credit entries.
        Customer("Brnmasters", "C015", "01", 180, 1000, 5000)
        Insert("Brnmasters", "age_dr", {"01", "C015", DaysAgo(175), "5000"})
        Dim ageing = Branch01()
        ageing.Button1_Click(New Object, New EventArgs)
        ageing.Button2_Click(New Object, New EventArgs)
        Dim mail = MailAbout("Hyderabad Branch - BOOKS Div. Customers Would Go On Credit Hold in Next 10 Days")
        Assert.Equal("c005.rep@lanvador.example, c015.rep@lanvador.example", mail.To)
        Assert.Contains("exec1@lanvador.example", mail.Cc)
        Assert.Contains(Cell("C005") & "</td><td align ='center' width= '250'> " & Cell("Name of C005"), mail.Body)
        Assert.Contains(Cell("4,900.00"), mail.Body)
        Assert.Contains(Cell("C015"), mail.Body)
        ' 10 and 11 are the two sbucode codes of the BOOKS division that Reset inserts.
        Assert.Equal({"10,11-SUCCEDED"}, Log("Brnmasters", "ADV FREEZE"))
    End Sub

    <Fact>
    Sub StockReturnRequisitionsNotAuthorised()
        Reset()
        Customer("Brnmasters", "C006", "01", 180, 1000)
        Insert("Brnmasters", "titledet", {"ISBN1", "10", "10"})
        Insert("Brnmasters", "invdet01", {"C006", "ISBN1", "1", "R1", DaysAgo(7), "5", "100", "10"})
        ' The invdet01 row dated DaysAgo(7) falls inside Level1's window, and the expected 450.00
        ' matches 5 × 100 less 10 per cent.
        Branch01().StkrtnAlertRBH3Days(Level1, "1")
        Dim mail = MailAbout("Stock Return Requisitions (BOOKS) Raised But Not Authorized Even After 3 Days")
        Assert.Equal("exec1@lanvador.example", mail.To)
        Assert.Equal("stock@lanvador.example", mail.Cc)
        Assert.Contains(Cell("R1"), mail.Body)
        Assert.Contains(Cell("450.00"), mail.Body)
        Assert.Equal({"SUCCEDED"}, Log("Brnmasters", "StkRTNRBH3Days"))
    End Sub

    <Fact>
    Sub AuthorisedStockReturnsWithoutTheirDocument()
        Reset()
        Customer("Brnmasters", "C007", "01", 180, 1000)
        Insert("Brnmasters", "titledet", {"ISBN1", "10", "10"})
        Insert("Brnmasters", "invdet01", {"C007", "ISBN1", "1", "R3", DaysAgo(7), "5", "100", "10"})
        ' The stkrtnrem row is dated 5 days ago, and the mail is expected to show that date in
        ' dd/MM/yyyy form.
        Insert("Brnmasters", "stkrtnrem", {"R3", "LCLAPPCODE", DaysAgo(5)})
        Branch01().StkrtnAlertApp3days(Level1, "1")
        Dim mail = MailAbout("Stock Return Document (BOOKS) Not Raised Even After 3 Days of Authorization")
        Assert.Equal("stock@lanvador.example", mail.To)
        Assert.Equal("exec1@lanvador.example", mail.Cc)
        Assert.Contains(Cell("R3"), mail.Body)
        Assert.Contains(Cell(Today.AddDays(-5).ToString("dd/MM/yyyy")), mail.Body)
        Assert.Equal({"SUCCEDED"}, Log("Brnmasters", "StkRTNAPP3Days"))
    End Sub

    <Fact>
    Sub CustomersWithoutTransactionsFor18MonthsAreFrozen()
        Reset()
        ' Customer is not used here because it writes typcust 2. C011's artrans entry in the 2526
        ' archive, 100 days old, is well inside 18 months, so only C010 is expected to be frozen.
        Insert("Brnmasters", "custmast(custcode,offcode,name,typcust)", {"C010", "01", "Idle One", "1"}, {"C011", "01", "Busy One", "1"})
        Insert("Brnmasters2526", "artrans", {"01", "C011", DaysAgo(100)})
        Branch01().CustNoTrnsFrzAbv18Mths_Click(New Object, New EventArgs)
        Dim frozen = Query("Brnmasters", "select repcode,letternum from freeze")
        Assert.Equal(1, frozen.Rows.Count)
        Assert.Equal("C010", frozen.Rows(0)("repcode"))
        Assert.Equal("AC:0477/10-7-2015", frozen.Rows(0)("letternum"))
        Assert.Equal(1, Query("Brnmasters", "select * from freezetrans where repcode='C010' and opcode='AUTOFREEZE'").Rows.Count)
        Dim mail = MailAbout("Customer Accounts Auto Freeze For No Transactions For Above 18 Months")
        Assert.Equal("credit.controller@lanvador.example", mail.To)
        Assert.Contains("care@lanvador.example", mail.Cc)
        Assert.Contains(Cell("C010"), mail.Body)
        Assert.Equal({"SUCCEDED"}, Log("Brnmasters", "CustNoTrnsFRZE"))
    End Sub

    <Fact>
    Sub ExecutivesApprovalCodesPendingOver180Days()
        Reset()
        Insert("Brnmasters", "custmast(custcode,offcode,name)", {"E0014", "01", "Exec Four"})
        Insert("Brnmasters", "titledet", {"ISBN1", "10", "10"})
        Insert("Brnmasters", "promote", {"E0014", "1", "ISBN1", "10", "100", "10", DaysAgo(200)})
        Insert("Brnmasters", "stkappg", {"E0014", "1", "ISBN1", "5", "100", "A"})
        Branch01().ExecAppLmtAbv180_Click(New Object, New EventArgs)
        Dim mail = MailAbout("Auto Alert on Executives (BOOKS) Approval Codes Freezing")
        Assert.Equal("credit.controller@lanvador.example", mail.To)
        Assert.Equal("president.finance@lanvador.example", mail.Cc)
        ' The expected figures match 10 × 100 = 1000.00 and, less 10 per cent, 900.00 from the
        ' promote row, and 5 × 100 = 500.00 and 450.00 from the stkappg row.
        For Each value In {"E0014", "Exec Four", "1000.00", "900.00", "500.00", "450.00"}
            Assert.Contains(Cell(value), mail.Body)
        Next
        Assert.Empty(Log("Brnmasters", "ExecAppLmtA%"))
    End Sub

    ' A routine that fails (here on a missing table) logs FAILED, and the run goes on.
    <Fact>
    Sub AFailingRoutineLogsFailedAndTheRunGoesOn()
        Reset()
        Customer("Brnmasters", "C001", "01", 180, 1000, 5000)
        Insert("Brnmasters", "age_dr", {"01", "C001", DaysAgo(200), "5000"})
        Query("Brnmasters", "drop table age_cr")
        Run("FreezeUnfreeze.exe")
        Assert.Equal({"FAILED"}, Log("Brnmasters", "UNFREEZE -%"))
        Assert.Equal({"SUCCEDED"}, Log("Brnmasters", "FREEZE"))
        Assert.Contains(Cell("C001"), MailAbout("Customers (BOOKS) Accounts Auto Freeze").Body)
    End Sub

    ' Branch 01 (this server) and 02 (BR02) each froze a CRN whose customer is at the other branch.
    Public Shared Sub CrnBranches()
        Reset()
        Insert("Brnmasters", "freeze(loc,repcode,name,crn)", {"01", "C020", "Old One", "CRNA"})
        Insert("Brnmasters", "freezetrans(opcode,loc,repcode,status,crn)", {"FREEZE", "01", "C020", "FREEZE", "CRNA"})
        Customer("Brnmasters", "C021", "01", 180, 1000, crn:="CRNB")
        Insert("BR02.Brnmasters", "freeze(loc,repcode,name,crn)", {"02", "D020", "Old Two", "CRNB"})
        Insert("BR02.Brnmasters", "freezetrans(opcode,loc,repcode,status,crn)", {"FREEZE", "02", "D020", "FREEZE", "CRNB"})
        ' C021 at 01 has CRNB, frozen at 02 through D020, and D021 at 02 has CRNA, frozen at 01
        ' through C020.
        Customer("BR02.Brnmasters", "D021", "02", 180, 1000, crn:="CRNA")
    End Sub

    <Fact>
    Sub TheCentralTablesGatherEveryBranch()
        CrnBranches()
        Run("CRNFreeze.exe")
        ' FREEZE in capitals reaches the same table as freeze, because the translator rewrites
        ' that word in any case to the quoted lower-case name.
        Assert.Equal({"C020", "D020"}, Values("CoMasters", "select repcode from FREEZE order by repcode"))
        Assert.Equal({"C020", "D020"}, Values("CoMasters", "select repcode from FREEZETRANS order by repcode"))
    End Sub

    <Fact>
    Sub EachBranchFreezesTheCentralCrnsAndLogsItsResult()
        CrnBranches()
        Insert("CoMasters", "BRNLOC", {"03", "SQLSRV"})
        Run("CRNFreeze.exe")
        Dim at01 = Query("Brnmasters", "select crn,remarks,frzrem from freeze where repcode='C021'")
        Assert.Equal({"CRNB", "CRN FREEZE", "CRNFRZ"}, at01.Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray())
        Assert.Equal("CRNA", Query("BR02.Brnmasters", "select crn from freeze where repcode='D021'").Rows(0)(0))
        Assert.Equal(1, Query("BR02.Brnmasters", "select * from freezetrans where repcode='D021' and opcode='AUTOFREEZE' and status='FREEZE'").Rows.Count)
        Assert.Equal({"01 SUCCEDED", "02 SUCCEDED", "03 NO ROWS"}, Values("CoMasters", "select loc+' '+status from ERRLOGREP where name like 'CRNFREEZE%' order by loc"))
        ' A second run adds no freeze to the customers frozen by the first.
        Run("CRNFreeze.exe")
        Assert.Equal({"C021"}, Values("Brnmasters", "select repcode from freeze where crn='CRNB'"))
        Assert.Equal({"D021"}, Values("BR02.Brnmasters", "select repcode from freezetrans where crn='CRNA'"))
    End Sub

    <Fact>
    Sub TheCrnFreezeReportGoesOut()
        CrnBranches()
        Run("CRNFreeze.exe")
        Dim mail = MailAbout("Hyderabad Branch - CRN Customers (BOOKS)")
        Assert.Equal("exec1@company.example", mail.To)
        For Each address In {"fz@lanvador.example", "rm@lanvador.example", "head1@company.example", "care@lanvador.example"}
            Assert.Contains(address, mail.Cc)
        Next
        Assert.Contains(Cell("C021") & "</td><td align ='center' width= '250'> " & Cell("Name of C021") & "</td><td align ='center' width= '250'> " & Cell("CRNB"), mail.Body)
    End Sub
End Class
