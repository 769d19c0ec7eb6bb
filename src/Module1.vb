Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports dao

Module Module1

    ''' <summary>
    ''' AzureURL and AzureKey stay empty until Main decrypts one of the connection strings. Every
    ''' request URL in this module is built as AzureURL &amp; "/" &amp; APIVersion &amp; "/" &amp;
    ''' endpoint, and the key is sent in the Ocp-Apim-Subscription-Key header. The retransmit,
    ''' server-time and submission calls therefore only reach a server after Main's system-selection
    ''' step has run.
    ''' </summary>
    Public AzureURL As String = ""
    Public AzureKey As String = ""
    ''' <summary>
    ''' APIVersion is the path segment placed between AzureURL and each endpoint name. Main replaces
    ''' the default "v1" with the decrypted ApiVersion value from Exceptions.ini, but it reads that
    ''' value only when the System key there is not blank.
    ''' </summary>
    Public APIVersion As String = "v1"
    ''' <summary>
    ''' MachineID is read from the registry in Main, with its braces removed. TransmitManifest and
    ''' TransmitEOD copy it into TransmitMachineId when they claim a row. If neither registry lookup
    ''' succeeds, it stays empty.
    ''' </summary>
    Public MachineID As String = ""
    ''' <summary>
    ''' LastGUIDPiece is built into every manifest and EOD file name. It is the last dash-separated
    ''' group of MachineID, cut to its last five characters. It stays empty when MachineID splits
    ''' into fewer than four groups, and the file names then carry an empty segment between two
    ''' underscores.
    ''' </summary>
    Public LastGUIDPiece As String = ""
    ''' <summary>
    ''' MideDexPath is the executable's directory. Settings.ini, Exceptions.ini, the log file, the
    ''' default database files and SDSCMD.exe are all looked up relative to it.
    ''' </summary>
    Public MideDexPath As String = ""
    ''' <summary>
    ''' fw is reassigned and closed on every Log call, so no writer stays open between log writes.
    ''' </summary>
    Public fw As StreamWriter
    Public LogFile As String = ""
    ''' <summary>
    ''' DatabaseOk fills these with the resolved database paths. An INI path is used only if it
    ''' exists; otherwise the file of the default name next to the executable is used.
    ''' </summary>
    Public NetworkMideDex As String = ""
    Public NetworkManifest As String = ""
    ''' <summary>
    ''' INI holds Settings.ini, which Main requires, and Main saves it back after a time sync.
    ''' ExceptionsINI is created here even when Exceptions.ini is absent; in that case it is simply
    ''' never loaded.
    ''' </summary>
    Public INI As New IniFile
    Public ExceptionsINI As New IniFile
    ''' <summary>
    ''' ShipperNumber comes from the "Ship From" section. Main refuses to run unless it is exactly
    ''' six characters long. It becomes the shippernumber query value, and it is the ship-from and
    ''' bill-to shipper on placeholder retransmit rows.
    ''' </summary>
    Public ShipperNumber As String = ""
    Public Workstation As String = ""
    ''' <summary>
    ''' DevString and ProdString are encrypted connection strings for the two built-in systems. Main
    ''' passes the chosen one to Crypto.Decrypt along with the assembly name, splits the result on
    ''' "|", and takes element 0 as the URL and element 1 as the key.
    ''' </summary>
    Public DevString As String = "eGa2+MK9QiAKhOIh7qJZs3mSCqW9CIWNnSCmilblhjOY4EwnG3SdV3JcbOjPy/aiH6Kx3CyA7uRrTQHBAJwYHaIv2Xwg4k7g"
    Public ProdString As String = "eGa2+MK9QiAKhOIh7qJZs6ZXu3uC8l9fDSXzGlgp2MiDOzfccOb3viFP8NeEk2tKdm2jRjm/SpzgN6mne422urIzh4s/Tctr"
    Public OverrideString As String = ""
    Public ConnectionKey As String = ""

    ''' <summary>
    ''' Main runs fixed stages in order: purge and open the log, identify the machine, load and
    ''' check the settings, check the databases, honour the disable switch, and pick the target
    ''' system. Then it checks connectivity, syncs the clock, queues retransmits, builds manifest
    ''' and EOD batches, and transmits them. Any failed precondition exits early. The END banner is
    ''' written only when DatabaseOk passes. Batching runs even offline, so queued rows wait in
    ''' ElectronicTransmissions for a later run that has a connection.
    ''' </summary>
    Sub Main()
        ' LogFile must be set before PurgeLog and the first Log call, because both use it.
        MideDexPath = My.Application.Info.DirectoryPath
        LogFile = MideDexPath & "\ElectronicManifestLog.txt"


        ' Trimming happens before this run appends anything, so the new START banner is never cut.
        PurgeLog()

        Log("", True)
        Log("---------------START--------------", True)

        Log("----- " & Now.ToString("MM/dd/yyyy hh:mm:ss tt") & " -----", True)
        Log("----------------------------------", True)

        Try
            Dim key As Microsoft.Win32.RegistryKey
            ' The 64-bit registry view is tried first. If the subkey is missing, OpenSubKey
            ' returns Nothing and the following GetValue throws. That exception is swallowed,
            ' which leaves MachineID empty so the 32-bit fallback below runs.
            key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
            MachineID = key.OpenSubKey("SOFTWARE\Microsoft\SQMClient").GetValue("MachineId")
        Catch ex As Exception
        End Try

        If MachineID = "" Then
            Try
                Dim key As Microsoft.Win32.RegistryKey
                ' This is a fallback lookup under Wow6432Node in the 32-bit view. Any failure here
                ' is also swallowed, which leaves MachineID empty.
                key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                MachineID = key.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\SQMClient").GetValue("MachineId")
            Catch ex As Exception
            End Try

        End If

        ' Braces are stripped so the value splits cleanly. For example, "{A-B-C-D-123456789}"
        ' becomes "A-B-C-D-123456789".
        MachineID = Replace(MachineID, "{", "", 1, -1, CompareMethod.Text)
        MachineID = Replace(MachineID, "}", "", 1, -1, CompareMethod.Text)
        Console.Write("MachineId: " & MachineID)

        ' The last group is taken only when there are at least four dash-separated groups. For
        ' "12345678-ABCD-EF01-2345-6789ABCDEF01", ParseGuid has five elements, and the last one is
        ' "6789ABCDEF01".
        Dim ParseGuid() As String = Split(MachineID, "-", -1, CompareMethod.Text)
        If ParseGuid.Length > 3 Then
            LastGUIDPiece = ParseGuid(ParseGuid.Length - 1)
        End If
        ' Only the last five characters are kept, so "6789ABCDEF01" becomes "DEF01". A group of
        ' five characters or fewer is kept whole and is not echoed to the console.
        If Len(LastGUIDPiece) > 5 Then
            LastGUIDPiece = Right(LastGUIDPiece, 5)
            Console.WriteLine("  (" & LastGUIDPiece & ")")
        End If

        ' Without Settings.ini there is no workstation, shipper or database configuration, so the
        ' run stops before touching any database.
        If File.Exists(MideDexPath & "\Settings.ini") = True Then
            INI.Load(MideDexPath & "\Settings.ini", True)
        Else
            Console.WriteLine("MideDexShip Settings Configuration is missing.")
            Log("MideDexShip Settings Configuration is missing.", True)
            Exit Sub
        End If

        ' Exceptions.ini is optional. It carries the encrypted Disabled, System, OverrideString
        ' and ApiVersion switches read further down.
        If File.Exists(MideDexPath & "\Exceptions.ini") = True Then
            ExceptionsINI.Load(MideDexPath & "\Exceptions.ini", True)
        End If

        Workstation = INI.GetKeyValue("Ship From", "Workstation")
        ShipperNumber = INI.GetKeyValue("Ship From", "Shipper #")

        If Workstation = "" Then
            Log("Invalid Workstation", True)
            Console.WriteLine("Invalid Workstation")
            Exit Sub
        End If

        ' The length check only requires six characters; the content itself is not validated.
        If ShipperNumber.Length <> 6 Then
            Log("Invalid Shipper Number", True)
            Console.WriteLine("Invalid Shipper Number")
            Exit Sub
        End If

        Console.Write("Databases ")
        ' DatabaseOk resolves both database paths, rejects database files whose stored version is
        ' too old, and writes both connection strings into My.Settings. None of the database work
        ' after this point runs unless it returns True.
        If DatabaseOk() = False Then
            Console.WriteLine("- Not Ok")
        Else
            Console.WriteLine("- Ok")

            '-------------System must be set up BEFORE transmitting anything---------------
            If ExceptionsINI IsNot Nothing Then
                ' The Disabled value is decrypted with the assembly name and compared
                ' case-insensitively with "TRUE". A match ends the run before any batching or
                ' network traffic. Any other decrypted text is ignored.
                If ExceptionsINI.GetKeyValue("ElectronicManifest", "Disabled").Trim <> "" Then
                    If Crypto.DecryptVB6(ExceptionsINI.GetKeyValue("ElectronicManifest", "Disabled"), My.Application.Info.AssemblyName).ToUpper = "TRUE" Then
                        Console.WriteLine("Electronic Manifest Disabled")
                        Log("Electronic Manifest Disabled", True)
                        Exit Sub
                    End If
                End If
            End If

            ' The local System defaults to PRODUCTION. A decrypted System value that matches none
            ' of the three cases leaves this default in place.
            Dim System As String = "PRODUCTION"
            Dim OverrideStr As String = ""

            If ExceptionsINI IsNot Nothing Then
                If ExceptionsINI.GetKeyValue("ElectronicManifest", "System").Trim <> "" Then
                    Select Case Crypto.DecryptVB6(ExceptionsINI.GetKeyValue("ElectronicManifest", "System"), My.Application.Info.AssemblyName).ToUpper
                        Case = "PRODUCTION"
                            System = "PRODUCTION"
                        Case = "DEVELOPMENT"
                            System = "DEVELOPMENT"
                        Case = "OVERRIDE"
                            System = "OVERRIDE"
                            ' OverrideString is read still encrypted. It is decrypted only in the
                            ' OVERRIDE branch of the next Select.
                            OverrideStr = ExceptionsINI.GetKeyValue("ElectronicManifest", "OverrideString")
                    End Select

                    ' This check sits inside the System-key block, so an ApiVersion entry has no
                    ' effect when the System key is blank.
                    If ExceptionsINI.GetKeyValue("ElectronicManifest", "ApiVersion").Trim <> "" Then
                        APIVersion = Crypto.DecryptVB6(ExceptionsINI.GetKeyValue("ElectronicManifest", "ApiVersion"), My.Application.Info.AssemblyName)
                    End If

                End If
            End If

            ' Each branch decrypts to "url|key" and splits on "|". In OVERRIDE mode with no
            ' OverrideString, AzureURL and AzureKey remain empty strings.
            Select Case System.ToUpper
                Case = "PRODUCTION"
                    Dim MainArray As String() = Split(Crypto.Decrypt(ProdString, My.Application.Info.AssemblyName), "|", -1, CompareMethod.Text)
                    AzureURL = MainArray(0)
                    AzureKey = MainArray(1)
                Case = "DEVELOPMENT"
                    Dim MainArray As String() = Split(Crypto.Decrypt(DevString, My.Application.Info.AssemblyName), "|", -1, CompareMethod.Text)
                    AzureURL = MainArray(0)
                    AzureKey = MainArray(1)
                Case = "OVERRIDE"
                    If OverrideStr <> "" Then
                        Dim MainArray As String() = Split(Crypto.Decrypt(OverrideStr, My.Application.Info.AssemblyName), "|", -1, CompareMethod.Text)
                        AzureURL = MainArray(0)
                        AzureKey = MainArray(1)
                    End If
            End Select

            Console.WriteLine("API:" & System & " Version:" & APIVersion)
            Log("API:" & System & " Version:" & APIVersion, True)

            ' A failed connectivity check still lets ProcessManifest and ProcessEOD queue work
            ' locally. Only the server-time sync, RetransmitManifest and the two transmit steps
            ' are skipped.
            Dim ConnectionAvailable As Boolean = False
            Console.Write("Internet")
            ConnectionAvailable = isConnectionAvailable()
            If ConnectionAvailable = False Then
                Log("No Internet Access", True)

                Console.WriteLine(Now.ToString & " - No Internet")
            Else
                If ConnectionAvailable = True Then
                    Console.WriteLine(" - Ok")
                    Log("Internet - Ok", True)
                End If
            End If

            ' MinuteOffset is the clock skew stored by an earlier sync. A skew of 15 minutes or
            ' more in either direction forces a new sync below.
            Dim MinuteOffset As Long = 0
            If IsNumeric(INI.GetKeyValue("SystemTime", "MinuteOffset")) Then
                MinuteOffset = INI.GetKeyValue("SystemTime", "MinuteOffset")
            End If

            ' A sync is attempted only when the stored Retry date is more than 7 days in the past.
            ' Then it also needs the last sync to be over 7 days old, or no Acknowledged date, or
            ' a skew of at least 15 minutes. A missing Retry counts as 10 days ago, so it passes
            ' the first test. A missing LastSync counts as 01/01/2020, so it passes the second.
            If ConnectionAvailable = True Then

                Dim LastSync As Date
                Dim RetryValue As Date

                If IsDate(INI.GetKeyValue("SystemTime", "LastSync")) Then
                    LastSync = CType(INI.GetKeyValue("SystemTime", "LastSync"), Date)
                Else
                    LastSync = CType("01/01/2020 12:00:00 AM", Date)
                End If
                If IsDate(INI.GetKeyValue("SystemTime", "Retry")) Then
                    RetryValue = CType(INI.GetKeyValue("SystemTime", "Retry"), Date)
                Else
                    RetryValue = Now.AddDays(-10)
                End If
                If DateDiff(DateInterval.Day, RetryValue, Now) > 7 Then
                    If DateDiff(DateInterval.Day, LastSync, Now) > 7 Or Not IsDate(INI.GetKeyValue("SystemTime", "Acknowledged")) Or MinuteOffset <= -15 Or MinuteOffset >= 15 Then

                        ' GetServerTime returns midnight on 01/01/2020 for every failure, and the
                        ' first Case compares against that same value.
                        Dim SyncTime As Date = GetServerTime()

                        Select Case SyncTime
                            Case = CType("01/01/2020", Date)
                                ' On failure the sync state is cleared and Retry is set 7 days
                                ' ahead. Because the guard needs Retry to be more than 7 days in
                                ' the past, the next attempt waits about two weeks.
                                INI.RemoveKey("SystemTime", "LastSync")
                                INI.RemoveKey("SystemTime", "Acknowledged")
                                INI.RemoveKey("SystemTime", "MinuteOffset")
                                INI.SetKeyValue("SystemTime", "Retry", Now.AddDays(7).ToString("MM/dd/yyyy hh:mm:ss tt"))
                            Case Else
                                ' MinuteOffset is local time minus server time, in minutes. If the
                                ' server says 10:00 and the local clock reads 10:20, the stored
                                ' offset is 20, which is at least 15 and forces another sync on
                                ' the next run.
                                MinuteOffset = DateDiff(DateInterval.Minute, SyncTime, Now)
                                INI.SetKeyValue("SystemTime", "LastSync", Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                INI.SetKeyValue("SystemTime", "MinuteOffSet", CType(MinuteOffset, String))
                                INI.RemoveKey("SystemTime", "Acknowledged")
                                INI.RemoveKey("SystemTime", "Retry")
                        End Select

                        ' Settings.ini is written back only when a sync was attempted, whether it
                        ' succeeded or failed.
                        INI.Save(MideDexPath & "\Settings.ini")
                    End If
                End If
            End If

            ' Retransmit requests are queued before local batching. Packages they claim with a new
            ' TransmitID therefore no longer match ProcessManifest's TransmitID IS NULL filter.
            If ConnectionAvailable = True Then
                RetransmitManifest()
            End If

            ' ProcessManifest and ProcessEOD only write rows. TransmitManifest and TransmitEOD
            ' below pick up everything pending, including rows left by earlier offline runs.
            ProcessManifest()
            ProcessEOD()

            If ConnectionAvailable = True Then
                TransmitManifest()
                TransmitEOD()
            End If

            Log("", True)
            Log("----------------END---------------", True)

            Log("----- " & Now.ToString("MM/dd/yyyy hh:mm:ss tt") & " -----", True)
            Log("----------------------------------", True)
        End If

    End Sub

    ''' <summary>
    ''' Each row is turned into one CSV line, with every value wrapped in double quotes. A column
    ''' named ShipDate is reformatted as MM/dd/yyyy. The passed DataTable is disposed before
    ''' returning. When there are no rows and headers is False, the result is Nothing, which VB
    ''' treats as equal to "".
    ''' </summary>
    Private Function dtTableToCSVString(dt As DataTable, Optional headers As Boolean = True, Optional delim As String = ",") As String
        Dim sa As String
        Dim i As Integer = 0
        If headers Then
            ' Header names are joined with delim, and no line break is added after them.
            For Each x As DataColumn In dt.Columns
                If i = 0 Then
                    sa = sa & x.ColumnName
                Else
                    sa = sa & delim & x.ColumnName
                End If
                i = i + 1
            Next x
        End If
        i = 0
        For Each y As DataRow In dt.Rows
            Dim strLine As String = ""
            ' Every field is prefixed with delim, and Substring(1) later drops the first
            ' character. This assumes delim is a single character. For example, a row A,B builds
            ' ,"A","B" and ends up as "A","B".
            For Each x As DataColumn In dt.Columns
                Select Case x.ColumnName
                    Case = "ShipDate"
                        ' DateTime.Parse runs on the ShipDate cell, so a null ShipDate in a row
                        ' would throw here.
                        strLine = strLine & delim & """" & DateTime.Parse(y(x.ColumnName)).ToString("MM/dd/yyyy") & """"
                    Case Else
                        strLine = strLine & delim & """" & y(x.ColumnName).ToString & """"
                End Select
            Next x
            ' Only rows before the last one get vbCrLf, so the text has no trailing line break.
            If dt.Rows.Count - 1 = i Then
                sa = sa & strLine.Substring(1)
            Else
                sa = sa & strLine.Substring(1) & vbCrLf
            End If
            i = i + 1
        Next y
        ' The caller's table is disposed here, so callers must not use it after this call.
        dt.Dispose()
        Return sa
    End Function
    ''' <summary>
    ''' A plain request to My.Settings.AzureStatusURL serves as the connectivity test. Any exception
    ''' from GetResponse means "no connection". The Uri and WebRequest.Create calls sit outside the
    ''' Try, so a malformed URL setting throws to Main instead of returning False.
    ''' </summary>
    Public Function isConnectionAvailable() As Boolean

        ' Uri pointing to the Azure status page
        Dim objAzureUri As New Uri(My.Settings.AzureStatusURL)

        Dim objWebReq As WebRequest
        Dim objResp As WebResponse

        ' create a webrequest object 
        objWebReq = WebRequest.Create(objAzureUri)

        ' A response of any kind counts as connected. An HTTP error status raises a WebException
        ' and returns False, just like a network failure.
        Try
            'lets use the request to try to grab some response 
            objResp = objWebReq.GetResponse

            'if there is a response then I should be able to close this.... 
            objResp.Close()
            objResp = Nothing

            Return True

        Catch

            'the resp caused an error so end here...we have no connection 
            objResp = Nothing
            objWebReq = Nothing
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Both database paths are resolved, and the "MideDexShip Version" property of each database
    ''' must be at least x.23.6. For example, "1.22.9" and "1.23.5" fail, while "1.23.6" and
    ''' "1.24.0" pass. A database without that property passes with an empty version. Both
    ''' connection strings are stored only after both files pass.
    ''' </summary>
    Public Function DatabaseOk() As Boolean
        Dim ConversionRequired As Boolean = False
        NetworkMideDex = INI.GetKeyValue("Database Filenames", "MideDexShip")
        NetworkManifest = INI.GetKeyValue("Database Filenames", "Manifest")

        Dim FoundINI As Boolean = False
        ' The single-line nested If sets FoundINI only when the INI value is non-empty and the
        ' file exists; otherwise the default file name is used.
        If NetworkMideDex <> "" Then If File.Exists(NetworkMideDex) Then FoundINI = True
        If FoundINI = False Then NetworkMideDex = MideDexPath & "\MideDexShip.mdb"

        FoundINI = False
        If NetworkManifest <> "" Then If File.Exists(NetworkManifest) Then FoundINI = True
        If FoundINI = False Then NetworkManifest = MideDexPath & "\Manifest.mdb"

        ' Either database file missing ends the check before any DAO object is created.
        If File.Exists(NetworkMideDex) = False Then
            Log(NetworkMideDex & " - Not Found", True)
            Return False
        End If

        If File.Exists(NetworkManifest) = False Then
            Log(NetworkManifest & " - Not Found", True)
            Return False
        End If

        'Check Database Versions
        Dim DAOEngine As New dao.DBEngine
        ' Workspaces(0) is DAO's default workspace. Both databases are opened through it in turn.
        Dim DAOWorkSpace As dao.Workspace = DAOEngine.Workspaces(0)
        Dim DAODatabase As dao.Database

        Dim LocalVersion As String = ""
        DAODatabase = DAOWorkSpace.OpenDatabase(NetworkManifest)

        ' Properties are matched by their upper-cased name, so the property name is
        ' case-insensitive in this loop.
        For x As Integer = 0 To DAODatabase.Properties.Count - 1
            Select Case DAODatabase.Properties(x).Name.ToUpper
                Case "MIDEDEXSHIP VERSION"
                    LocalVersion = CType(DAODatabase.Properties("MideDexShip Version").Value, String)
                    ' The version must have at least three dot-separated numeric parts. VB's And
                    ' evaluates both operands, so Parsed(2) is read even when the minor part is
                    ' not 23.
                    Dim Parsed() As String = Split(CType(DAODatabase.Properties("MideDexShip Version").Value, String), ".", -1, CompareMethod.Text)
                    If CLng(Parsed(1)) < 23 Then ConversionRequired = True
                    If Not ConversionRequired Then
                        If CLng(Parsed(1)) = 23 And CLng(Parsed(2)) < 6 Then
                            ConversionRequired = True
                        End If
                    End If
            End Select
        Next
        ' The database is closed before the result is logged, so both the conversion path and the
        ' OK path leave no handle open.
        DAODatabase.Close()
        If Not ConversionRequired Then
            Log("Manifest.mdb - Version:" & LocalVersion & " - Ok", True)
        Else
            If ConversionRequired = True Then
                Log("Manifest.mdb - Version:" & LocalVersion & " - Conversion Required", True)
                Return False
            End If
        End If

        ' The state is reset so the second database is judged on its own version.
        LocalVersion = ""
        ConversionRequired = False
        DAODatabase = DAOWorkSpace.OpenDatabase(NetworkMideDex)
        For x As Integer = 0 To DAODatabase.Properties.Count - 1
            Select Case DAODatabase.Properties(x).Name.ToUpper
                Case "MIDEDEXSHIP VERSION"
                    Dim Parsed() As String = Split(CType(DAODatabase.Properties("MideDexShip Version").Value, String), ".", -1, CompareMethod.Text)
                    LocalVersion = CType(DAODatabase.Properties("MideDexShip Version").Value, String)
                    If CLng(Parsed(1)) < 23 Then ConversionRequired = True
                    If Not ConversionRequired Then
                        If CLng(Parsed(1)) = 23 And CLng(Parsed(2)) < 6 Then
                            ConversionRequired = True
                        End If
                    End If
            End Select
        Next
        DAODatabase.Close()
        If Not ConversionRequired Then
            Log("MideDexShip.mdb - Version:" & LocalVersion & " - Ok", True)
        Else
            If ConversionRequired = True Then
                Log("MideDexShip.mdb - Version:" & LocalVersion & " - Conversion Required", True)
                Return False
            End If
        End If

        ' Jet 4.0 OLE DB connection strings are stored in My.Settings for both database files.
        ' These are the two values this method leaves behind for the code that runs after it.
        My.Settings.ManifestConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & NetworkManifest
        My.Settings.MideDexShipConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & NetworkMideDex

        Return True
    End Function

    ''' <summary>
    ''' ProcessManifest walks ship dates in ascending order. It looks at PendingHeader rows that
    ''' have no TransmitID, or that are voided but not yet in a PendingVoid batch. For each
    ''' qualifying date it groups packages by ship-from and bill-to shipper into batches. Each batch
    ''' gets a new TransmitID on its packages and a matching PendingVoid or PendingManifest row in
    ''' ElectronicTransmissions, which TransmitManifest later sends.
    ''' </summary>
    Private Sub ProcessManifest()
        Dim DT As New DataTable
        Dim dt2 As New DataTable
        Dim FromToTimes As New DataTable
        Dim ProcessDelta As Boolean
        Dim Void As New DataTable
        Dim Sequence As New DataTable
        Dim Sequencer As Long = 0
        Dim TransmitID As String = Guid.NewGuid().ToString()
        ' LastShipDate is a cursor. Each query returns only dates strictly after it, so ship dates
        ' on or before 01/01/2020 are never batched.
        Dim LastShipDate As Date = CType("01/01/2020", Date)

        Do
            ' TOP 1 with ORDER BY ShipDate gives the earliest qualifying date after the cursor.
            ' The loop ends when no date remains.
            Void = SDSdb.DT("SELECT TOP 1 ShipDate from PendingHeader where (TransmitID IS NULL or (Void=True and TransmitType<>'PendingVoid')) and ShipDate>#" & LastShipDate.ToString("MM/dd/yyyy") & "# GROUP BY ShipDate Order by ShipDate")
            If Void.Rows.Count = 0 Then Exit Do

            LastShipDate = CType(Void.Rows(0)("ShipDate"), Date)

            'Pending Manifest History
            ' also look for Deltas
            For Each VoidR As DataRow In Void.Rows
                ' Past dates are always batched. For today or later dates, batching happens only
                ' if some packages of that date already carry a TransmitID, meaning a first batch
                ' went out, so new or voided packages form a delta. A current date with nothing
                ' sent yet waits until it has passed.
                ProcessDelta = False
                If DateTime.Parse(VoidR("ShipDate")).Date < Now.Date Then
                    ProcessDelta = True
                    Console.WriteLine(DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & " - Pending Manifest History")
                End If

                If DateTime.Parse(VoidR("ShipDate")).Date >= Now.Date Then
                    dt2 = SDSdb.DT("SELECT count(*) as PendingPackages FROM PendingHeader where ShipDate=#" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & " # AND TransmitID Is Not NULL")
                    If dt2.Rows.Count = 1 Then
                        Select Case dt2.Rows(0)("PendingPackages")
                            Case = 0
                            Case Else
                                ProcessDelta = True
                                Console.WriteLine(DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & " - Delta Manifests")
                        End Select
                    End If
                End If
                If ProcessDelta = True Then
                    ' An AutoManifest row acts as a per-date guard while batches are built. Guards
                    ' older than 30 minutes are removed first, so a guard left by an interrupted
                    ' run blocks that date for at most 30 minutes.
                    ManifestDB.DT("DELETE * from ElectronicTransmissions where TransmitType='AutoManifest' and ShipDate=#" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "# AND CreatedTime<#" & Now.AddMinutes(-30).ToString("MM/dd/yyyy hh:mm:ss tt") & "#")

                    dt2 = ManifestDB.DT("SELECT * from ElectronicTransmissions where TransmitType='AutoManifest' and ShipDate=#" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "#")
                    ' If a recent guard exists for this date, the Case Else skips the date
                    ' entirely in this run.
                    Select Case dt2.Rows.Count
                        Case = 0
                            Dim AutoGuid As String = Guid.NewGuid().ToString()
                            ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime,ShipDate,Workstation) VALUES ('" & AutoGuid & "','AutoManifest','" & Now.ToString & "','" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "','" & Workstation & "')")

                            ' Voids are batched first. Each group contains voided packages that
                            ' are not yet in a PendingVoid batch, including ones already sent in a
                            ' PendingManifest batch.
                            DT = SDSdb.DT("SELECT ShipDate,BFShipperNo,ShipperNo from PendingHeader where ShipDate=#" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "# AND Void=True AND (TransmitType IS NULL or TransmitType<>'PendingVoid') GROUP BY ShipDate,BFShipperNo,ShipperNo")
                            For Each y As DataRow In DT.Rows
                                ' The sequence counts up per ship date, ship-from shipper and
                                ' bill-to shipper across all transmission types. If the highest
                                ' existing value is 2, the new batch gets 3; with no rows it gets
                                ' 1.
                                Sequence = ManifestDB.DT("SELECT TOP 1 Sequence from ElectronicTransmissions WHERE ShipDate=#" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & "# AND ShipFromShipper='" & y("BFShipperNo") & "' AND BillToShipper='" & y("ShipperNo") & "' Order by Sequence DESC")
                                Select Case Sequence.Rows.Count
                                    Case = 0
                                        Sequencer = 1
                                    Case = 1
                                        Sequencer = Sequence.Rows(0)("Sequence") + 1
                                End Select
                                TransmitID = Guid.NewGuid().ToString.ToUpper()
                                Console.WriteLine("Create PendingVoid Shipper:" & y("ShipperNo") & " for ShipDate:" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & " - " & TransmitID)
                                Log("Create PendingVoid Shipper:" & y("ShipperNo") & " for ShipDate:" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & " - " & TransmitID, True)

                                Console.Write(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                Log(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), False)

                                ' The group's packages are tagged with TransmitType PendingVoid
                                ' and the new TransmitID. TransmitManifest later selects package
                                ' data by exactly this TransmitID.
                                SDSdb.Update("UPDATE PendingHeader Set TransmitType='PendingVoid',TransmitID='" & TransmitID & "' WHERE ShipDate=#" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & "# AND BFShipperNo='" & y("BFShipperNo") & "' AND ShipperNo='" & y("ShipperNo") & "' AND Void=True and (TransmitType IS NULL or TransmitType<>'PendingVoid')")
                                ' The queue row repeats the shipper pair and sequence that
                                ' TransmitManifest uses to build the file name. TransmitTime and
                                ' Completed are left unset, so the row qualifies for sending.
                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime,ShipDate,Workstation,ShipFromShipper,BillToShipper,Sequence) VALUES ('" & TransmitID & "','PendingVoid','" & Now.ToString & "','" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "','" & Workstation & "','" & y("BFShipperNo") & "','" & y("ShipperNo") & "'," & Sequencer.ToString & ")")

                                Console.WriteLine(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                Log(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)
                            Next y

                            ' New non-void packages are only those never tagged. Packages already
                            ' in an earlier manifest batch keep their TransmitID and are not
                            ' resent.
                            DT = SDSdb.DT("SELECT ShipDate,BFShipperNo,ShipperNo from PendingHeader where ShipDate=#" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "# AND Void=False AND TransmitType IS NULL GROUP BY ShipDate,BFShipperNo,ShipperNo")
                            For Each y As DataRow In DT.Rows
                                TransmitID = Guid.NewGuid().ToString.ToUpper()
                                Console.WriteLine("Create PendingManifest Shipper:" & y("ShipperNo") & " for ShipDate:" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & " - " & TransmitID)
                                Log("Create PendingManifest Shipper:" & y("ShipperNo") & " for ShipDate:" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & " - " & TransmitID, True)

                                ' The sequence is computed after any void batch for the same
                                ' shipper pair, so a void and a manifest created in the same pass
                                ' get consecutive numbers, for example 3 and 4.
                                Sequence = ManifestDB.DT("SELECT TOP 1 Sequence from ElectronicTransmissions WHERE ShipDate=#" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & "# AND ShipFromShipper='" & y("BFShipperNo") & "' AND BillToShipper='" & y("ShipperNo") & "' Order by Sequence DESC")
                                Select Case Sequence.Rows.Count
                                    Case = 0
                                        Sequencer = 1
                                    Case = 1
                                        Sequencer = Sequence.Rows(0)("Sequence") + 1
                                End Select
                                Console.Write(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                Log(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), False)
                                SDSdb.Update("UPDATE PendingHeader Set TransmitType='PendingManifest',TransmitID='" & TransmitID & "' WHERE ShipDate=#" & DateTime.Parse(y("ShipDate")).ToString("MM/dd/yyyy") & "# AND BFShipperNo='" & y("BFShipperNo") & "' AND ShipperNo='" & y("ShipperNo") & "' AND Void=False AND TransmitType IS NULL")

                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime,ShipDate,Workstation,ShipFromShipper,BillToShipper,Sequence) VALUES ('" & TransmitID & "','PendingManifest','" & Now.ToString & "','" & DateTime.Parse(VoidR("ShipDate")).ToString("MM/dd/yyyy") & "','" & Workstation & "','" & y("BFShipperNo") & "','" & y("ShipperNo") & "'," & Sequencer.ToString & ")")
                                Console.WriteLine(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                Log(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)
                            Next y
                            ' The guard is released once all batches for the date exist. A failure
                            ' before this point leaves it to expire after 30 minutes.
                            ManifestDB.Update("DELETE FROM ElectronicTransmissions where TransmitID='" & AutoGuid & "'")
                        Case Else
                    End Select
                End If
            Next VoidR
        Loop

    End Sub


    ''' <summary>
    ''' ProcessEOD runs the external SDSCMD.exe once per ship date that is still in PendingHeader
    ''' and earlier than today. It passes a new TransmitID and waits for the program to finish, then
    ''' lists the AUTO-EOD rows present for that date. This module never inserts AUTO-EOD rows
    ''' itself; TransmitEOD sends whatever AUTO-EOD rows exist.
    ''' </summary>
    Private Sub ProcessEOD()

        Dim DT As New DataTable
        Dim CheckFiles As New DataTable
        Dim LastEODShipDate As Date = CType("01/01/2020", Date)

        Do
            ' The cursor moves to the date returned, and each later query only considers dates
            ' after it. Today's date is excluded by the strict less-than comparison.
            DT = SDSdb.DT("SELECT TOP 1 ShipDate from PendingHeader where ShipDate>#" & LastEODShipDate.ToString("MM/dd/yyyy") & "# and ShipDate<#" & Now.ToString("MM/dd/yyyy") & "# GROUP BY ShipDate")
            If DT.Rows.Count = 0 Then Exit Do
            LastEODShipDate = CType(DT.Rows(0)("ShipDate"), Date)

            For Each MainRow As DataRow In DT.Rows
                ' A Create-AUTO-EOD row marks a date whose end-of-day job has been started. Rows
                ' older than 30 minutes are removed first. Because this row is never deleted after
                ' the job, a date still present in PendingHeader is skipped for 30 minutes and
                ' then started again.
                ManifestDB.DT("DELETE * from ElectronicTransmissions where TransmitType='Create-AUTO-EOD' and ShipDate=#" & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy") & "# AND CreatedTime<#" & Now.AddMinutes(-30).ToString("MM/dd/yyyy hh:mm:ss tt") & "#")
                CheckFiles = ManifestDB.DT("SELECT * from ElectronicTransmissions where TransmitType='Create-AUTO-EOD' and ShipDate=#" & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy") & "#")
                Select Case CheckFiles.Rows.Count
                    Case 0

                        Dim EODGuid As String = Guid.NewGuid().ToString()
                        Console.WriteLine("Create AUTO-EOD for ShipDate: " & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy"))
                        Log("Create AUTO-EOD for ShipDate: " & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy"), True)
                        ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime,ShipDate,Workstation) VALUES ('" & EODGuid & "','Create-AUTO-EOD','" & Now.ToString("MM/dd/yyyy hh:mm:ss tt") & "','" & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy") & "','" & Workstation & "')")

                        ' Both output streams are redirected and read asynchronously with no
                        ' handlers attached. Draining them keeps the child from stalling on a full
                        ' pipe while WaitForExit blocks.
                        Dim SDSPsi As New ProcessStartInfo(MideDexPath & "\SDSCMD.exe")
                        SDSPsi.RedirectStandardError = True
                        SDSPsi.RedirectStandardOutput = True
                        SDSPsi.CreateNoWindow = False
                        SDSPsi.WindowStyle = ProcessWindowStyle.Hidden
                        SDSPsi.UseShellExecute = False

                        ' The ship date is passed as yyyyMMdd, and the guard row's GUID is passed
                        ' as /TRANSMITID. This lets the external run be matched to this date's
                        ' guard.
                        SDSPsi.Arguments = "/date:" & DateTime.Parse(MainRow("ShipDate")).ToString("yyyyMMdd") & " /AUTO-EOD /em /ALLOWGUI /TRANSMITID:" & EODGuid

                        Dim SDSProcess As Process = System.Diagnostics.Process.Start(SDSPsi)
                        SDSProcess.BeginOutputReadLine()
                        SDSProcess.BeginErrorReadLine()
                        Console.Write(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                        Log(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), False)
                        ' WaitForExit has no timeout, so a hung SDSCMD.exe blocks the whole run.
                        SDSProcess.WaitForExit()

                        Console.WriteLine(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                        Log(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)

                        CheckFiles = ManifestDB.DT("SELECT * from ElectronicTransmissions where TransmitType='AUTO-EOD' and ShipDate=#" & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy") & "#")
                        For Each NewRec As DataRow In CheckFiles.Rows
                            Console.WriteLine("AUTO-EOD Shipper:" & NewRec("BillToShipper") & " for ShipDate: " & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy") & " - Created - " & NewRec("TransmitID"))
                            Log("AUTO-EOD Shipper:" & NewRec("BillToShipper") & " for ShipDate: " & DateTime.Parse(MainRow("ShipDate")).ToString("MM/dd/yyyy") & " - Created - " & NewRec("TransmitID"), True)
                        Next
                    Case Else
                End Select
            Next

        Loop

    End Sub

    ''' <summary>
    ''' RetransmitManifest runs at most once per calendar day. It asks the server which ship dates
    ''' need resending. For each date it queues RetransManifest or RetransVoid rows. It looks first
    ''' at pending packages in SDSdb, then at history packages in ManifestDB's [Header], and with
    ''' neither it adds empty placeholders for this shipper and every shipper in ValidShipNo.
    ''' </summary>
    Private Sub RetransmitManifest()

        Dim DT As New DataTable
        Dim Sequence As Long = 1
        Dim CheckCodes As New DataTable
        Dim TransmitID As String

        'First check if we have already retransmitted once today
        CheckCodes = ManifestDB.DT("SELECT * from ElectronicTransmissions where TransmitType='RetryCheck' and CreatedTime= #" & Now.ToString("MM/dd/yyyy") & "#")
        If CheckCodes.Rows.Count = 0 Then
            TransmitID = Guid.NewGuid().ToString.ToUpper()
            ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,CreatedTime) VALUES ('" & TransmitID & "','RetryCheck','" & Now.ToString("MM/dd/yyyy") & "')")

            ' This is the same retransmitquery endpoint GetServerTime calls. Here only success and
            ' requestmanifestretransmitdates are read from the response.
            Dim strUrl As String = AzureURL & "/" & APIVersion & "/retransmitquery?shippernumber=" & ShipperNumber

            ' Create a new request to the above mentioned URL. 
            Dim HttpReq As HttpWebRequest = WebRequest.Create(strUrl)
            HttpReq.ContentType = "application/json"
            HttpReq.Headers.Add("Ocp-Apim-Subscription-Key", AzureKey)

            HttpReq.Headers.Add("Cache-Control", "no-cache")

            HttpReq.Method = "GET"
            Try

                Dim HttpResp As HttpWebResponse = HttpReq.GetResponse()
                Dim ResponseStream As Stream = HttpResp.GetResponseStream()
                Dim ResponseStreamReader As New StreamReader(ResponseStream)
                Dim Response As String = ResponseStreamReader.ReadToEnd()

                ResponseStream.Dispose()
                ResponseStreamReader.Close()
                HttpResp.Close()

                Dim myobj As JObject = JObject.Parse(Response)

                If myobj("success") IsNot Nothing Then

                    ' Newtonsoft renders a JSON true as "True", so a boolean success field matches
                    ' these string cases.
                    Select Case myobj("success").ToString

                        Case "True"

                            If myobj("requestmanifestretransmitdates") IsNot Nothing Then
                                Dim DateArray As JArray = JArray.Parse(myobj("requestmanifestretransmitdates").ToString)
                                For Each RetransmitDate As JToken In DateArray

                                    Dim HistoryTime As String = "N/A"
                                    Dim CheckPending As New DataTable
                                    Dim LookupDate As Date = CType("12/31/1969", Date)
                                    ' A parseable entry is reduced to its date part. An
                                    ' unparseable entry keeps 12/31/1969 and is then handled like
                                    ' any date with no packages, ending in the N/A placeholder
                                    ' branch.
                                    If IsDate(RetransmitDate.ToString()) Then LookupDate = CType(DateTime.Parse(RetransmitDate.ToString).ToString("MM/dd/yyyy"), Date)
                                    Dim dt2 As New DataTable
                                    HistoryTime = "N/A"
                                    ' Pending packages take priority: [Header] is checked only
                                    ' when PendingHeader has no rows for the date.
                                    CheckPending = SDSdb.DT("select * from PendingHeader where ShipDate=#" & LookupDate.ToString & "#")
                                    If CheckPending.Rows.Count > 0 Then
                                        HistoryTime = "Pending"
                                    Else
                                        CheckPending = ManifestDB.DT("select * from [Header] where ShipDate=#" & LookupDate.ToString & "#")
                                        If CheckPending.Rows.Count > 0 Then HistoryTime = "History"
                                    End If

                                    Select Case HistoryTime
                                        Case = "Pending"
                                            ' There is one row per existing batch: TransmitID,
                                            ' shipper pair and void flag. Packages that have never
                                            ' been batched appear as a group with a null
                                            ' TransmitID.
                                            CheckPending = SDSdb.DT("select TransmitID,ShipperNo,BFShipperNo,ShipDate,Void from PendingHeader where ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# GROUP BY TransmitID,ShipperNo,BFShipperNo,ShipDate,Void")
                                            For Each Shipper As DataRow In CheckPending.Rows
                                                ' A batch that already has any RetransManifest or
                                                ' RetransVoid row is skipped, so repeated requests
                                                ' for the same date queue it only once.
                                                dt2 = ManifestDB.DT("SELECT * FROM ElectronicTransmissions where TransmitID='" & Shipper("TransmitID") & "' and (TransmitType='RetransManifest' OR TransmitType='RetransVoid')")
                                                If dt2.Rows.Count = 0 Then
                                                    If Not IsDBNull(Shipper("TransmitID")) Then
                                                        ' The retransmit reuses the batch's TransmitID and
                                                        ' copies the sequence of its Pending row, or 0 if
                                                        ' none is found. Because TransmitManifest updates
                                                        ' rows by TransmitID, its claim and completion
                                                        ' updates also touch the original Pending row
                                                        ' sharing that ID.
                                                        DT = ManifestDB.DT("SELECT Sequence from ElectronicTransmissions where TransmitID='" & Shipper("TransmitID").ToString & "' and (TransmitType='PendingManifest' or TransmitType='PendingVoid')")
                                                        Select Case DT.Rows.Count
                                                            Case = 0
                                                                Sequence = 0
                                                            Case = 1
                                                                Sequence = DT.Rows(0)("Sequence")
                                                        End Select

                                                        Select Case Shipper("Void")
                                                            Case = True
                                                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & Shipper("TransmitID") & "','RetransVoid','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                            Case = False
                                                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & Shipper("TransmitID") & "','RetransManifest','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                        End Select
                                                    Else
                                                        If IsDBNull(Shipper("TransmitID")) Then
                                                            ' Never-batched packages get a new TransmitID, a
                                                            ' sequence one above the highest for the shipper
                                                            ' pair, and are tagged in PendingHeader. This makes
                                                            ' TransmitManifest find them under the new ID.
                                                            Dim NewGuid As String = Guid.NewGuid().ToString.ToUpper()
                                                            DT = ManifestDB.DT("SELECT TOP 1 Sequence from ElectronicTransmissions where ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND ShipFromShipper='" & Shipper("BFShipperNo") & "' AND BillToShipper='" & Shipper("ShipperNo") & "' ORDER BY Sequence DESC")
                                                            Select Case DT.Rows.Count
                                                                Case = 0
                                                                    Sequence = 1
                                                                Case = 1
                                                                    Sequence = DT.Rows(0)("Sequence") + 1
                                                            End Select
                                                            Select Case Shipper("Void")
                                                                Case = True
                                                                    'Need to create a Delta Entry and do a PendingVoid
                                                                    ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & NewGuid & "','RetransVoid','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                                    SDSdb.Update("Update PendingHeader Set TransmitID='" & NewGuid & "',TransmitType='PendingVoid' WHERE ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND ShipperNo='" & Shipper("ShipperNo") & "' and BFShipperNo='" & Shipper("BFShipperNo") & "' and Void=True")
                                                                Case = False
                                                                    'add a new Manifest
                                                                    ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & NewGuid & "','RetransManifest','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                                    SDSdb.Update("Update PendingHeader Set TransmitID='" & NewGuid & "',TransmitType='PendingManifest' WHERE ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND ShipperNo='" & Shipper("ShipperNo") & "' and BFShipperNo='" & Shipper("BFShipperNo") & "' and Void=False")
                                                            End Select
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Case = "History"
                                            ' This mirrors the Pending branch, but it reads and
                                            ' tags [Header] in ManifestDB, so TransmitManifest
                                            ' will build these files from the history tables.
                                            CheckPending = ManifestDB.DT("select TransmitID,ShipperNo,BFShipperNo,ShipDate,Void from [Header] where ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# GROUP BY TransmitID,ShipperNo,BFShipperNo,ShipDate,Void")
                                            For Each Shipper As DataRow In CheckPending.Rows
                                                dt2 = ManifestDB.DT("SELECT * FROM ElectronicTransmissions where TransmitID='" & Shipper("TransmitID") & "' and (TransmitType='RetransManifest' OR TransmitType='RetransVoid')")
                                                If dt2.Rows.Count = 0 Then
                                                    If Not IsDBNull(Shipper("TransmitID")) Then
                                                        DT = ManifestDB.DT("SELECT Sequence from ElectronicTransmissions where TransmitID='" & Shipper("TransmitID").ToString & "' and (TransmitType='PendingManifest' or TransmitType='PendingVoid')")
                                                        Select Case DT.Rows.Count
                                                            Case = 0
                                                                Sequence = 0
                                                            Case = 1
                                                                Sequence = DT.Rows(0)("Sequence")
                                                        End Select

                                                        Select Case Shipper("Void")
                                                            Case = True
                                                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & Shipper("TransmitID") & "','RetransVoid','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                            Case = False
                                                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & Shipper("TransmitID") & "','RetransManifest','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                        End Select
                                                    Else
                                                        If IsDBNull(Shipper("TransmitID")) Then
                                                            Dim NewGuid As String = Guid.NewGuid().ToString.ToUpper()
                                                            DT = ManifestDB.DT("SELECT TOP 1 Sequence from ElectronicTransmissions where ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND ShipFromShipper='" & Shipper("BFShipperNo") & "' AND BillToShipper='" & Shipper("ShipperNo") & "' ORDER BY Sequence DESC")
                                                            Select Case DT.Rows.Count
                                                                Case = 0
                                                                    Sequence = 1
                                                                Case = 1
                                                                    Sequence = DT.Rows(0)("Sequence") + 1
                                                            End Select
                                                            Select Case Shipper("Void")
                                                                Case = True
                                                                    'Need to create a Delta Entry and do a PendingVoid
                                                                    ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & NewGuid & "','RetransVoid','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                                    ManifestDB.Update("Update [Header] Set TransmitID='" & NewGuid & "',TransmitType='PendingVoid' WHERE ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND ShipperNo='" & Shipper("ShipperNo") & "' and BFShipperNo='" & Shipper("BFShipperNo") & "' and Void=True")
                                                                Case = False
                                                                    'add a new Manifest
                                                                    ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & NewGuid & "','RetransManifest','" & LookupDate.ToString("MM/dd/yyyy") & "','" & Shipper("BFShipperNo") & "','" & Shipper("ShipperNo") & "','" & Workstation & "','" & Now.ToString & "'," & Sequence.ToString & ")")
                                                                    ManifestDB.Update("Update [Header] Set TransmitID='" & NewGuid & "',TransmitType='PendingManifest' WHERE ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND ShipperNo='" & Shipper("ShipperNo") & "' and BFShipperNo='" & Shipper("BFShipperNo") & "' and Void=False")
                                                            End Select
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Case = "N/A"
                                            'Didn't find this Manifest so create a RetransManifest for our Ship From Shipper
                                            Dim dt3 As DataTable = ManifestDB.DT("SELECT * FROM ElectronicTransmissions where ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND TransmitType='RetransManifest' AND ShipFromShipper='" & ShipperNumber & "' and BillToShipper='" & ShipperNumber & "'")
                                            Dim NewTransmitID As String
                                            If dt3.Rows.Count = 0 Then
                                                NewTransmitID = Guid.NewGuid().ToString.ToUpper()
                                                ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & NewTransmitID & "','RetransManifest','" & LookupDate.ToString("MM/dd/yyyy") & "','" & ShipperNumber & "','" & ShipperNumber & "','" & Workstation & "','" & Now.ToString & "',0)")
                                            End If

                                            Dim dt4 As New DataTable
                                            dt4 = SDSdb.DT("SELECT * from ValidShipNo where ShipperNo IS NOT NULL")

                                            ' A placeholder is also queued for each shipper in
                                            ' ValidShipNo. Pairs already queued for this date are
                                            ' skipped, so a repeat request adds nothing new.
                                            For Each NewRow As DataRow In dt4.Rows
                                                dt3 = ManifestDB.DT("SELECT * FROM ElectronicTransmissions where ShipDate=#" & LookupDate.ToString("MM/dd/yyyy") & "# AND TransmitType='RetransManifest' AND ShipFromShipper='" & ShipperNumber & "' and BillToShipper='" & NewRow("ShipperNo").ToString & "'")
                                                If dt3.Rows.Count = 0 Then
                                                    NewTransmitID = Guid.NewGuid().ToString.ToUpper()
                                                    ManifestDB.Update("INSERT INTO ElectronicTransmissions (TransmitID,TransmitType,ShipDate,ShipFromShipper,BillToShipper,Workstation,CreatedTime,Sequence) VALUES ('" & NewTransmitID & "','RetransManifest','" & LookupDate.ToString("MM/dd/yyyy") & "','" & ShipperNumber & "','" & NewRow("ShipperNo").ToString & "','" & Workstation & "','" & Now.ToString & "',0)")
                                                End If
                                            Next
                                    End Select
                                Next
                            End If

                        ' A success of false leaves the day's RetryCheck row in place, so the
                        ' server is not asked again until tomorrow.
                        Case = "False"

                    End Select

                End If

            Catch ex As WebException

                If ex.Response IsNot Nothing Then
                    Dim ResponseStream As Stream = ex.Response.GetResponseStream
                    Dim objResp As StreamReader = New StreamReader(ResponseStream)
                    Dim ErrInfo As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)

                    Dim ReceiveCode As Long = 0
                    ReceiveCode = CType(ErrInfo.StatusCode, Integer)

                    Console.WriteLine(CType(ErrInfo.StatusCode, Integer))

                    Dim messageFromServer As String = objResp.ReadToEnd()
                    objResp.Close()

                    Dim objerr As Object = ParseErrorBody(messageFromServer)
                    Console.WriteLine(objerr.ToString())

                    Log(" - Error Code: " & ErrInfo.StatusCode.ToString, True)
                    Log("--- Transmit Manifest Error --- ", True)
                    Log("" & objerr.ToString, True)

                    ' Any HTTP error other than 422 removes today's RetryCheck row so the next run
                    ' asks again. A 422 keeps it. A failure with no HTTP response also keeps it,
                    ' until the next day.
                    Select Case ReceiveCode
                        Case = 422
                            'Do Nothing
                        Case Else
                            ManifestDB.Update("DELETE FROM ElectronicTransmissions where TransmitID='" & TransmitID & "'")
                    End Select

                Else
                    Console.WriteLine(" - Unable to Check for Manifest Retransmit - " & ex.Status.ToString)
                    Log(" - Unable to Check for Manifest Retransmit - " & ex.Status.ToString, True)
                End If

            End Try
        End If
    End Sub


    ''' <summary>
    ''' TransmitManifest sends queued manifest rows one at a time, oldest CreatedTime first. Each
    ''' row is claimed, its packages are read from the pending or history tables, and they are
    ''' turned into a quoted CSV. The CSV is base64-encoded inside a JSON body and POSTed to
    ''' manifestfilesubmission. A row is finished only when the server answers success true, which
    ''' sets Completed and records the file name that TransmitEOD later lists.
    ''' </summary>
    Private Sub TransmitManifest()

        Dim DT As New DataTable

        ' counter starts at a non-zero value only so the loop is entered. It is then set to the
        ' number of rows found.
        Dim counter As Integer = 99
        Do While counter > 0

            ' A row qualifies when it has never been sent, or was claimed more than 30 minutes ago
            ' without completing. Completed rows never qualify.
            DT = ManifestDB.DT("Select top 1 * from ElectronicTransmissions where (TransmitType='PendingManifest' OR TransmitType='PendingVoid' OR TransmitType='RetransManifest' or TransmitType='RetransVoid') AND (TransmitTime Is null Or TransmitTime < #" & Now.AddMinutes(-30).ToString & "#) And Completed Is NULL Order by CreatedTime ASC")

            counter = DT.Rows.Count
            If counter = 0 Then
                Exit Do
            End If
            For Each R As DataRow In DT.Rows


                ' TransmitTime is stamped before sending. A failed row then drops out of the query
                ' above for 30 minutes, so the loop moves on instead of retrying it at once, and
                ' another workstation will not pick it up in that window.
                ManifestDB.Update("Update ElectronicTransmissions Set TransmitTime='" & Now.ToString() & "',TransmitWorkstation='" & Workstation & "',TransmitMachineId='" & MachineID & "' where TransmitID='" & R("TransmitID") & "'")

                Dim HistoryTime As String = "N/A"
                Dim CheckPending As New DataTable
                ' The source is found by TransmitID. Pending packages win, then history. With
                ' neither (the placeholder case), the pending tables are used and the query
                ' returns no rows.
                CheckPending = SDSdb.DT("select * from PendingHeader where TransmitID='" & R("TransmitID") & "'")
                If CheckPending.Rows.Count > 0 Then
                    HistoryTime = "Pending"
                Else
                    CheckPending = ManifestDB.DT("select * from [Header] where TransmitID='" & R("TransmitID") & "'")
                    If CheckPending.Rows.Count > 0 Then HistoryTime = "History"
                End If

                Dim HeaderTable As String, ShipToTable As String, ShipFromTable As String, ChargesTable As String, ReferencesTable As String
                Select Case HistoryTime
                    Case = "Pending", "N/A"
                        HeaderTable = "PendingHeader"
                        ShipToTable = "PendingShipTo"
                        ShipFromTable = "PendingShipFrom"
                        ChargesTable = "PendingCharges"
                        ReferencesTable = "PendingReferences"
                    Case = "History"
                        HeaderTable = "[Header]"
                        ShipToTable = "ShipTo"
                        ShipFromTable = "ShipFrom"
                        ChargesTable = "Charges"
                        ReferencesTable = "[References]"
                End Select

                ' The column expressions here define the CSV field order, since no header row is
                ' sent. The join loop below reads only indexes 0 through 46, so an added column
                ' needs that bound raised too. Boolean fields are sent as '1' or '0', and Length,
                ' Width and Height are always empty.
                Dim SingleArray(200) As String
                SingleArray(0) = "'1' AS FileVersion"
                SingleArray(1) = HeaderTable & ".BFShipperNo as SF_ShipperNo"
                SingleArray(2) = ShipFromTable & ".ShipFrom as SF_Company"
                SingleArray(3) = ShipFromTable & ".Attention as SF_Attention"
                SingleArray(4) = ShipFromTable & ".Address1 as SF_Address1"
                SingleArray(5) = ShipFromTable & ".Address2 as SF_Address2"
                SingleArray(6) = ShipFromTable & ".City as SF_City"
                SingleArray(7) = ShipFromTable & ".State as SF_State"
                SingleArray(8) = ShipFromTable & ".Zip as SF_Zip"
                SingleArray(9) = ShipFromTable & ".Country as SF_Country"
                SingleArray(10) = ShipFromTable & ".[e-mail] as SF_Email"
                SingleArray(11) = ShipFromTable & ".Phone as SF_Phone"
                SingleArray(12) = ShipToTable & ".ImportField"
                SingleArray(13) = ShipToTable & ".ShipperNo AS ST_ShipperNo"
                SingleArray(14) = ShipToTable & ".ShipName as ST_Company"
                SingleArray(15) = ShipToTable & ".Attention as ST_Attention"
                SingleArray(16) = ShipToTable & ".Address1 as ST_Address1"
                SingleArray(17) = ShipToTable & ".Address2 as ST_Address2"
                SingleArray(18) = ShipToTable & ".City as ST_City"
                SingleArray(19) = ShipToTable & ".State as ST_State"
                SingleArray(20) = ShipToTable & ".Zip as ST_Zip"
                SingleArray(21) = ShipToTable & ".Country as ST_Country"
                SingleArray(22) = ShipToTable & ".[e-mail] as ST_Email"
                SingleArray(23) = ShipToTable & ".Phone as ST_Phone"
                SingleArray(24) = ReferencesTable & ".Reference_1"
                SingleArray(25) = ReferencesTable & ".Reference_2"
                SingleArray(26) = ReferencesTable & ".Reference_3"
                SingleArray(27) = ReferencesTable & ".Reference_4"
                SingleArray(28) = ChargesTable & ".Weight"
                SingleArray(29) = "'' AS Length"
                SingleArray(30) = "'' AS Width"
                SingleArray(31) = "'' AS Height"
                SingleArray(32) = ChargesTable & ".BarCode"
                SingleArray(33) = "IIf([" & ChargesTable & ".OverSized],'1','0') AS OverSized"
                SingleArray(34) = "IIf([" & ChargesTable & ".PickupTag],'1','0') AS PickupTag"
                SingleArray(35) = "IIf([" & ChargesTable & ".HazMat],'1','0') AS HazMat"
                SingleArray(36) = "IIf([" & ChargesTable & ".AOD],'1','0') AS AOD"
                SingleArray(37) = ChargesTable & ".AOD_Option"
                SingleArray(38) = "IIf([" & ChargesTable & ".COD],'1','0') as COD"
                SingleArray(39) = "IIf([" & ChargesTable & ".COD_SpecialCheck_Only],'1','0') as COD_Option"
                SingleArray(40) = ChargesTable & ".COD_Value"
                SingleArray(41) = ChargesTable & ".Declare_Value"
                SingleArray(42) = ChargesTable & ".PkgHandling"
                SingleArray(43) = "IIf([" & ChargesTable & ".ApplyPkgHandling],'1','0') as ApplyPkgHandling"
                ' ShipDate is selected without an alias, so the CSV builder recognises the column
                ' name and writes it as MM/dd/yyyy.
                SingleArray(44) = HeaderTable & ".ShipDate"
                SingleArray(45) = HeaderTable & ".ShipperNo as BT_ShipperNo"
                SingleArray(46) = "IIf([" & ChargesTable & ".Unboxed],'1','0') as UnBoxed"

                Dim SqlColumns As String = ""
                For x As Integer = 0 To 46
                    SqlColumns = SqlColumns & SingleArray(x) & ","
                Next x
                ' The trailing comma from the join loop is removed.
                SqlColumns = Left(SqlColumns, Len(SqlColumns) - 1)

                Dim Results As New DataTable, ResultsStr As String

                Select Case HistoryTime
                    Case = "Pending", "N/A"
                        ' Every table is inner-joined on Barcode, so a package missing from any
                        ' one of the five tables is left out of the file.
                        Results = SDSdb.DT("select " & SqlColumns & " from (((" & HeaderTable & " INNER JOIN " & ChargesTable & " ON " & ChargesTable & ".Barcode=" & HeaderTable & ".Barcode) INNER JOIN " & ShipToTable & " ON " & ShipToTable & ".Barcode=" & HeaderTable & ".Barcode)  INNER JOIN " & ShipFromTable & " ON " & ShipFromTable & ".Barcode=" & HeaderTable & ".Barcode)  INNER JOIN " & ReferencesTable & " ON " & ReferencesTable & ".Barcode=" & HeaderTable & ".Barcode  WHERE " & HeaderTable & ".TransmitID='" & R("TransmitID") & "'")
                    Case = "History"
                        Results = ManifestDB.DT("select " & SqlColumns & " from (((" & HeaderTable & " INNER JOIN " & ChargesTable & " ON " & ChargesTable & ".Barcode=" & HeaderTable & ".Barcode) INNER JOIN " & ShipToTable & " ON " & ShipToTable & ".Barcode=" & HeaderTable & ".Barcode)  INNER JOIN " & ShipFromTable & " ON " & ShipFromTable & ".Barcode=" & HeaderTable & ".Barcode)  INNER JOIN " & ReferencesTable & " ON " & ReferencesTable & ".Barcode=" & HeaderTable & ".Barcode  WHERE " & HeaderTable & ".TransmitID='" & R("TransmitID") & "'")
                End Select
                ResultsStr = dtTableToCSVString(Results, False, ",")

                Dim SO As New Text.StringBuilder()
                Dim writer As New StringWriter(SO)
                Dim jsonWriter As New JsonTextWriter(writer)


                ' Tell it to format (or indent) the data
                jsonWriter.Formatting = Newtonsoft.Json.Formatting.Indented

                ' Write the beginning of the object
                jsonWriter.WriteStartObject()
                jsonWriter.WritePropertyName("shippernumber")
                jsonWriter.WriteValue(R("ShipFromShipper"))
                jsonWriter.WritePropertyName("ShipDate")
                ' The ship date is sent as yyyy-MM-dd followed by the fixed time T00:00:01.
                jsonWriter.WriteValue(DateTime.Parse(R("ShipDate")).ToString("yyyy-MM-dd") & "T00:00:01")
                jsonWriter.WritePropertyName("ManifestFileName")

                Dim FileName As String = ""
                Select Case R("TransmitType")
                    Case = "PendingManifest"
                        ' The name is ShipFrom_BillTo_ShipDate_CreatedTime_LastGUIDPiece_Sequence
                        ' plus a suffix: P, V, R or RV. The sequence is padded and cut to three
                        ' digits: 7 becomes "007", 0 becomes "000", and 1234 becomes "234".
                        FileName = R("ShipFromShipper") & "_" & R("BillToShipper") & "_" & DateTime.Parse(R("ShipDate")).ToString("yyyyMMdd") & "_" & DateTime.Parse(R("CreatedTime")).ToString("yyyyMMddHHmmss") & "_" & LastGUIDPiece & "_" & Right("000" & R("Sequence").ToString, 3) & "P.csv"
                    Case = "PendingVoid"
                        FileName = R("ShipFromShipper") & "_" & R("BillToShipper") & "_" & DateTime.Parse(R("ShipDate")).ToString("yyyyMMdd") & "_" & DateTime.Parse(R("CreatedTime")).ToString("yyyyMMddHHmmss") & "_" & LastGUIDPiece & "_" & Right("000" & R("Sequence").ToString, 3) & "V.csv"
                    Case = "RetransManifest"
                        FileName = R("ShipFromShipper") & "_" & R("BillToShipper") & "_" & DateTime.Parse(R("ShipDate")).ToString("yyyyMMdd") & "_" & DateTime.Parse(R("CreatedTime")).ToString("yyyyMMddHHmmss") & "_" & LastGUIDPiece & "_" & Right("000" & R("Sequence").ToString, 3) & "R.csv"
                    Case = "RetransVoid"
                        FileName = R("ShipFromShipper") & "_" & R("BillToShipper") & "_" & DateTime.Parse(R("ShipDate")).ToString("yyyyMMdd") & "_" & DateTime.Parse(R("CreatedTime")).ToString("yyyyMMddHHmmss") & "_" & LastGUIDPiece & "_" & Right("000" & R("Sequence").ToString, 3) & "RV.csv"
                End Select

                jsonWriter.WriteValue(FileName)
                jsonWriter.WritePropertyName("ManifestFileB64")
                ' An empty result, which includes Nothing from the CSV builder, is replaced by a
                ' single line break before encoding.
                If ResultsStr = "" Then ResultsStr = ResultsStr & vbCrLf
                ' The system default code page is used here. TransmitEOD encodes its file as ASCII
                ' instead.
                Dim ansiBytes As Byte() = System.Text.Encoding.Default.GetBytes(ResultsStr)
                Dim ansiString As String = Convert.ToBase64String(ansiBytes)

                jsonWriter.WriteValue(ansiString)
                jsonWriter.WriteEndObject()


                Dim strUrl As String = AzureURL & "/" & APIVersion & "/manifestfilesubmission"

                ' Create a new request to the above mentioned URL. 
                Dim HttpReq As HttpWebRequest = WebRequest.Create(strUrl)
                ' Submissions may take up to 300000 ms, which is five minutes, before timing out.
                HttpReq.Timeout = 300000
                HttpReq.ContentType = "application/json"
                HttpReq.Headers.Add("Ocp-Apim-Subscription-Key", AzureKey)

                HttpReq.Headers.Add("Cache-Control", "no-cache")

                HttpReq.Method = "POST"

                Console.WriteLine("Transmit " & R("TransmitType") & " for ShipDate: " & DateTime.Parse(R("ShipDate")).ToString("MM/dd/yyyy") & " - " & R("TransmitID"))
                Console.Write(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                Log("Transmit " & R("TransmitType") & " for ShipDate: " & DateTime.Parse(R("ShipDate")).ToString("MM/dd/yyyy") & " - " & R("TransmitID"), True)
                Log(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), False)
                Try
                    ' The Using block disposes the request stream before GetResponse, which is
                    ' required before the response can be read.
                    Using streamWriter = New StreamWriter(HttpReq.GetRequestStream())

                        streamWriter.Write(SO)

                    End Using


                    Dim HttpResp As HttpWebResponse = HttpReq.GetResponse()
                    Dim sr As StreamReader = New StreamReader(HttpResp.GetResponseStream)
                    Dim Response As String = sr.ReadToEnd()

                    sr.Close()

                    Dim myobj As JObject = JObject.Parse(Response)


                    If myobj IsNot Nothing Then
                        If myobj("success") IsNot Nothing Then

                            Select Case myobj("success").ToString

                                Case "True"
                                    ' Completed and Filename are set together. TransmitEOD later
                                    ' reads Filename from the Pending rows to list what was
                                    ' submitted.
                                    ManifestDB.Update("Update ElectronicTransmissions set Completed='" & Now().ToString & "',Filename='" & FileName & "' where TransmitID='" & R("TransmitID") & "'")

                                    Console.WriteLine(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                    Log(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)

                                ' On a success of false the row is left incomplete with its claim
                                ' time, so it qualifies again after 30 minutes.
                                Case "False"
                                    Console.WriteLine(" - Aborted:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                    Log(" - Aborted:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)

                            End Select
                        End If

                    End If

                Catch ex2 As WebException

                    ' HTTP and network errors are only logged. The claim time set earlier keeps
                    ' the row from being retried for 30 minutes.
                    If ex2.Response IsNot Nothing Then
                        Dim ResponseStream As Stream = ex2.Response.GetResponseStream
                        Dim objResp As StreamReader = New StreamReader(ResponseStream)
                        Dim ErrInfo As HttpWebResponse = TryCast(ex2.Response, HttpWebResponse)

                        Dim ReceiveCode As Long = 0
                        ReceiveCode = CType(ErrInfo.StatusCode, Integer)

                        Console.WriteLine(CType(ErrInfo.StatusCode, Integer))

                        Dim messageFromServer As String = objResp.ReadToEnd()
                        objResp.Close()

                        Dim objerr As Object = ParseErrorBody(messageFromServer)
                        Console.WriteLine(objerr.ToString())

                        Log(" - Error Code: " & ErrInfo.StatusCode.ToString, True)
                        Log("--- Transmit Manifest Error --- ", True)
                        Log("" & objerr.ToString, True)

                    Else
                        Console.WriteLine(" - Unable to Transmit Manifest - " & ex2.Status.ToString)
                        Log(" - Unable to Transmit Manifest - " & ex2.Status.ToString, True)
                    End If
                End Try
            Next R
        Loop


    End Sub

    ''' <summary>
    ''' TransmitEOD sends EOD and AUTO-EOD rows with the same claim-and-retry scheme as
    ''' TransmitManifest. Each file is the list of Pending file names recorded for the same ship
    ''' date and shipper pair. If none exist, the EOD row is deleted without sending.
    ''' </summary>
    Private Sub TransmitEOD()
        Dim DT As New DataTable

        Dim counter As Integer = 99
        Do While counter > 0
            DT = ManifestDB.DT("Select top 1 * from ElectronicTransmissions where (TransmitType='EOD' OR TransmitType='AUTO-EOD') AND (TransmitTime Is null Or TransmitTime < #" & Now.AddMinutes(-30).ToString & "#) And Completed Is NULL Order by CreatedTime ASC")
            counter = DT.Rows.Count
            Dim Sequence As Long
            Dim LastSequence As New DataTable

            For Each R As DataRow In DT.Rows
                ' The sequence is one above the highest Pending sequence for the date and shipper
                ' pair, taken as an absolute value. Pending sequences up to 3 give 4. No Pending
                ' rows give 1, and a null top value gives 2.
                Sequence = 1
                LastSequence = ManifestDB.DT("SELECT TOP 1 Sequence from ElectronicTransmissions where ShipDate=#" & DateTime.Parse(R("ShipDate")).ToString("MM/dd/yyyy") & "# AND (TransmitType='PendingVoid' or TransmitType='PendingManifest') AND ShipFromShipper='" & R("ShipFromShipper") & "' AND BillToShipper='" & R("BillToShipper") & "' Order by Sequence Desc")
                For Each N As DataRow In LastSequence.Rows
                    If IsDBNull(LastSequence.Rows(0)("Sequence")) Then
                        Sequence = Sequence + 1
                    Else
                        Sequence = Sequence + Math.Abs(N("Sequence"))
                    End If
                Next

                ' The claim stores the computed sequence: positive for EOD, negated for AUTO-EOD
                ' (for example -4). Only these two types are selected above, so every row reaching
                ' this point is claimed.
                Select Case R("TransmitType")
                    Case = "EOD"
                        ManifestDB.Update("Update ElectronicTransmissions Set TransmitTime='" & Now.ToString() & "',TransmitWorkstation='" & Workstation & "',TransmitMachineId='" & MachineID & "',Sequence=" & Sequence.ToString & " where TransmitID='" & R("TransmitID") & "'")
                    Case = "AUTO-EOD"
                        ManifestDB.Update("Update ElectronicTransmissions Set TransmitTime='" & Now.ToString() & "',TransmitWorkstation='" & Workstation & "',TransmitMachineId='" & MachineID & "',Sequence=" & (Sequence * -1).ToString & " where TransmitID='" & R("TransmitID") & "'")
                End Select

                Dim EODTable As New DataTable
                ' Only the FileName column is selected. Each Pending row becomes one quoted line,
                ' and a row that has not completed yet contributes an empty quoted value.
                EODTable = ManifestDB.DT("Select FileName from ElectronicTransmissions where TransmitType Like 'Pending%' AND ShipDate=#" & DateTime.Parse(R("ShipDate")).ToString("MM/dd/yyyy") & "# AND ShipFromShipper='" & R("ShipFromShipper") & "' AND BillToShipper='" & R("BillToShipper") & "'")
                Select Case EODTable.Rows.Count
                    Case = 0
                        ' With no Pending rows for the pair, the EOD row is deleted, and nothing
                        ' is sent or retried.
                        ManifestDB.Update("Delete FROM ElectronicTransmissions where TransmitID='" & R("TransmitID") & "'")
                        Continue For
                    Case Else
                End Select

                Dim ResultsStr As String = ""
                ResultsStr = dtTableToCSVString(EODTable, False, ",")

                Dim SO As New Text.StringBuilder()
                Dim writer As New StringWriter(SO)
                Dim jsonWriter As New JsonTextWriter(writer)

                ' Tell it to format (or indent) the data
                jsonWriter.Formatting = Newtonsoft.Json.Formatting.Indented

                ' Write the beginning of the object
                jsonWriter.WriteStartObject()
                jsonWriter.WritePropertyName("shippernumber")
                jsonWriter.WriteValue(R("ShipFromShipper"))
                jsonWriter.WritePropertyName("ShipDate")
                jsonWriter.WriteValue(DateTime.Parse(R("ShipDate")).ToString("yyyy-MM-dd") & "T00:00:01")
                jsonWriter.WritePropertyName("ManifestFileName")

                Dim FileName As String = ""
                Select Case R("TransmitType")
                    Case = "AUTO-EOD"
                        ' The file name uses the positive sequence even for AUTO-EOD, with suffix
                        ' A for AUTO-EOD and E for EOD. For example, sequence 4 gives "004A.csv".
                        FileName = R("ShipFromShipper") & "_" & R("BillToShipper") & "_" & DateTime.Parse(R("ShipDate")).ToString("yyyyMMdd") & "_" & DateTime.Parse(R("CreatedTime")).ToString("yyyyMMddHHmmss") & "_" & LastGUIDPiece & "_" & Right("000" & Sequence.ToString(), 3) & "A.csv"
                    Case = "EOD"
                        FileName = R("ShipFromShipper") & "_" & R("BillToShipper") & "_" & DateTime.Parse(R("ShipDate")).ToString("yyyyMMdd") & "_" & DateTime.Parse(R("CreatedTime")).ToString("yyyyMMddHHmmss") & "_" & LastGUIDPiece & "_" & Right("000" & Sequence.ToString(), 3) & "E.csv"
                End Select

                jsonWriter.WriteValue(FileName)

                jsonWriter.WritePropertyName("ManifestFileB64")

                ' ASCII encoding turns any non-ASCII character into "?".
                Dim ansiBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(ResultsStr)
                Dim ansiString As String = Convert.ToBase64String(ansiBytes)

                jsonWriter.WriteValue(ansiString)
                jsonWriter.WriteEndObject()


                Dim strUrl As String = AzureURL & "/" & APIVersion & "/manifestfilesubmission"


                ' Create a new request to the above mentioned URL. 
                Dim HttpReq As HttpWebRequest = WebRequest.Create(strUrl)
                HttpReq.Timeout = 300000
                HttpReq.ContentType = "application/json"
                HttpReq.Headers.Add("Ocp-Apim-Subscription-Key", AzureKey)

                HttpReq.Headers.Add("Cache-Control", "no-cache")

                HttpReq.Method = "POST"

                Console.WriteLine("Transmit " & R("TransmitType") & " for ShipDate: " & DateTime.Parse(R("ShipDate")).ToString("MM/dd/yyyy") & " - " & R("TransmitID"))
                Console.Write(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                Log("Transmit " & R("TransmitType") & " for ShipDate: " & DateTime.Parse(R("ShipDate")).ToString("MM/dd/yyyy") & " - " & R("TransmitID"), True)
                Log(vbTab & "- Start:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), False)
                Try
                    Using streamWriter = New StreamWriter(HttpReq.GetRequestStream())

                        streamWriter.Write(SO)

                    End Using

                    Dim HttpResp As HttpWebResponse = HttpReq.GetResponse()
                    Dim sr As StreamReader = New StreamReader(HttpResp.GetResponseStream)
                    Dim Response As String = sr.ReadToEnd()

                    sr.Close()

                    Dim myobj As JObject = JObject.Parse(Response)


                    If myobj IsNot Nothing Then
                        If myobj("success") IsNot Nothing Then
                            Select Case myobj("success").ToString
                                Case = "True"
                                    ' Only a success of true sets Completed and Filename. Every
                                    ' other outcome leaves the row to requalify after 30 minutes.
                                    ManifestDB.Update("Update ElectronicTransmissions set Completed='" & Now().ToString & "',Filename='" & FileName & "' where TransmitID='" & R("TransmitID") & "'")
                                    Console.WriteLine(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                    Log(" - Completed:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)
                                Case = "False"
                                    Console.WriteLine(" - Aborted:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"))
                                    Log(" - Aborted:" & Now.ToString("MM/dd/yyyy hh:mm:ss tt"), True)
                            End Select
                        End If
                    End If
                Catch ex2 As WebException

                    If ex2.Response IsNot Nothing Then
                        Dim ResponseStream As Stream = ex2.Response.GetResponseStream
                        Dim objResp As StreamReader = New StreamReader(ResponseStream)
                        Dim ErrInfo As HttpWebResponse = TryCast(ex2.Response, HttpWebResponse)

                        Dim ReceiveCode As Long = 0
                        ReceiveCode = CType(ErrInfo.StatusCode, Integer)

                        Console.WriteLine(CType(ErrInfo.StatusCode, Integer))

                        Dim messageFromServer As String = objResp.ReadToEnd()
                        objResp.Close()

                        Dim objerr As Object = ParseErrorBody(messageFromServer)
                        Console.WriteLine(objerr.ToString())

                        Log(" - Error Code: " & ErrInfo.StatusCode.ToString, True)
                        Log("--- Transmit EOD Error --- ", True)
                        Log("" & objerr.ToString, True)

                    Else
                        Console.WriteLine(" - Unable to Transmit EOD - " & ex2.Status.ToString)
                        Log(" - Unable to Transmit EOD - " & ex2.Status.ToString, True)
                    End If
                End Try
            Next R
        Loop

    End Sub

    ' An error body that is no JSON, such as a gateway's HTML page, is kept as it came.
    Private Function ParseErrorBody(messageFromServer As String) As Object
        Try
            ' Only a JSON parse failure is caught. Callers use the result only through ToString,
            ' so a JObject and a plain string work equally well for them.
            Return JObject.Parse(messageFromServer)
        Catch ex As JsonReaderException
            Return messageFromServer
        End Try
    End Function

    ''' <summary>
    ''' Log opens the file in append mode and closes it on every call. SendLine False writes without
    ''' a newline, which lets a "- Start:" entry and the following "- Completed:" entry share one
    ''' line. Write failures go only to the console and never stop the run.
    ''' </summary>
    Private Sub Log(TextString As String, SendLine As Boolean)
        Try
            fw = My.Computer.FileSystem.OpenTextFileWriter(LogFile, True)
            Select Case SendLine
                Case False
                    fw.Write(TextString)
                Case True
                    fw.WriteLine(TextString)
            End Select
            fw.Close()
        Catch ex As Exception
            Console.WriteLine("Unable to write to log: " & LogFile)
        End Try
    End Sub

    ''' <summary>
    ''' A log longer than 10000 lines is cut to its last 1000. For example, 10001 lines lose the
    ''' first 9001. Any error leaves the log as it was.
    ''' </summary>
    Private Sub PurgeLog()
        'Make sure Log doesn't get out of hand 10000 Lines
        Try
            If File.Exists(LogFile) Then
                Dim NumberOfLines As Long = File.ReadAllLines(LogFile).Length
                If NumberOfLines > 10000 Then
                    Dim ListOfLines As List(Of String) =
                    System.Linq.Enumerable.ToList(File.ReadAllLines(LogFile))
                    While ListOfLines.Count > 1000
                        ListOfLines.RemoveAt(0)
                    End While
                    ' The file is deleted and rewritten with the kept lines in their original
                    ' order.
                    File.Delete(LogFile)
                    File.WriteAllLines(LogFile, ListOfLines)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' GetServerTime calls the retransmitquery endpoint and returns its servertime value. For a
    ''' success of false, an HTTP error or a network failure it returns midnight on 01/01/2020, the
    ''' failure value that Main checks for. Other exceptions, such as a response that is not JSON,
    ''' propagate to Main.
    ''' </summary>
    Private Function GetServerTime() As Date
        Dim strUrl As String = AzureURL & "/" & APIVersion & "/retransmitquery?shippernumber=" & ShipperNumber

        ' Create a new request to the above mentioned URL. 
        Dim HttpReq As HttpWebRequest = WebRequest.Create(strUrl)
        HttpReq.ContentType = "application/json"
        HttpReq.Headers.Add("Ocp-Apim-Subscription-Key", AzureKey)

        HttpReq.Headers.Add("Cache-Control", "no-cache")

        HttpReq.Method = "GET"
        Try

            Dim HttpResp As HttpWebResponse = HttpReq.GetResponse()
            Dim ResponseStream As Stream = HttpResp.GetResponseStream()
            Dim ResponseStreamReader As New StreamReader(ResponseStream)
            Dim Response As String = ResponseStreamReader.ReadToEnd()

            ResponseStream.Dispose()
            ResponseStreamReader.Close()
            HttpResp.Close()

            Dim myobj As JObject = JObject.Parse(Response)

            If myobj("success") IsNot Nothing Then

                Select Case myobj("success").ToString

                    Case "True"

                        ' A missing or unparseable servertime falls through the Select to the
                        ' final return, which is the same failure value.
                        If myobj("servertime") IsNot Nothing Then
                            If IsDate(myobj("servertime").ToString) Then
                                Return DateTime.Parse(myobj("servertime").ToString)
                            End If
                        End If

                    Case "False"
                        Return DateTime.Parse("01/01/2020 12:00:00 AM")

                End Select
            End If

        Catch ex As WebException

            If ex.Response IsNot Nothing Then
                Dim ResponseStream As Stream = ex.Response.GetResponseStream
                Dim objResp As StreamReader = New StreamReader(ResponseStream)
                Dim ErrInfo As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)

                Dim ReceiveCode As Long = 0
                ReceiveCode = CType(ErrInfo.StatusCode, Integer)

                Console.WriteLine(CType(ErrInfo.StatusCode, Integer))

                Dim messageFromServer As String = objResp.ReadToEnd()
                objResp.Close()

                Dim objerr As Object = ParseErrorBody(messageFromServer)
                Console.WriteLine(objerr.ToString())

                Log(" - Error Code: " & ErrInfo.StatusCode.ToString, True)
                Log("--- Get ServerTime Error --- ", True)
                Log("" & objerr.ToString, True)

                ' HTTP errors are logged with their status code and parsed body before the failure
                ' value is returned.
                Return DateTime.Parse("01/01/2020 12:00:00 AM")
            Else
                Console.WriteLine(" - Unable to get Server Time - " & ex.Status.ToString)
                Log(" - Unable to get Server Time - " & ex.Status.ToString, True)
                Return DateTime.Parse("01/01/2020 12:00:00 AM")
            End If

        End Try

        ' This is reached when success is absent, when success matches neither case, or when a
        ' true response has no usable servertime.
        Return DateTime.Parse("01/01/2020 12:00:00 AM")
    End Function
End Module
