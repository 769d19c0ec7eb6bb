''' <summary>
''' Checks that a run closes past ship days through SDSCMD. Packages dated before today move from
''' MideDexShip's pending tables into Manifest's history tables, and one AUTO-EOD transmission is
''' recorded for each bill-to shipper. Packages dated today stay pending. No ApiStandIn is started,
''' so the program uses ProgramFolder's default API address, a closed loopback port.
''' </summary>
Public Class EodTests

    <Fact>
    Public Sub PastShipDayIsClosedThroughSdscmd()
        Using Folder As New ProgramFolder
            Dim Yesterday = Date.Today.AddDays(-1)
            Folder.AddPackage("A1", Yesterday.ToString("yyyy-MM-dd 00:00:00"), "200001")
            Folder.AddPackage("A2", Yesterday.ToString("yyyy-MM-dd 00:00:00"), "200002")
            ' T1 ships today, so it must stay in every pending table.
            Folder.AddPackage("T1", ProgramFolder.Today, "200001")

            Dim Output = Folder.Run()
            Assert.Contains(Yesterday.ToString("MM/dd/yyyy") & " - Pending Manifest History", Output)
            Dim Eod = Folder.Rows("Manifest", "SELECT BillToShipper, TransmitID FROM ElectronicTransmissions WHERE TransmitType='AUTO-EOD' ORDER BY BillToShipper")
            Assert.Equal(2, Eod.Rows.Count)
            For Each Row As DataRow In Eod.Rows
                Assert.Contains($"AUTO-EOD Shipper:{Row("BillToShipper")} for ShipDate: {Yesterday:MM/dd/yyyy} - Created - {Row("TransmitID")}", Output)
            Next
            Assert.Equal({"200001", "200002"}, Eod.Rows.Cast(Of DataRow)().Select(Function(r) r("BillToShipper")))

            ' The bracketed [References] is the history table's name. Trimming the brackets gives
            ' the pending table PendingReferences.
            For Each Table In {"Header", "ShipTo", "ShipFrom", "Charges", "[References]"}
                Assert.Equal("A1 A2", Folder.Rows("Manifest", $"SELECT group_concat(Barcode, ' ') FROM (SELECT Barcode FROM {Table} ORDER BY Barcode)").Rows(0)(0))
                Assert.Equal("T1", Folder.Rows("MideDexShip", $"SELECT group_concat(Barcode, ' ') FROM Pending{Table.Trim("[]".ToCharArray())}").Rows(0)(0))
            Next
            ' Both closed packages must carry the TransmitID of a PendingManifest, which shows
            ' they were manifested before the day was closed.
            Assert.Equal(2L, Folder.Rows("Manifest", "SELECT count(*) FROM [Header] JOIN ElectronicTransmissions USING (TransmitID) WHERE ElectronicTransmissions.TransmitType='PendingManifest'").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub ABusyDayIsClosedAsWell()
        Using Folder As New ProgramFolder
            ' A recursive CTE inserts 1500 headers for yesterday, B1 to B1500. All of them must
            ' reach Manifest's Header before Run's one-minute limit.
            Folder.Exec("MideDexShip", "WITH RECURSIVE N(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM N WHERE i < 1500) " &
                        $"INSERT INTO PendingHeader (Barcode, ShipDate, BFShipperNo, ShipperNo) SELECT 'B' || i, '{Date.Today.AddDays(-1):yyyy-MM-dd} 00:00:00', '100001', '200001' FROM N")
            Folder.Run()
            Assert.Equal(1500L, Folder.Rows("Manifest", "SELECT count(*) FROM [Header]").Rows(0)(0))
        End Using
    End Sub
End Class
