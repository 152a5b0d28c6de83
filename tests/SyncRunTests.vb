''' <summary>
''' Sync run over several branch databases: each database of ServerDetail.txt
''' is synced in turn, on every run, with values of its own. What each pass did is seen through
''' the internal orders it uploads.
''' </summary>
Public Class SyncRunTests
    Private Const Branch As String = "SyncRunner"

    Private Sub NewUnit(ByVal dbName As String, ByVal code As String, ByVal ordno As Integer, Optional ByVal exchange As Boolean = True)
        NewBranchDb(dbName, Branch, "WS", code)
        If exchange Then Exec(dbName, "insert into modulename (mCaption) values ('STNDUPLOADDOWNLOAD')")
        Exec(dbName, "insert into acm (Code, Slcd, BranchCode) values (5, 'CL', 'C1')")
        Exec(dbName, "insert into item (Code, Barcode) values (7, 'BC7')")
        NewOrder(dbName, ordno)
    End Sub

    Private Sub NewOrder(ByVal dbName As String, ByVal ordno As Integer)
        Exec(dbName, "insert into pordersl (Ordno, Odt, Acno, Slcd, Itemc, Qty, StndUpDown) values (@p0, '2026-03-01', 5, 'CL', 7, 1, 'P')", ordno)
    End Sub

    ''' <summary>The uploaded orders as sender:order, sorted.</summary>
    Private Function Sent() As String
        Return String.Join(" ", ReadStore()("uploadinternalIO").Select(Function(r) r("SenderUnit").ToString() & ":" & r("OrderNo").ToString()).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub EveryRunSyncsEachDatabaseWithItsOwnUnit()
        NewUnit("SyncRunA", "A1", 1)
        NewUnit("SyncRunB", "B1", 2)
        WriteStore("{}")
        WriteSettings("SyncRunA;SyncRunB", Branch)
        Using p As New Program
            p.Synchronise()
            Assert.Equal("A1:1 B1:2", Sent())
            NewOrder("SyncRunA", 3)
            NewOrder("SyncRunB", 4)
            p.Synchronise()
        End Using
        Assert.Equal("A1:1 A1:3 B1:2 B1:4", Sent())
    End Sub

    <Fact>
    Public Sub ExchangeRowOfTheFirstDatabaseDoesNotCarryIntoTheNext()
        NewUnit("SyncRunA", "A1", 1)
        NewUnit("SyncRunB", "B1", 2, exchange:=False)
        WriteStore("{}")
        WriteSettings("SyncRunA;SyncRunB", Branch)
        SyncOnce()
        Assert.Equal("A1:1", Sent())
        Assert.Equal("P", Scalar("SyncRunB", "select StndUpDown from pordersl"))
    End Sub
End Class
