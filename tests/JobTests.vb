Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One test a job of the program, as ../shared/JOBS.md lists them, with the branches it rests on.</summary>
Public Class JobTests
    ' Mono under icewm now and then withdraws the window that the tray's double-click shows, and its
    ' tray icon with it; a test of the tray then starts the program again.
    Private Const TrayAttempts = 3
    ''' <summary>
    ''' Seed rows for every test: customer code C1 maps to account 7, which porder's Acno shows in
    ''' the first test; items 101 to 103 exist; control starts at 100, so the first imported order
    ''' gets Ordno 101.
    ''' </summary>
    Private Const Rows = "insert into info values (null); insert into acm values (7, 'Chemist', 'CL', 'C1', 'A'); insert into item values (101); insert into item values (102); insert into item values (103); insert into control values (100);"

    ''' <summary>
    ''' Puts the given orders under branch B1, the branch code that ServerDetail writes by default,
    ''' so the program asks for exactly these.
    ''' </summary>
    Private Shared Function Orders(ParamArray orderList() As String) As String
        Return "{""B1"": [" & String.Join(",", orderList) & "]}"
    End Function

    ''' <summary>
    ''' Every order is dated 2026-12-14 and every item has quantity 2; item codes go as strings, so
    ''' malformed ones such as +101 or 10A reach the program as sent.
    ''' </summary>
    Private Shared Function Order(ByVal refNo As String, ByVal customer As String, ParamArray itemCodes() As String) As String
        Return "{""c2RefNo"": """ & refNo & """, ""orderDate"": ""2026-12-14T10:30:00"", ""custCode"": """ & customer & """, ""items"": [" & String.Join(",", itemCodes.Select(Function(code) "{""itemCode"": """ & code & """, ""itemQty"": 2}")) & "]}"
    End Function

    ''' <summary>
    ''' Five orders trace the import: A lands whole as Ordno 101; B keeps only item 103 as Ordno 102
    ''' and logs 999; C's customer C9 has no account and D's reference already sits in PorderCount
    ''' as 50, so neither is written; E has only 10A and is logged. All five are still reported, and
    ''' each new PorderCount row gets 15-Dec-26, the day after Dayenddate.
    ''' </summary>
    <Fact>
    Public Sub ImportWritesEachOrderOnceAndSkipsWhatFails()
        Using shop As New Shop(Rows & " update info set Dayenddate = '2026-12-14'; insert into PorderCount (OrdNo, Ordtype, CustOrdNo) values (50, 'DaldaVio', 'D');",
                               Orders(Order("A", "C1", "101", "102"), Order("B", "C1", "+101", "10A", "999", "103"), Order("C", "C9", "101"), Order("D", "C1", "101"), Order("E", "C1", "10A")))
            shop.StartProgram()
            Assert.True(Shop.WaitFor(Function() shop.Reported() = "A,B,C,D,E"))
            Assert.Equal({"101|A|7|101|2", "101|A|7|102|2", "102|B|7|103|2"}, shop.Query("select Ordno, PorderNo, Acno, Itemc, Qty from porder order by Ordno, Itemc"))
            Assert.Equal({"50|D|", "101|A|15-Dec-26", "102|B|15-Dec-26"}, shop.Query("select OrdNo, CustOrdNo, DayEndDate from PorderCount order by OrdNo"))
            Assert.Equal({"102"}, shop.Query("select maxordno from control"))
            Assert.Contains("Item-999", shop.ErrLog("Errlog_Invalid_ItemB.txt").Single())
            Assert.Contains("Item-10A", shop.ErrLog("Errlog_Invalid_ItemE.txt").Single())
        End Using
    End Sub

    ''' <summary>
    ''' The trigger makes the PorderCount insert fail; porder staying empty and maxordno staying at
    ''' 100 show that the order's other writes roll back with it, and A stays unreported.
    ''' </summary>
    <Fact>
    Public Sub FailedInsertRollsBackAndLeavesTheOrderPending()
        Using shop As New Shop(Rows & " create trigger refuse before insert on PorderCount begin select raise(fail, 'refused'); end;", Orders(Order("A", "C1", "101")))
            shop.StartProgram()
            Assert.True(Shop.WaitFor(Function() shop.ErrLog("Errlog_InsertA.txt").Length = 1))
            ' The pause leaves time for any later write or report to show up before the checks.
            Thread.Sleep(2000)
            Assert.Empty(shop.Query("select * from porder"))
            Assert.Equal({"100"}, shop.Query("select maxordno from control"))
            Assert.Equal("", shop.Reported())
        End Using
    End Sub

    ''' <summary>
    ''' Order X has no items, so the order service answers 404 and the program logs the status and
    ''' body. The data file is then given Y; the Download button imports it at once instead of
    ''' waiting out the five-minute interval, and with info's Dayenddate null the new PorderCount
    ''' row takes today's date.
    ''' </summary>
    <Fact>
    Public Sub DownloadButtonImportsAtOnceAfterAServiceError()
        For attempt = 1 To TrayAttempts
            Using shop As New Shop(Rows, Orders(Order("X", "C1")))
                shop.StartProgram()
                Assert.True(Shop.WaitFor(Function() shop.ErrLog("Errlog_Dwnld*.txt").Length = 1))
                Assert.StartsWith("404" & vbCrLf & "{""response"":{""error"":", shop.ErrLog("Errlog_Dwnld*.txt")(0))
                File.WriteAllText(Path.Combine(shop.Folder, "orders.json"), Orders(Order("Y", "C1", "101"), Order("X", "C1")))
                If Not Shop.DoubleClickTray() Then Continue For
                Thread.Sleep(3000)
                Shop.Click("Download")
                ' For example, 14 December 2026 formats as 14-Dec-26, the form that DayEndDate
                ' holds.
                Dim today = Date.Today.ToString("dd-MMM-yy", CultureInfo.InvariantCulture)
                ' Only Y may be in PorderCount; X stays pending but, having no items, is never
                ' written.
                Assert.True(Shop.WaitFor(Function() shop.Query("select CustOrdNo, DayEndDate from PorderCount").SequenceEqual({"Y|" & today}), 10))
                Shop.Click("Click To Minimize")
                ' Clicking Click To Minimize must hide the window again, which the Download
                ' button's disappearance shows.
                Assert.True(Shop.WaitFor(Function() Not Shop.Shown("Download")))
                Return
            End Using
        Next
        Assert.Fail("The tray icon's double-click never showed the window")
    End Sub

    ''' <summary>
    ''' Three starts that must each end by themselves. In the first, nothing listens on the SQL
    ''' port, so Connect fails and a DorreTra dialog waits for OK. In the second, the database is
    ''' reached but the branch code is empty. In the third, the internet check URL has no listener,
    ''' which leaves one Errlog_Order.txt and nothing reported.
    ''' </summary>
    <Fact>
    Public Sub StartEndsWithoutDatabaseBranchCodeOrInternet()
        Using shop As New Shop(Rows, Orders(Order("A", "C1", "101")))
            ' FreePort's port has no listener, so the connection is refused.
            shop.ServerDetail("127.0.0.1," & Shop.FreePort(), "B1")
            shop.StartProgram()
            Assert.True(Shop.WaitFor(Function() Shop.Shown("DorreTra")))
            Shop.Click("OK")
            Assert.True(shop.Program.WaitForExit(10000))

            shop.ServerDetail("127.0.0.1," & shop.SqlPort, "")
            Assert.True(shop.StartProgram().WaitForExit(20000))

            shop.ServerDetail("127.0.0.1," & shop.SqlPort, "B1")
            shop.Settings("http://127.0.0.1:" & Shop.FreePort() & "/")
            Assert.True(shop.StartProgram().WaitForExit(20000))
            Assert.Single(shop.ErrLog("Errlog_Order.txt"))
            Assert.Equal("", shop.Reported())
        End Using
    End Sub

    ''' <summary>
    ''' With a one-minute interval, A is reported on the first poll. The database is then killed, so
    ''' the next poll's Connect fails and polling stops. Once the database is back with a new order
    ''' B, a wait longer than one interval must leave B unreported and PorderCount holding only A.
    ''' </summary>
    <Fact>
    Public Sub LostDatabaseStopsPollingUntilRestart()
        Using shop As New Shop(Rows, Orders(Order("A", "C1", "101")))
            shop.ServerDetail("127.0.0.1," & shop.SqlPort, "B1", "1")
            shop.StartProgram()
            Assert.True(Shop.WaitFor(Function() shop.Reported() = "A"))
            shop.SqlServer.Kill()
            shop.SqlServer.WaitForExit()
            ' The red light's label carries the message; the next tick, a minute on, finds the database back.
            Assert.True(Shop.WaitFor(Function() Shop.Xdotool("search --name ""^Failed Database Connectivity!!$""") <> "", 80))
            shop.StartSqlServer()
            File.WriteAllText(Path.Combine(shop.Folder, "orders.json"), Orders(Order("B", "C1", "101")))
            ' 65 seconds covers at least one more one-minute tick, had polling gone on.
            Thread.Sleep(65000)
            Assert.Equal("", shop.Reported())
            Assert.Equal({"101|A"}, shop.Query("select OrdNo, CustOrdNo from PorderCount"))
        End Using
    End Sub

    ''' <summary>
    ''' Without ServerDetail.txt the program shows the Server Details dialog; closing it unsaved
    ''' only brings it back, and no file is written until Save.
    ''' </summary>
    <Fact>
    Public Sub FirstStartAsksForServerDetailsUntilSaved()
        Using shop As New Shop(Rows, Orders(Order("A", "C1", "101")))
            Dim details = Path.Combine(shop.Folder, "ServerDetail.txt")
            File.Delete(details)
            shop.StartProgram()
            Assert.True(Shop.WaitFor(Function() Shop.Shown("Server Details")))
            Shop.Click("Close")
            Thread.Sleep(2000)
            Assert.True(Shop.WaitFor(Function() Shop.Shown("Server Details")))
            Assert.False(File.Exists(details))
            Dim dialog = Shop.Xdotool("search --onlyvisible --name ""^Server Details$""")
            ' Clicking at 200,20 puts focus in the first field, so typing with Tab between values
            ' fills the six fields in the order that Save writes them.
            Shop.Xdotool("mousemove --window " & dialog & " 200 20 sleep 0.3 click 1")
            For Each value In {"127.0.0.1," & shop.SqlPort, "shop", "sa", "secret", "B1", "5"}
                Shop.Xdotool("type " & value)
                Shop.Xdotool("key Tab")
            Next
            Shop.Click("Save")
            ' Saving lets the start go on with the new details, so A is downloaded and reported.
            Assert.True(Shop.WaitFor(Function() shop.Reported() = "A"))
            Assert.Equal({"127.0.0.1," & shop.SqlPort, "shop", "sa", "secret", "B1", "5"}, File.ReadAllLines(details))
        End Using
    End Sub

    ''' <summary>
    ''' The first copy runs in the tray with its window hidden. Once the window is shown, a second
    ''' start must exit within 20 seconds while the first keeps running, and the window's Exit
    ''' button ends the first.
    ''' </summary>
    <Fact>
    Public Sub SecondCopyClosesItselfAndExitEndsTheFirst()
        For attempt = 1 To TrayAttempts
            Using shop As New Shop(Rows, Orders(Order("A", "C1", "101")))
                Dim first = shop.StartProgram()
                Assert.True(Shop.WaitFor(Function() shop.Reported() = "A"))
                Assert.False(Shop.Shown("Download"))
                If Not Shop.DoubleClickTray() Then Continue For
                Assert.True(shop.StartProgram().WaitForExit(20000))
                Assert.False(first.HasExited)
                Shop.Click("Exit")
                Assert.True(first.WaitForExit(10000))
                Return
            End Using
        Next
        Assert.Fail("The tray icon's double-click never showed the window")
    End Sub
End Class
