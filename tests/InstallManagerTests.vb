<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs RS_DLL_InstallManager as the example does, against instances registered in Mono's
''' registry under a scratch MONO_REGISTRY_PATH and laid out in a scratch folder, which is also the
''' current directory (for the backups) and the temp folder (for the net stand-in's state).
''' </summary>
Public Class InstallManagerTests
    Implements IDisposable

    Private Const SQLServerKey As String = "SOFTWARE\Microsoft\Microsoft SQL Server"
    Private Shared ReadOnly strTempPath As String = Path.GetTempPath()
    Private Shared ReadOnly strSystemFonts As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
    ''' <summary>
    ''' Each test gets its own scratch folder under the original temp folder. strTempPath is read
    ''' once, before any constructor points TMPDIR at a scratch folder, so later scratch folders are
    ''' not nested inside earlier ones.
    ''' </summary>
    Private ReadOnly strScratch As String = Path.Combine(strTempPath, Path.GetRandomFileName())
    Private ReadOnly strOldDirectory As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Holds every StatusEvent in the order it was raised. Tests rely on that order through Last
    ''' and FindIndex.
    ''' </summary>
    Private ReadOnly colEvents As New List(Of KeyValuePair(Of RS_DLL_InstallManager.InstallManagerEventType, String))
    Private ReadOnly oInstallManager As New RS_DLL_InstallManager

    ''' <summary>
    ''' Runs once, before the first test. All tests therefore share one registry folder, so Dispose
    ''' removes the SQL Server key and the assembly attribute keeps tests from running in parallel.
    ''' </summary>
    Shared Sub New()
        ' Mono reads it once, at the first registry access.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(strTempPath, Path.GetRandomFileName()))
    End Sub

    Public Sub New()
        Directory.CreateDirectory(strScratch)
        ' The install writes its policy backups to the current directory, so they land in the
        ' scratch folder.
        Environment.CurrentDirectory = strScratch
        Environment.SetEnvironmentVariable("TMPDIR", strScratch)
        AddHandler oInstallManager.StatusEvent, Sub(enmType, strMessage) colEvents.Add(New KeyValuePair(Of RS_DLL_InstallManager.InstallManagerEventType, String)(enmType, strMessage))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False lets tests that registered nothing, such as the font test, dispose without
        ' throwing.
        Registry.LocalMachine.DeleteSubKeyTree(SQLServerKey, False)
        Environment.CurrentDirectory = strOldDirectory
        Environment.SetEnvironmentVariable("TMPDIR", Nothing)
        ' Takes the backups, the net state file, the fake net.exe and its marker files with it.
        Directory.Delete(strScratch, True)
    End Sub

    ''' <summary>Registers an instance; a value left Nothing is not written.</summary>
    Private Sub Register(strKey As String, strVersion As String, strPathName As String, strPath As String)
        ' Both keys are created even when their value is Nothing. A skipped instance therefore
        ' still exists in the registry and lacks only the value.
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(SQLServerKey & "\" & strKey & "\MSSQLServer\CurrentVersion")
            If strVersion IsNot Nothing Then oKey.SetValue("CurrentVersion", strVersion)
        End Using
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(SQLServerKey & "\" & strKey & "\Setup")
            If strPath IsNot Nothing Then oKey.SetValue(strPathName, strPath)
        End Using
    End Sub

    ''' <summary>Lays out an instance folder and returns it.</summary>
    Private Function LayOut(strName As String, Optional strConfig As String = "<configuration/>") As String
        Dim strFolder As String = Path.Combine(strScratch, strName)
        Directory.CreateDirectory(Path.Combine(strFolder, "ReportServer", "bin"))
        ' Only the bin folder and the policy file are laid out; the DLL itself must come from the
        ' install.
        File.WriteAllText(Path.Combine(strFolder, "ReportServer", "rssrvpolicy.config"), strConfig)
        Return strFolder
    End Function

    Private Function Messages(enmType As RS_DLL_InstallManager.InstallManagerEventType) As String()
        ' Distinct collapses repeats, so Single checks for one distinct message of the type, not
        ' one event.
        Return colEvents.Where(Function(oEvent) oEvent.Key = enmType).Select(Function(oEvent) oEvent.Value).Distinct().ToArray()
    End Function

    Private Function BarcodeGroups(strFolder As String) As List(Of XElement)
        ' Searches every depth. A Single on the result also proves the install did not add a
        ' second BarcodeFonts group.
        Return XDocument.Load(Path.Combine(strFolder, "ReportServer", "rssrvpolicy.config")).Descendants("CodeGroup").Where(Function(oGroup) oGroup.@Name = "BarcodeFonts").ToList()
    End Function

    <Fact>
    Public Sub InstallBarcodeDLL_CopiesBacksUpConfiguresAndRestartsEachInstance()
        Dim strFolder As String = LayOut("rs")
        Register("MSRS11.MSSQLSERVER", "11.0.2100.60", "SQLPath", strFolder)

        oInstallManager.InstallBarcodeDLL(False)

        Assert.True(File.Exists(Path.Combine(strFolder, "ReportServer", "bin", "ConnectCodeBarcodeFontsLibrary.dll")))
        ' The backup name ends in the lowercased instance key followed by the config file name;
        ' Min picks one if several match.
        Dim strBackup As String = Directory.GetFiles(strScratch, "*_msrs11.mssqlserver_rssrvpolicy.config").Min()
        Assert.Equal("<configuration/>", File.ReadAllText(strBackup))
        ' The missing policy levels are created around the new group.
        Dim oGroup As XElement = BarcodeGroups(strFolder).Single()
        ' Joins the element names from the root down to the group. The three CodeGroups are the
        ' two levels created around the new one.
        Assert.Equal("configuration/mscorlib/security/policy/PolicyLevel/CodeGroup/CodeGroup/CodeGroup", String.Join("/", oGroup.AncestorsAndSelf().Reverse().Select(Function(oElem) oElem.Name.LocalName)))
        ' The Url is built with backslashes, as in ReportingServiceInfo.DLLPath, so Path.Combine
        ' would not match it on Unix.
        Assert.Equal(strFolder & "\ReportServer\bin\ConnectCodeBarcodeFontsLibrary.dll", oGroup.<IMembershipCondition>.Single().@Url)
        ' The instance name after the key's first dot goes in parentheses. For example,
        ' MSRS11.MSSQLSERVER gives "SQL Server Reporting Services (MSSQLSERVER)".
        Assert.Equal("SQL Server Reporting Services (MSSQLSERVER)", Messages(RS_DLL_InstallManager.InstallManagerEventType.StoppingService).Single(), ignoreCase:=True)
        Assert.Equal("SQL Server Reporting Services (MSSQLSERVER)", Messages(RS_DLL_InstallManager.InstallManagerEventType.StartingService).Single(), ignoreCase:=True)
        Assert.Empty(Messages(RS_DLL_InstallManager.InstallManagerEventType.ErrorEvent))
        Assert.Equal(RS_DLL_InstallManager.InstallManagerEventType.Finish, colEvents.Last().Key)
    End Sub

    <Fact>
    Public Sub InstallBarcodeDLL_WithFonts_AddsTheFontsBesideTheExecutable()
        Register("MSRS11.MSSQLSERVER", "11.0.2100.60", "SQLPath", LayOut("rs"))
        ' Under Mono the executable is mono itself: the test lays a font beside it for the run.
        Dim strFonts As String = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName), "Fonts")
        ' Remembers whether the Fonts folder existed, so cleanup removes it only if the test
        ' created it.
        Dim bCreated As Boolean = Not Directory.Exists(strFonts)
        ' A random name keeps the copy from clashing with a font already in the system Fonts
        ' folder.
        Dim strFont As String = Path.Combine(Directory.CreateDirectory(strFonts).FullName, Path.GetRandomFileName() & ".ttf")
        File.Copy("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf", strFont)
        Try
            oInstallManager.InstallBarcodeDLL(True)

            ' The expected count covers every .ttf in the folder, including any that were there
            ' before the test.
            Assert.Equal("Font amount: " & Directory.GetFiles(strFonts, "*.ttf").Length, Messages(RS_DLL_InstallManager.InstallManagerEventType.InstallingFonts).Single())
            Assert.Empty(Messages(RS_DLL_InstallManager.InstallManagerEventType.ErrorEvent))
        Finally
            File.Delete(strFont)
            ' The install copies the font into the system Fonts folder, so that copy is removed as
            ' well.
            File.Delete(Path.Combine(strSystemFonts, Path.GetFileName(strFont)))
            If bCreated Then Directory.Delete(strFonts)
        End Try
    End Sub

    <Fact>
    Public Sub InstallFonts_InstallsEachFontAndReportsAMissingOneWithItsErrorCode()
        Dim strFont As String = Path.Combine(strScratch, Path.GetRandomFileName() & ".ttf")
        File.Copy("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf", strFont)
        Dim strMissing As String = Path.Combine(strScratch, "missing.ttf")
        Try
            oInstallManager.InstallFonts(New List(Of String) From {strFont, strMissing})

            ' The missing file yields one error naming its path and the Win32 code the install
            ' reports.
            Assert.Equal("Error While installing font " & strMissing & " Error code (win32 error code): 2", Messages(RS_DLL_InstallManager.InstallManagerEventType.ErrorEvent).Single())
            ' The added font stays: it is copied into the system Fonts folder and registered.
            Assert.True(File.Exists(Path.Combine(strSystemFonts, Path.GetFileName(strFont))))
            ' Value name is the file name without extension plus " (TrueType)", and the data is
            ' the file name. For example, ab.ttf is stored as "ab (TrueType)" = "ab.ttf".
            Assert.Equal(Path.GetFileName(strFont), Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts").GetValue(Path.GetFileNameWithoutExtension(strFont) & " (TrueType)"))
        Finally
            File.Delete(Path.Combine(strSystemFonts, Path.GetFileName(strFont)))
        End Try
    End Sub

    <Fact>
    Public Sub InstallBarcodeDLL_SkipsInstancesWithoutVersionOrPathAndOtherKeys()
        Dim strFolder As String = LayOut("good")
        ' Only this instance should be installed. The others lack a version value, lack a path
        ' value, or have a key without the MSRS prefix.
        Register("MSRS11.GOOD", "11.0.2100.60", "SQLPath", strFolder)
        Register("MSRS11.NOVERSION", Nothing, "SQLPath", LayOut("noversion"))
        Register("MSRS11.NOPATH", "11.0.2100.60", "SQLPath", Nothing)
        Register("MSSQL11.OTHER", "11.0.2100.60", "SQLPath", LayOut("other"))

        oInstallManager.InstallBarcodeDLL(False)

        ' One CopyingDLL message, for the good folder, shows that all three others were skipped.
        Assert.Equal({strFolder & "\ReportServer\bin\ConnectCodeBarcodeFontsLibrary.dll"}, Messages(RS_DLL_InstallManager.InstallManagerEventType.CopyingDLL))
    End Sub

    <Fact>
    Public Sub InstallBarcodeDLL_SSRS_UsesInstallRootDirectoryAndTheFixedServiceNameFrom14()
        ' The folder sits in an SSRS subfolder of the install root. The expected DLL path below
        ' appends "\SSRS" to the registered root.
        LayOut("RS/SSRS")
        Register("SSRS", "14.0.600.689", "InstallRootDirectory", Path.Combine(strScratch, "RS"))

        oInstallManager.InstallBarcodeDLL(False)

        Assert.Equal({Path.Combine(strScratch, "RS") & "\SSRS\ReportServer\bin\ConnectCodeBarcodeFontsLibrary.dll"}, Messages(RS_DLL_InstallManager.InstallManagerEventType.CopyingDLL))
        ' With version 14 the service name has no instance part in parentheses.
        Assert.Equal({"SQL Server Reporting Services"}, Messages(RS_DLL_InstallManager.InstallManagerEventType.StoppingService))
    End Sub

    <Fact>
    Public Sub InstallBarcodeDLL_ReusesAnExistingBarcodeFontsGroupAsFullTrust()
        Dim strFolder As String = Path.Combine(strScratch, "rs")
        Dim strDLLPath As String = strFolder & "\ReportServer\bin\ConnectCodeBarcodeFontsLibrary.dll"
        ' An existing group with the same Url but another permission set. The test expects it to
        ' be updated in place rather than duplicated.
        LayOut("rs", <configuration><mscorlib><security><policy><PolicyLevel>
                         <CodeGroup class="FirstMatchCodeGroup"><CodeGroup class="FirstMatchCodeGroup">
                             <CodeGroup class="UnionCodeGroup" Name="BarcodeFonts" PermissionSetName="Nothing">
                                 <IMembershipCondition class="UrlMembershipCondition" Url=<%= strDLLPath %>/>
                             </CodeGroup>
                         </CodeGroup></CodeGroup>
                     </PolicyLevel></policy></security></mscorlib></configuration>.ToString())
        Register("MSRS11.MSSQLSERVER", "11.0.2100.60", "SQLPath", strFolder)

        oInstallManager.InstallBarcodeDLL(False)

        Dim oGroup As XElement = BarcodeGroups(strFolder).Single()
        Assert.Equal("FullTrust", oGroup.@PermissionSetName)
        Assert.Equal(strDLLPath, oGroup.<IMembershipCondition>.Single().@Url)
    End Sub

    <Fact>
    Public Sub InstallBarcodeDLL_ReportsAFailingStopAndStillStarts()
        Register("MSRS11.MSSQLSERVER", "11.0.2100.60", "SQLPath", LayOut("rs"))
        Process.Start(New ProcessStartInfo("net.exe", "STOP ""SQL Server Reporting Services (MSSQLSERVER)""") With {.UseShellExecute = False}).WaitForExit()

        oInstallManager.InstallBarcodeDLL(False)

        Dim intError As Integer = colEvents.FindIndex(Function(oEvent) oEvent.Key = RS_DLL_InstallManager.InstallManagerEventType.ErrorEvent)
        ' Trim drops surrounding whitespace from the captured output.
        Assert.Equal("The service has not been started.", colEvents(intError).Value.Trim())
        Assert.Equal(RS_DLL_InstallManager.InstallManagerEventType.StartingService, colEvents(intError + 1).Key)
        ' START succeeded: it reported no error.
        Assert.Single(Messages(RS_DLL_InstallManager.InstallManagerEventType.ErrorEvent))
    End Sub

    <Fact>
    Public Sub InstallBarcodeDLL_ReportsATimedOutStopAndStartAndGoesOn()
        Register("MSRS11.MSSQLSERVER", "11.0.2100.60", "SQLPath", LayOut("rs"))
        ' A net.exe whose first STOP and first START outlast the library's 20-second wait.
        File.WriteAllText(Path.Combine(strScratch, "net.exe"), "#!/bin/sh" & vbLf & "[ -e ""$0.$1"" ] || { touch ""$0.$1""; sleep 21; }" & vbLf)
        Process.Start("chmod", "+x net.exe").WaitForExit()
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", strScratch & ":" & strPath)
        Try
            ' Both waits time out, so this run takes at least forty seconds.
            oInstallManager.InstallBarcodeDLL(False)
        Finally
            Environment.SetEnvironmentVariable("PATH", strPath)
        End Try

        ' The array order requires the stop timeout to be reported before the start timeout, and
        ' the comparer ignores case in the service name.
        Assert.Equal({"Timeout while stopping SQL Server Reporting Services (MSSQLSERVER)", "Timeout while starting SQL Server Reporting Services (MSSQLSERVER)"}, Messages(RS_DLL_InstallManager.InstallManagerEventType.ErrorEvent), StringComparer.OrdinalIgnoreCase)
        ' Finish still comes last, showing the timeouts did not end the run early.
        Assert.Equal(RS_DLL_InstallManager.InstallManagerEventType.Finish, colEvents.Last().Key)
    End Sub
End Class
