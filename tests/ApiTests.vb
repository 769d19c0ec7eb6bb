''' <summary>
''' Runs the built program in ProgramFolder copies against an ApiStandIn server or a DownGateway. It
''' then checks the results through Settings.ini, the log, both databases and the files the server
''' received. The tests cover clock syncing, answering retransmit requests, submitting manifests as
''' CSV, and the end-of-day list of manifests. Each test builds its own servers and folders in a
''' Using block, so ports, temp folders and databases belong to that test alone. Dispose kills the
''' server and deletes the folders even when an assertion fails.
''' </summary>
Public Class ApiTests
    ''' <summary>
    ''' A ship day before today. The tests expect the program to treat such a day as closed and to
    ''' submit its manifests.
    ''' </summary>
    Private Shared ReadOnly Yesterday As Date = Date.Today.AddDays(-1)

    ''' <summary>
    ''' Builds the lines of Settings.ini: shipper and workstation 1 under [Ship From], then the
    ''' given Key=Value lines under [SystemTime]. For example, Settings("100001", "MinuteOffSet=20")
    ''' gives five lines.
    ''' </summary>
    Private Shared Function Settings(Shipper As String, ParamArray SystemTime As String()) As String()
        Return {"[Ship From]", "Workstation=1", "Shipper #=" & Shipper, "[SystemTime]"}.Concat(SystemTime).ToArray()
    End Function

    <Fact>
    Public Sub ServerClockIsSyncedOrRetried()
        Using Api As New ApiStandIn("100001"), Folder As New ProgramFolder(Api.Url)
            ' A day in the past, in month/day/year form with a 12-hour clock, so the run is
            ' expected to sync again.
            Dim Earlier = Date.Now.AddDays(-1).ToString("MM/dd/yyyy hh:mm:ss tt")
            Folder.Write("Settings.ini", Settings("100001", "LastSync=" & Earlier, "Acknowledged=" & Earlier, "MinuteOffSet=20"))
            Assert.Contains("Internet - Ok", Folder.Run())
            Dim Ini = Folder.Read("Settings.ini")
            Assert.Matches("LastSync=" & Date.Today.ToString("MM/dd/yyyy"), Ini)
            ' The server reports this machine's own clock, so the offset should come out 0 or 1
            ' minute, allowing for rounding. The regex also requires the line to end right after
            ' that digit.
            Assert.Matches("MinuteOffSet=[01]\r?\n", Ini)
            Assert.DoesNotContain("Acknowledged", Ini)

            ' ManifestApi answers a shipper it does not serve with a failure body and status 200.
            ' The program is then expected to set Retry a week ahead and write no LastSync.
            Folder.Write("Settings.ini", Settings("999999"))
            Folder.Run()
            Ini = Folder.Read("Settings.ini")
            Assert.Contains("Retry=" & Date.Today.AddDays(7).ToString("MM/dd/yyyy"), Ini)
            Assert.DoesNotContain("LastSync", Ini)
        End Using
    End Sub

    <Fact>
    Public Sub RetransmitRequestsAreAnsweredOnceADay()
        ' A requested date with no packages. Its retransmissions are still expected: one for
        ' 100001 and one for each shipper in ValidShipNo, all with sequence 0. The NULL row in
        ' ValidShipNo adds no retransmission.
        Dim Empty = Date.Today.AddDays(-5)
        Using Api As New ApiStandIn($"100001={Date.Today:yyyy-MM-dd},{Empty:yyyy-MM-dd}"), Folder As New ProgramFolder(Api.Url)
            Folder.AddPackage("P1", ProgramFolder.Today, "200001")
            Folder.Exec("MideDexShip", "INSERT INTO ValidShipNo VALUES ('200009'), (NULL)")
            Folder.Run()

            ' Day, bill-to shipper and sequence are joined into one text, so the whole set can be
            ' checked as a single ordered list.
            Dim Retrans = Folder.Rows("Manifest", "SELECT strftime('%Y-%m-%d', ShipDate) || ' ' || BillToShipper || ' ' || Sequence AS Row, TransmitID, FileName " &
                                      "FROM ElectronicTransmissions WHERE TransmitType='RetransManifest' AND ShipFromShipper='100001' AND Completed IS NOT NULL ORDER BY Row")
            Assert.Equal({$"{Empty:yyyy-MM-dd} 100001 0", $"{Empty:yyyy-MM-dd} 200009 0", $"{Date.Today:yyyy-MM-dd} 200001 1"}, Retrans.Rows.Cast(Of DataRow)().Select(Function(r) r("Row")))
            ' Today's package P1 should now carry the TransmitID of its retransmission, which is
            ' row 2 in this order.
            Assert.Equal(Retrans.Rows(2)("TransmitID"), Folder.Rows("MideDexShip", "SELECT TransmitID FROM PendingHeader").Rows(0)(0))
            ' Every completed retransmission must have reached the server, and no other file may
            ' have.
            Assert.Equal(Retrans.Rows.Cast(Of DataRow)().Select(Function(r) r("FileName")).OrderBy(Function(f) f), Api.Files())
            Assert.Contains("P1", File.ReadAllText(Path.Combine(Api.Received, Retrans.Rows(2)("FileName"))))

            ' A second run on the same day gets the same dates from the server. It must add no
            ' retransmission, and the new package P2 goes out as an ordinary PendingManifest.
            Folder.AddPackage("P2", ProgramFolder.Today, "200001")
            Folder.Run()
            Assert.Equal(3L, Folder.Rows("Manifest", "SELECT count(*) FROM ElectronicTransmissions WHERE TransmitType='RetransManifest'").Rows(0)(0))
            Assert.Equal("PendingManifest", Folder.Rows("MideDexShip", "SELECT TransmitType FROM PendingHeader WHERE Barcode='P2'").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub ManifestsAreSentAsCsvOrLeftOpenOnAnError()
        ' One package setup is run in three folders. Folder has the right key. Refused has key
        ' WRONG, which the server answers with 401. Behind points at a DownGateway.
        Using Api As New ApiStandIn("100001"), Folder As New ProgramFolder(Api.Url), Refused As New ProgramFolder(Api.Url, "WRONG"),
              Gateway As New DownGateway, Behind As New ProgramFolder(Gateway.Url)
            For Each Program In {Folder, Refused, Behind}
                Program.AddPackage("C1", Yesterday.ToString("yyyy-MM-dd 00:00:00"), "200001")
                ' Void:=True stores 1 in the Void column. The voided package's file is expected to
                ' end in V and the other package's file in P.
                Program.AddPackage("C2", Yesterday.ToString("yyyy-MM-dd 00:00:00"), "200002", Void:=True)
                Program.Run()
            Next

            Dim Sent = Folder.Rows("Manifest", "SELECT FileName FROM ElectronicTransmissions WHERE TransmitType LIKE 'Pending%' AND Completed IS NOT NULL ORDER BY FileName")
            Assert.Equal(2, Sent.Rows.Count)
            ' Expected name: ship-from shipper, bill-to shipper, ship date, a 14-digit stamp, any
            ' text, then sequence 001 and P.
            Assert.Matches("^100001_200001_" & Yesterday.ToString("yyyyMMdd") & "_\d{14}_.*_001P\.csv$", Sent.Rows(0)(0))
            Assert.Matches("^100001_200002_.*_001V\.csv$", Sent.Rows(1)(0))
            Dim Csv = File.ReadAllText(Path.Combine(Api.Received, Sent.Rows(0)(0)))
            ' Every CSV field is quoted. The file starts with 1, the ship-from shipper and its
            ' name, and holds AddPackage's reference "PO C1", weight 2.5 and barcode. It ends with
            ' the ship date, the bill-to shipper and "0".
            Assert.StartsWith("""1"",""100001"",""Mide Dex"",", Csv)
            Assert.Contains("""PO C1"","""","""","""",""2.5"","""","""","""",""C1"",""0"",""0"",""1"",", Csv)
            Assert.EndsWith($"""{Yesterday:MM/dd/yyyy}"",""200001"",""0""", Csv)

            ' When the server refuses the key, no transmission may be completed, and the log must
            ' record the HTTP status.
            Assert.Equal(0L, Refused.Rows("Manifest", "SELECT count(*) FROM ElectronicTransmissions WHERE Completed IS NOT NULL").Rows(0)(0))
            Assert.Contains("--- Transmit Manifest Error --- ", Refused.Read("ElectronicManifestLog.txt"))
            Assert.Contains(" - Error Code: Unauthorized", Refused.Read("ElectronicManifestLog.txt"))

            ' An error page that is no JSON is logged, and the run goes on to its end.
            Assert.Equal(0L, Behind.Rows("Manifest", "SELECT count(*) FROM ElectronicTransmissions WHERE Completed IS NOT NULL").Rows(0)(0))
            Assert.Contains("<h1>502 Bad Gateway</h1>", Behind.Read("ElectronicManifestLog.txt"))
            Assert.Contains("----------------END---------------", Behind.Read("ElectronicManifestLog.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub EndOfDayListsTheDaysManifests()
        Using Api As New ApiStandIn("100001"), Folder As New ProgramFolder(Api.Url)
            Folder.AddPackage("C1", Yesterday.ToString("yyyy-MM-dd 00:00:00"), "200001")
            ' An AUTO-EOD row from three days ago for the same pair of shippers, with the
            ' placeholder TransmitID 'NONE'.
            Folder.Exec("Manifest", "INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime,ShipDate,ShipFromShipper,BillToShipper) " &
                        $"VALUES ('NONE','AUTO-EOD','{ProgramFolder.Today}','{Date.Today.AddDays(-3):yyyy-MM-dd} 00:00:00','100001','200001')")
            Folder.Run()

            Dim Rows = Folder.Rows("Manifest", "SELECT TransmitType, FileName, Sequence FROM ElectronicTransmissions WHERE Completed IS NOT NULL ORDER BY TransmitType")
            Assert.Equal({"AUTO-EOD", "PendingManifest"}, Rows.Rows.Cast(Of DataRow)().Select(Function(r) r("TransmitType")))
            ' The AUTO-EOD file must end in _002A and have sequence -2. Its whole content is the
            ' quoted name of the day's PendingManifest file.
            Assert.EndsWith("_002A.csv", Rows.Rows(0)("FileName"))
            Assert.Equal(-2L, Rows.Rows(0)("Sequence"))
            Assert.Equal($"""{Rows.Rows(1)("FileName")}""", File.ReadAllText(Path.Combine(Api.Received, Rows.Rows(0)("FileName"))))
            ' After the run, no row may keep TransmitID 'NONE'.
            Assert.Equal(0L, Folder.Rows("Manifest", "SELECT count(*) FROM ElectronicTransmissions WHERE TransmitID='NONE'").Rows(0)(0))
        End Using
    End Sub
End Class
