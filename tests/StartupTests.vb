''' <summary>
''' xUnit tests that run the program inside a disposable ProgramFolder and check both the text
''' returned by Run and the ElectronicManifestLog.txt it leaves behind. Each test edits the folder's
''' ini files, databases or log between runs, so the later assertions in a test depend on the edits
''' made before them.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub MissingSettingsStopsTheRun()
        Using Folder As New ProgramFolder
            File.Delete(Path.Combine(Folder.Dir, "Settings.ini"))
            Assert.Contains("MideDexShip Settings Configuration is missing.", Folder.Run())
            Assert.Contains("MideDexShip Settings Configuration is missing.", Folder.Read("ElectronicManifestLog.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub WorkstationAndShipperNumberAreChecked()
        Using Folder As New ProgramFolder
            Folder.Write("Settings.ini", "[Ship From]", "Workstation=", "Shipper #=100001")
            Assert.Contains("Invalid Workstation", Folder.Run())
            ' The section and key are written in different case, yet the run gets past the
            ' workstation check and fails on the five-digit shipper number. The output must not
            ' mention databases, so the run stops before they are checked.
            Folder.Write("Settings.ini", "[ship from]", "WORKSTATION=1", "Shipper #=10001")
            Dim Output = Folder.Run()
            Assert.Contains("Invalid Shipper Number", Output)
            Assert.DoesNotContain("Databases", Output)
        End Using
    End Sub

    <Fact>
    Public Sub DatabasesAreFoundAndTheirVersionsChecked()
        Using Folder As New ProgramFolder
            File.Move(Path.Combine(Folder.Dir, "Manifest.mdb"), Path.Combine(Folder.Dir, "Other.mdb"))
            Assert.Contains("Databases - Not Ok", Folder.Run())
            ' Backslashes in the log become slashes, so the comparison also holds where
            ' Path.Combine builds paths with slashes.
            Assert.Contains(Path.Combine(Folder.Dir, "Manifest.mdb") & " - Not Found", Folder.Read("ElectronicManifestLog.txt").Replace("\", "/"))

            Folder.Write("Settings.ini", "[Ship From]", "Workstation=1", "Shipper #=100001", "[Database Filenames]",
                         "Manifest=" & Path.Combine(Folder.Dir, "Other.mdb"))
            ' Setting version 2.23.5 must report that a conversion is required, while 2.24.0 below
            ' is accepted.
            Folder.Exec("MideDexShip", "UPDATE MSysProperties SET Value='2.23.5'")
            Assert.Contains("Databases - Not Ok", Folder.Run())
            Assert.Contains("MideDexShip.mdb - Version:2.23.5 - Conversion Required", Folder.Read("ElectronicManifestLog.txt"))

            Folder.Exec("MideDexShip", "UPDATE MSysProperties SET Value='2.24.0'")
            Assert.Contains("Databases - Ok", Folder.Run())
            Assert.Contains("MideDexShip.mdb - Version:2.24.0 - Ok", Folder.Read("ElectronicManifestLog.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ExceptionsChooseTheApiOrDisableTheRun()
        Using Folder As New ProgramFolder
            ' Lowercase "override" is shown as "API:OVERRIDE". Loopback port 1 is expected to
            ' yield "No Internet".
            Folder.Write("Exceptions.ini", "[ElectronicManifest]", "System=override", "OverrideString=http://127.0.0.1:1|KEY", "ApiVersion=v2")
            Dim Output = Folder.Run()
            Assert.Contains("API:OVERRIDE Version:v2", Output)
            Assert.Contains("No Internet", Output)

            ' Disabled=TRUE takes priority over the override, so no API line is printed.
            Folder.Write("Exceptions.ini", "[ElectronicManifest]", "Disabled=TRUE", "System=OVERRIDE", "OverrideString=http://127.0.0.1:1|KEY")
            Output = Folder.Run()
            Assert.Contains("Electronic Manifest Disabled", Output)
            Assert.DoesNotContain("API:", Output)
        End Using
    End Sub

    <Fact>
    Public Sub LongLogIsCutToItsLastThousandLines()
        Using Folder As New ProgramFolder
            Folder.Write("ElectronicManifestLog.txt", Enumerable.Range(1, 10001).Select(Function(n) "line " & n).ToArray())
            Folder.Run()
            Dim Lines = File.ReadAllLines(Path.Combine(Folder.Dir, "ElectronicManifestLog.txt"))
            Assert.Equal("line 9002", Lines(0))
            Assert.Contains("---------------START--------------", Lines(1001))
        End Using
    End Sub
End Class
