''' <summary>
''' A program folder as a workstation holds one: a copy of the build with Settings.ini, Exceptions.ini and the
''' two databases made from the shipped schemas. Run starts the program there as its users do.
''' </summary>
Public Class ProgramFolder
    Implements IDisposable
    ''' <summary>
    ''' A new folder under the temp path for each instance. Dispose deletes it with everything in
    ''' it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "em-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Midnight today, in the text form that the databases' date columns hold.
    ''' </summary>
    Public Shared ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd 00:00:00")

    ' The internet check and the API point at a closed loopback port unless a test names another.
    Public Sub New(Optional Api As String = "http://127.0.0.1:1", Optional Key As String = "KEY")
        ' Copies every file of the test build into the new folder, including the program, its
        ' config and the .sql schemas.
        Directory.CreateDirectory(Dir)
        For Each FileName In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(FileName, Path.Combine(Dir, Path.GetFileName(FileName)))
        Next
        Dim Config = Path.Combine(Dir, "ElectronicManifest.exe.config")
        ' Points the program's internet check at the API's /status route. On the default port 1
        ' nothing listens, so the check fails.
        File.WriteAllText(Config, File.ReadAllText(Config).Replace("https://azure.status.microsoft/en-us/status", Api & "/status"))
        For Each Db In {"MideDexShip", "Manifest"}
            ' Each schema runs as one batch through Rows. Connecting creates the .mdb SQLite file.
            Exec(Db, File.ReadAllText(Path.Combine(Dir, Db & ".sql")))
        Next
        ' With System=OVERRIDE, OverrideString gives the API address and key joined by "|".
        ' Crypto.Decrypt returns its text unchanged.
        Write("Exceptions.ini", "[ElectronicManifest]", "System=OVERRIDE", $"OverrideString={Api}|{Key}", "ApiVersion=v1")
    End Sub

    Public Function Run() As String
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Dir, "ElectronicManifest.exe") & """") With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetTempPath()}
        ' Makes Mono resolve paths ignoring case and accept backslashes.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Program = Process.Start(Info)
            ' Output is read asynchronously before the wait begins. Otherwise a full output pipe
            ' could block the program while WaitForExit waits on it.
            Dim Output = Program.StandardOutput.ReadToEndAsync()
            Dim Finished = Program.WaitForExit(60000)
            If Not Finished Then Program.Kill()
            ' A run longer than 60 seconds is killed and fails the test instead of hanging it.
            Assert.True(Finished, "The program did not finish within a minute.")
            Return Output.Result
        End Using
    End Function

    Public Sub Write(FileName As String, ParamArray Lines As String())
        File.WriteAllLines(Path.Combine(Dir, FileName), Lines)
    End Sub

    Public Function Read(FileName As String) As String
        Return File.ReadAllText(Path.Combine(Dir, FileName))
    End Function

    Public Sub Exec(Db As String, Sql As String)
        ' Runs through Fill and discards any rows. INSERT and schema statements still execute,
        ' because Fill runs the whole command text.
        Rows(Db, Sql)
    End Sub

    Public Function Rows(Db As String, Sql As String) As DataTable
        Rows = New DataTable
        ' The adapter opens and closes the connection itself.
        Using Connection As New SqliteConnection("Data Source=" & Path.Combine(Dir, Db & ".mdb"))
            Call New SqliteDataAdapter(Sql, Connection).Fill(Rows)
        End Using
    End Function

    ' A package from shipper 100001, billed to BillTo, in all five pending tables.
    Public Sub AddPackage(Barcode As String, ShipDate As String, BillTo As String, Optional Void As Boolean = False, Optional TransmitID As String = Nothing)
        ' -CInt(Void) gives 1 for True, since CInt(True) is -1, and 0 for False. Without a
        ' TransmitID the last two columns are NULL; with one, the package is stamped as part of a
        ' PendingManifest. Values are spliced into the SQL text, so arguments must contain no
        ' quote.
        Exec("MideDexShip", $"INSERT INTO PendingHeader VALUES ('{Barcode}','{ShipDate}','100001','{BillTo}',{-CInt(Void)}," &
             If(TransmitID Is Nothing, "NULL,NULL);", $"'{TransmitID}','PendingManifest');") &
             $"INSERT INTO PendingShipFrom (Barcode, ShipFrom, City) VALUES ('{Barcode}','Mide Dex','Novi');" &
             $"INSERT INTO PendingShipTo (Barcode, ShipperNo, ShipName, City) VALUES ('{Barcode}','{BillTo}','Ship To {Barcode}','Flint');" &
             $"INSERT INTO PendingCharges (Barcode, Weight, HazMat) VALUES ('{Barcode}',2.5,TRUE);" &
             $"INSERT INTO PendingReferences (Barcode, Reference_1) VALUES ('{Barcode}','PO {Barcode}');")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub
End Class
