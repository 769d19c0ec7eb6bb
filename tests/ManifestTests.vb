''' <summary>
''' Checks today's delta manifests while there is no internet. Packages not yet stamped are expected
''' to get new PendingManifest or PendingVoid transmissions for each bill-to shipper, numbered after
''' the ones already sent. PendingHeader must then hold each package's new TransmitID and type.
''' </summary>
Public Class ManifestTests

    <Fact>
    Public Sub DeltaOfTodayBecomesPendingTransmissions()
        Using Folder As New ProgramFolder
            ' B1 is already stamped SENT, and a matching transmission with sequence 1 exists. The
            ' next transmission for 200001 is therefore expected to have sequence 2.
            Folder.AddPackage("B1", ProgramFolder.Today, "200001", TransmitID:="SENT")
            Folder.Exec("Manifest", "INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime,ShipDate,ShipFromShipper,BillToShipper,Sequence) " &
                        $"VALUES ('SENT','PendingManifest','{ProgramFolder.Today}','{ProgramFolder.Today}','100001','200001',1)")
            Folder.AddPackage("B2", ProgramFolder.Today, "200001")
            Folder.AddPackage("B3", ProgramFolder.Today, "200002", Void:=True)
            Folder.AddPackage("B4", ProgramFolder.Today, "200002")

            Dim Output = Folder.Run()
            ' ProgramFolder's default API is a closed port, so the internet check fails.
            Assert.Contains("No Internet", Output)
            Assert.Contains(Date.Today.ToString("MM/dd/yyyy") & " - Delta Manifests", Output)

            Dim Sent = Folder.Rows("Manifest", "SELECT BillToShipper || ' ' || TransmitType || ' ' || Sequence AS Row, TransmitID FROM ElectronicTransmissions " &
                                   "WHERE TransmitID<>'SENT' ORDER BY Row")
            Assert.Equal({"200001 PendingManifest 2", "200002 PendingManifest 2", "200002 PendingVoid 1"}, Sent.Rows.Cast(Of DataRow)().Select(Function(r) r("Row")))
            Dim Stamped = Folder.Rows("MideDexShip", "SELECT TransmitType, TransmitID FROM PendingHeader ORDER BY Barcode")
            Assert.Equal("SENT", Stamped.Rows(0)("TransmitID"))
            ' In barcode order, B2, B3 and B4 map to sent rows 0, 2 and 1. Sent is ordered by its
            ' Row text, where "200002 PendingManifest" sorts before "200002 PendingVoid".
            Assert.Equal({Sent.Rows(0)("TransmitID"), Sent.Rows(2)("TransmitID"), Sent.Rows(1)("TransmitID")},
                         Stamped.Rows.Cast(Of DataRow)().Skip(1).Select(Function(r) r("TransmitID")))
            Assert.Equal("PendingVoid", Stamped.Rows(2)("TransmitType"))
            For Each Row As DataRow In Sent.Rows
                Assert.Contains(" - " & Row("TransmitID").ToString, Output)
            Next
        End Using
    End Sub
End Class
