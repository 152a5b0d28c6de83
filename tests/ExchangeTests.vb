''' <summary>
''' Inter-branch exchange: internal orders through the HO store, unit master,
''' STND and IO recon, list of pending items. The branch is outside the HO pull list and has
''' no ESWEBITEMSYNC row, so only the exchange runs.
''' </summary>
Public Class ExchangeTests
    ''' <summary>
    ''' Every unit here gets this name as control's SyncNameHO through NewUnit, and WriteSettings
    ''' writes it as the branch line. The two names match, so the run is not stopped the way
    ''' GuardTests shows for differing names.
    ''' </summary>
    Private Const Branch As String = "Exchanger"

    Private Sub NewUnit(ByVal dbName As String, ByVal code As String)
        ' Each unit is its own database with Ptype WS, and its branch code doubles as the unit
        ' code that the exchange records carry as SenderUnit or ReceiverUnit.
        NewBranchDb(dbName, Branch, "WS", code)
        Exec(dbName, "insert into modulename (mCaption) values ('STNDUPLOADDOWNLOAD')")
        ' Item 7 with barcode BC7 is the one product these orders carry; the units can renumber
        ' it, as ExchangeB does, because the barcode travels with the order.
        Exec(dbName, "insert into item (Code, Barcode) values (7, 'BC7')")
    End Sub

    Private Function Posted(ByVal op As String, ParamArray fields() As String) As String()
        ' Takes the store's array for op, joins the named fields of each record with spaces, and
        ' sorts the texts, so asserts don't depend on posting order; e.g. fields SenderUnit,
        ' ReceiverUnit give "A1 B1".
        Return ReadStore()(op).Select(Function(r) String.Join(" ", fields.Select(Function(f) r(f).ToString()))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub InternalOrderTravelsThroughHoToTheOtherBranch()
        NewUnit("ExchangeA", "A1")
        ' Account 5's BranchCode B1 is the unit an order to this account is sent to.
        Exec("ExchangeA", "insert into acm (Code, Slcd, BranchCode) values (5, 'CL', 'B1')")
        ' Order 11 with StndUpDown 'P' is the pending line the first run uploads.
        Exec("ExchangeA", "insert into pordersl (Ordno, Odt, Acno, Slcd, Itemc, Qty, Rate, Mrp, OrdValue, StndUpDown) values (11, '2026-03-01', 5, 'CL', 7, 3, 2, 4, 6, 'P')")
        NewUnit("ExchangeB", "B1")
        Exec("ExchangeB", "update item set Code = 70")
        Exec("ExchangeB", "insert into acm (Code, Slcd, Altercode, BranchCode) values (9, 'CL', 'A', 'A1')")
        ' An empty store means only this run's posts are read back.
        WriteStore("{}")
        WriteSettings("ExchangeA", Branch)
        SyncOnce()
        ' Traced: sender A1 is A's unit code, receiver B1 comes from account 5, order 11, barcode
        ' BC7 from item 7, quantity 3.
        Assert.Equal({"A1 B1 11 BC7 3"}, Posted("uploadinternalIO", "SenderUnit", "ReceiverUnit", "OrderNo", "Barcode", "OrdQty"))
        Assert.Equal({"IO 11 A1 B1"}, Posted("createstndrecon", "Vtype", "Vno", "ReceiverUnit", "SenderUnit"))
        Dim line As DataRow = Rows("ExchangeA", "select StndUpDown, StndRecon from pordersl").Rows(0)
        ' After posting, the order line goes from P to U and its recon is marked Y.
        Assert.Equal("U Y", line(0) & " " & line(1))

        ' The store is left as A's run wrote it, so B's run reads A's order.
        WriteSettings("ExchangeB", Branch)
        SyncOnce()
        Dim order As DataRow = Rows("ExchangeB", "select Ordno, PorderNo, Acno, Itemc, Qty, Uid from porder").Rows.Cast(Of DataRow).Single()
        Assert.Equal("1 11 9 70 3 Internal", String.Join(" ", order.ItemArray))
        Assert.Equal("1 11 N", String.Join(" ", Rows("ExchangeB", "select OrdNo, CustOrdNo, Tag from pordercount").Rows(0).ItemArray))
        Assert.Equal(1, Scalar("ExchangeB", "select MaxOrdNo from control"))
        ' Once B has taken the order, it no longer stands in the store.
        Assert.Empty(ReadStore()("uploadinternalIO"))
    End Sub

    ' On a machine with day-first dates an order of 1 March is saved under 1 March, and the
    ' recon of a received order of 4 March is marked sent.
    <Fact>
    Public Sub DayFirstMachineSavesTheReceivedOrderAndMarksItsRecon()
        NewUnit("ExchangeD", "B1")
        Exec("ExchangeD", "insert into acm (Code, Slcd, Altercode, BranchCode) values (9, 'CL', 'A', 'A1')")
        Exec("ExchangeD", "insert into pordercount (OrdNo, Odt, Acno, Tag, CustOrdNo) values (42, '2026-03-04', 9, 'Y', '61')")
        ' The store holds a record posted by A1 for B1, so only B's import part of the exchange
        ' runs.
        WriteStore(New With {.uploadinternalIO = {New With {.SenderUnit = "A1", .ReceiverUnit = "B1", .OrderNo = 11, .Odt = "2026-03-01", .Barcode = "BC7", .OrdQty = 3, .Rate = 2, .Mrp = 4}}})
        WriteSettings("ExchangeD", Branch)
        SyncOnce("en_GB.UTF-8")
        ' date_format pins the check to 2026-03-01 whatever the locale; Itemc 7 is this unit's
        ' code for BC7.
        Assert.Equal("11 9 7 3 2026-03-01", Joined("ExchangeD", "select PorderNo, Acno, Itemc, Qty, date_format(Odt, '%Y-%m-%d') from porder", ";", " "))
        Assert.Equal("Y", Scalar("ExchangeD", "select StndRecon from pordercount where OrdNo = 42"))
    End Sub

    <Fact>
    Public Sub ReconAndPendingItemsReachHoAndAreMarkedSent()
        NewUnit("ExchangeR", "A1")
        Exec("ExchangeR", "insert into acm (Code, Slcd, BranchCode) values (5, 'CL', 'B1')")
        Exec("ExchangeR", "insert into salepurchase1 (Vdt, Vtyp, Vno, Acno, Amt, mTime, StndRecon, StndUpDown, StndVno) values ('2026-03-02', 'SB', 21, 5, 100, '10:00', 'P', 'U', 0), ('2026-03-02', 'PB', 22, 5, 50, '10:05', 'P', '', 31)")
        ' Order 41 asks for 5 and has 2 received, so it is posted as a pending item with OrdQty 5
        ' and RecdQty 2.
        Exec("ExchangeR", "insert into porder (Ordno, Odt, Slcd, Acno, Itemc, Qty, QtyRecd, Tag) values (41, '2026-03-03', 'CL', 5, 7, 5, 2, 'Y')")
        Exec("ExchangeR", "insert into pordercount (OrdNo, Odt, Acno, Tag, CustOrdNo) values (42, '2026-03-04', 5, 'Y', '61')")
        WriteStore("{}")
        WriteSettings("ExchangeR", Branch)
        SyncOnce()
        ' The unit master is posted under the branch name.
        Assert.Equal({Branch}, Posted("createunitmaster", "lSuppName"))
        Assert.Equal({"IO-RECEIVE 61 A1 B1", "PB 31 B1 A1", "SB 21 B1 A1"}, Posted("createstndrecon", "Vtype", "Vno", "ReceiverUnit", "SenderUnit"))
        Assert.Equal({"41 A1 B1 5 2"}, Posted("createloi", "OrderNo", "ReceiverUnit", "SenderUnit", "OrdQty", "RecdQty"))
        ' All three sources are marked Y once their records reach the store.
        Assert.Equal("Y Y", String.Join(" ", Rows("ExchangeR", "select StndRecon from salepurchase1").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Assert.Equal("Y", Scalar("ExchangeR", "select StndRecon from porder"))
        Assert.Equal("Y", Scalar("ExchangeR", "select StndRecon from pordercount"))
    End Sub
End Class
