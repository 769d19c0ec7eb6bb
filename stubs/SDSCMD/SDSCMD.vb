''' <summary>
''' Stand-in for SDSCMD.exe, the shipping program's command line: a host program that can't be had here.
''' It does the one job that ElectronicManifest asks of it, the automatic end of day:
'''     SDSCMD.exe /date:yyyyMMdd /AUTO-EOD [/em /ALLOWGUI /TRANSMITID:id]
''' In the MideDexShip.mdb and Manifest.mdb beside it, it adds an AUTO-EOD transmission for each pair of
''' BFShipperNo and ShipperNo among that day's pending packages, then moves the day's packages from the
''' pending tables into the history tables, as a closed day's shipments are kept. It reports each package it closes.
''' </summary>
Module SDSCMD
    ReadOnly PendingToHistory As String(,) = {{"PendingShipTo", "ShipTo"}, {"PendingShipFrom", "ShipFrom"},
        {"PendingCharges", "Charges"}, {"PendingReferences", "[References]"}, {"PendingHeader", "[Header]"}}

    Function Main(Args As String()) As Integer
        Dim DateArg = Args.FirstOrDefault(Function(a) a.StartsWith("/date:", StringComparison.OrdinalIgnoreCase))
        If DateArg Is Nothing OrElse Not Args.Contains("/AUTO-EOD", StringComparer.OrdinalIgnoreCase) Then
            Console.Error.WriteLine("Usage: SDSCMD.exe /date:yyyyMMdd /AUTO-EOD")
            Return 1
        End If
        Dim Day = Date.ParseExact(DateArg.Substring(6), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        Dim DayText = Day.ToString("yyyy-MM-dd")
        Dim OfTheDay = " WHERE Barcode IN (SELECT Barcode FROM Pending.PendingHeader WHERE date(ShipDate)=@Day)"

        ' Started as "dir\SDSCMD.exe", Mono takes the folder above as the base directory: the path names this one.
        Dim Folder = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location.Replace("\", "/"))
        Dim Packages As New DataTable
        Using Manifest As New SqliteConnection("Data Source=" & Path.Combine(Folder, "Manifest.mdb"))
            Manifest.Open()
            Run(Manifest, "ATTACH DATABASE @Path AS Pending", "@Path", Path.Combine(Folder, "MideDexShip.mdb"))
            Using Transaction = Manifest.BeginTransaction()
                Using Command = Sql(Manifest, "SELECT Barcode, BFShipperNo, ShipperNo FROM Pending.PendingHeader WHERE date(ShipDate)=@Day", "@Day", DayText)
                    Call New SqliteDataAdapter(Command).Fill(Packages)
                End Using
                For Each Pair As DataRow In Packages.DefaultView.ToTable(True, "BFShipperNo", "ShipperNo").Rows
                    Run(Manifest, "INSERT INTO ElectronicTransmissions (TransmitID, TransmitType, ShipDate, ShipFromShipper, BillToShipper, CreatedTime) " &
                        "VALUES (@ID, 'AUTO-EOD', @ShipDate, @ShipFrom, @BillTo, @Now)", "@ID", Guid.NewGuid().ToString().ToUpper(),
                        "@ShipDate", Day.ToString("yyyy-MM-dd HH:mm:ss"), "@ShipFrom", Pair("BFShipperNo"), "@BillTo", Pair("ShipperNo"),
                        "@Now", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Next
                For Table = 0 To PendingToHistory.GetUpperBound(0)
                    Run(Manifest, $"INSERT INTO {PendingToHistory(Table, 1)} SELECT * FROM Pending.{PendingToHistory(Table, 0)}" & OfTheDay, "@Day", DayText)
                    Run(Manifest, $"DELETE FROM Pending.{PendingToHistory(Table, 0)}" & OfTheDay, "@Day", DayText)
                Next
                Transaction.Commit()
            End Using
            For Each Package As DataRow In Packages.Rows
                Console.WriteLine($"Package {Package("Barcode")} from {Package("BFShipperNo")} to {Package("ShipperNo")}: closed on {Day:MM/dd/yyyy}")
            Next
        End Using
        Return 0
    End Function

    Function Sql(Connection As SqliteConnection, Text As String, ParamArray NamesAndValues As Object()) As SqliteCommand
        Sql = New SqliteCommand(Text, Connection)
        For i = 0 To NamesAndValues.Length - 1 Step 2
            Sql.Parameters.AddWithValue(NamesAndValues(i), NamesAndValues(i + 1))
        Next
    End Function

    Sub Run(Connection As SqliteConnection, Text As String, ParamArray NamesAndValues As Object())
        Using Command = Sql(Connection, Text, NamesAndValues)
            Command.ExecuteNonQuery()
        End Using
    End Sub
End Module
