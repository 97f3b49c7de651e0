' Installs a barcode library into each Reporting Services instance listed under the SQL Server key
' of the local machine registry, reporting progress through one status event. InstallBarcodeDLL
' drives the flow. SearchInstalledPathRegistry gathers instances from the 64-bit and 32-bit
' registry views. For each instance the library is copied, the policy config is backed up and
' edited by ConfigureReportingService, fonts are optionally added by InstallFonts, and the service
' is restarted with net.exe. ConfigureReportingService relies on GenerateRootPath to find or build
' the nested code group chain that holds the grant. Service-control timeouts or non-zero exit
' codes and failed font additions are reported as ErrorEvent messages, while file and XML
' exceptions reach the caller.
Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports System.Configuration.Install
Imports System.Xml
Imports System.Xml.Linq
Public Class RS_DLL_InstallManager
    ''' <summary>
    ''' Status codes sent with StatusEvent: 1 to 5 mark install steps, 10 and 11 mark service
    ''' control, 50 marks completion, and 100 marks an error whose message is the error text.
    ''' </summary>
    Public Enum InstallManagerEventType As Integer
        SearchingRegister = 1
        CopyingDLL = 2
        BackupingOldFile = 3
        ConfiguringRS = 4
        InstallingFonts = 5
        StoppingService = 10
        StartingService = 11
        Finish = 50
        ' Event Type
        ErrorEvent = 100

    End Enum
    ''' <summary>
    ''' The message depends on the event type: a registry view label, a file path, a service name, a
    ''' font count or error text; Finish carries an empty string.
    ''' </summary>
    Public Delegate Sub StatusEventEventHandler(ByVal enmInstallManagerEvent As InstallManagerEventType, ByVal strMessage As String)
    ''' <summary>
    ''' Raised synchronously on the installing thread; with no handler attached RaiseEvent does
    ''' nothing, so the install still runs silently.
    ''' </summary>
    Public Event StatusEvent As StatusEventEventHandler
    ''' <summary>
    ''' The body is empty because the runtime binds the method to the wide-character gdi32 export;
    ''' SetLastError lets InstallFonts read the Win32 error after a failed call.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32", EntryPoint:="AddFontResourceW", SetLastError:=True)> _
    Public Shared Function AddFontResource(<Runtime.InteropServices.[In](), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer

    End Function
    ''' <summary>
    ''' Runs the whole install, ordered per instance so the library is in place and the policy file
    ''' is edited before the service restart loads them. An empty search result skips the loop and
    ''' raises only Finish. An exception from copying or XML handling stops the loop, leaving
    ''' earlier instances done and later ones untouched.
    ''' </summary>
    Public Sub InstallBarcodeDLL(ByVal bInstallFonts As Boolean)
        Dim colReportingInstalled As List(Of ReportingServiceInfo)
        ' Both registry views are searched because 32-bit and 64-bit instances register under
        ' different views; the list from the first call is reused and extended by the second.
        RaiseEvent StatusEvent(InstallManagerEventType.SearchingRegister, "64bit")
        colReportingInstalled = SearchInstalledPathRegistry(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64), "SOFTWARE\Microsoft\Microsoft SQL Server")
        RaiseEvent StatusEvent(InstallManagerEventType.SearchingRegister, "32bit")
        colReportingInstalled.AddRange(SearchInstalledPathRegistry(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32), "SOFTWARE\Microsoft\Microsoft SQL Server"))

        For Each oReportingServiceInfo In colReportingInstalled
            Dim strBackupPath As StringBuilder

            ' Copy DLL
            RaiseEvent StatusEvent(InstallManagerEventType.CopyingDLL, oReportingServiceInfo.DLLPath)
            ' Overwrites any existing file at the instance's DLL path; the source comes from a
            ' fixed subfolder of the application directory.
            File.Copy(SetupLocationRoot & "\ConnectCodeBarcodeFontLibrary\ConnectCodeBarcodeFontsLibrary.dll", oReportingServiceInfo.DLLPath, True)

            ' Backup old Config file
            strBackupPath = New StringBuilder(Environment.CurrentDirectory)
            strBackupPath.Append("\")
            strBackupPath.Append(Now.ToString("yyyyMMddHHmmss"))
            strBackupPath.Append("_")
            strBackupPath.Append(oReportingServiceInfo.Instance)
            strBackupPath.Append("_")
            strBackupPath.Append("rssrvpolicy.config")
            RaiseEvent StatusEvent(InstallManagerEventType.BackupingOldFile, strBackupPath.ToString)
            File.Copy(oReportingServiceInfo.ConfigFile, strBackupPath.ToString)

            ' Configure Reporting Service to use new DLL
            RaiseEvent StatusEvent(InstallManagerEventType.ConfiguringRS, oReportingServiceInfo.ConfigFile)
            ' Edited only after the backup, so the unedited policy file is kept beside the working
            ' directory.
            ConfigureReportingService(oReportingServiceInfo.ConfigFile, oReportingServiceInfo.DLLPath)

            ' Fonts come from a Fonts folder beside the running executable, and because this sits
            ' inside the loop they are added once per instance found.
            If bInstallFonts Then
                Dim colFonts As List(Of String)
                ' Only *.ttf files are taken; an empty folder still raises the event with a count
                ' of 0, and InstallFonts then does nothing.
                colFonts = Directory.GetFiles(Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess.MainModule.FileName) & "\Fonts", "*.ttf").ToList
                RaiseEvent StatusEvent(InstallManagerEventType.InstallingFonts, "Font amount: " & colFonts.Count)
                InstallFonts(colFonts)
            End If

            ' Restart Reporting service
            _RestartReportingService(oReportingServiceInfo)

        Next
        ' Raised once after the last instance is processed, or at once when none were found.
        RaiseEvent StatusEvent(InstallManagerEventType.Finish, String.Empty)
    End Sub
    ''' <summary>
    ''' Returns the text after the first dot, so "MSRS13.MSSQLSERVER" gives "MSSQLSERVER"; a key
    ''' with no dot, or one starting with a dot, comes back unchanged, so "SSRS" stays "SSRS".
    ''' </summary>
    Private Function _ExtractInstanceName(ByVal strRegisterKey As String) As String
        Dim intDotIndex As Integer
        intDotIndex = strRegisterKey.IndexOf(".")
        If intDotIndex > 0 Then
            Return strRegisterKey.Substring(intDotIndex + 1)
        End If
        Return strRegisterKey
    End Function
    ''' <summary>
    ''' Stops and then starts the instance's Windows service through net.exe, waiting up to 20
    ''' seconds for each command and reporting timeouts or non-zero exit codes without throwing.
    ''' </summary>
    Private Sub _RestartReportingService(ByVal oReportingServiceInfo As ReportingServiceInfo)
        Dim intMajorVersion As Integer = 0
        ' Only the text before the first dot is parsed, so "13.0.1601.5" gives 13; a non-numeric
        ' version leaves 0, which takes the older naming branch.
        Int32.TryParse(oReportingServiceInfo.Version.Split(New Char() {"."c})(0), intMajorVersion)
        Dim strFullInstance As String = String.Empty

        ' Below major version 14 the service name includes the instance, e.g. "SQL Server
        ' Reporting Services (MSSQLSERVER)"; from 14 on, the fixed name without an instance is
        ' used.
        If intMajorVersion < 14 Then
            strFullInstance = "SQL Server Reporting Services (" & _ExtractInstanceName(oReportingServiceInfo.Instance) & ")"
        Else
            strFullInstance = "SQL Server Reporting Services"
        End If

        Dim oSC As Process
        RaiseEvent StatusEvent(InstallManagerEventType.StoppingService, strFullInstance)

        ' Standard error is redirected so net.exe's message can be forwarded on failure;
        ' redirection requires UseShellExecute to be False.
        oSC = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() _
            With {.Arguments = "STOP """ & strFullInstance & """", _
                  .WindowStyle = ProcessWindowStyle.Hidden, _
                  .CreateNoWindow = True, _
                  .FileName = "net.exe", _
                  .RedirectStandardError = True, _
                  .UseShellExecute = False})
        ' ExitCode is read only after WaitForExit returned True, since reading it on a running
        ' process throws; after a timeout the start below is still attempted.
        If Not oSC.WaitForExit(20000) Then
            RaiseEvent StatusEvent(InstallManagerEventType.ErrorEvent, "Timeout while stopping " & strFullInstance)
        ElseIf oSC.ExitCode <> 0 Then ' error in service
            RaiseEvent StatusEvent(InstallManagerEventType.ErrorEvent, oSC.StandardError.ReadToEnd)
        End If
        oSC.Dispose()

        ' The start runs whatever the stop outcome was, so a failed stop still ends with a start
        ' attempt.
        RaiseEvent StatusEvent(InstallManagerEventType.StartingService, strFullInstance)
        oSC = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() _
           With {.Arguments = "START """ & strFullInstance & """", _
                 .WindowStyle = ProcessWindowStyle.Hidden, _
                 .CreateNoWindow = True, _
                 .FileName = "net.exe", _
                 .RedirectStandardError = True, _
                 .UseShellExecute = False})
        If Not oSC.WaitForExit(20000) Then
            RaiseEvent StatusEvent(InstallManagerEventType.ErrorEvent, "Timeout while starting " & strFullInstance)
        ElseIf oSC.ExitCode <> 0 Then ' error in service
            RaiseEvent StatusEvent(InstallManagerEventType.ErrorEvent, oSC.StandardError.ReadToEnd)
        End If
        oSC.Dispose()
    End Sub
    ''' <summary>
    ''' Performs the same edit as ConfigureReportingService, but for a code group named
    ''' BarcodeControl; the reader is closed before Save writes back to the same path.
    ''' </summary>
    Friend Sub ConfigureReportingService_OldDLL(ByVal strConfigFilePath As String, ByVal strDLLPath As String)
        Dim oXDoc As XDocument = Nothing
        Dim oRootPath As XElement
        Using oUnreadXMLFile As XmlReader = XmlReader.Create(strConfigFilePath)
            oXDoc = XDocument.Load(oUnreadXMLFile)
        End Using

        oRootPath = GenerateRootPath(oXDoc)


        Dim oBarcodeGroupElement As XElement
        ' Matches a direct child CodeGroup of the returned group that has both
        ' class="UnionCodeGroup" and Name="BarcodeControl"; only the first match is used.
        oBarcodeGroupElement = oRootPath.Elements().Where(Function(oElem) oElem.Name = "CodeGroup" _
                                                                     AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "UnionCodeGroup").FirstOrDefault() IsNot Nothing _
                                                                     AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "Name" AndAlso oAttr.Value = "BarcodeControl").FirstOrDefault() IsNot Nothing).FirstOrDefault()

        If oBarcodeGroupElement IsNot Nothing Then
            oBarcodeGroupElement.SetAttributeValue("PermissionSetName", "FullTrust")

            If oBarcodeGroupElement.Elements.Where(Function(oElem) oElem.Name = "IMembershipCondition" _
                                                          AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "UrlMembershipCondition").FirstOrDefault() IsNot Nothing _
                                                          AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "Url" AndAlso oAttr.Value = strDLLPath).FirstOrDefault() IsNot Nothing).FirstOrDefault() Is Nothing Then

                ' Added only when no condition with the same Url exists, so repeated runs with one
                ' path add nothing.
                oBarcodeGroupElement.Add(<IMembershipCondition class="UrlMembershipCondition" version="1" Url=<%= strDLLPath %>/>)
            End If
        Else
            oRootPath.Add(<CodeGroup class="UnionCodeGroup" Name="BarcodeControl" version="1" PermissionSetName="FullTrust" Description="This code group grants ConnectCodeBarcodeLibrary.dll FullTrust permission.">
                              <IMembershipCondition class="UrlMembershipCondition" version="1" Url=<%= strDLLPath %>/>
                          </CodeGroup>)


        End If

        oXDoc.Save(strConfigFilePath)

    End Sub
    ''' <summary>
    ''' Grants FullTrust to the library at strDLLPath inside the policy file. The whole file is
    ''' loaded and the reader closed before Save writes back to the same path. An existing
    ''' BarcodeFonts group is forced to FullTrust and gains a Url condition for the path only if it
    ''' lacks one; otherwise a new group carrying that condition is appended. A second run with the
    ''' same path adds nothing new.
    ''' </summary>
    Friend Sub ConfigureReportingService(ByVal strConfigFilePath As String, ByVal strDLLPath As String)
        Dim oXDoc As XDocument = Nothing
        Dim oRootPath As XElement
        Using oUnreadXMLFile As XmlReader = XmlReader.Create(strConfigFilePath)
            oXDoc = XDocument.Load(oUnreadXMLFile)
        End Using

        oRootPath = GenerateRootPath(oXDoc)


        Dim oBarcodeGroupElement As XElement
        ' Attribute values compare case-sensitively, so a group named "barcodefonts" is not
        ' matched and a further BarcodeFonts group would be appended.
        oBarcodeGroupElement = oRootPath.Elements().Where(Function(oElem) oElem.Name = "CodeGroup" _
                                                                     AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "UnionCodeGroup").FirstOrDefault() IsNot Nothing _
                                                                     AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "Name" AndAlso oAttr.Value = "BarcodeFonts").FirstOrDefault() IsNot Nothing).FirstOrDefault()

        If oBarcodeGroupElement IsNot Nothing Then
            ' Replaces whatever permission set name the existing group had.
            oBarcodeGroupElement.SetAttributeValue("PermissionSetName", "FullTrust")

            If oBarcodeGroupElement.Elements.Where(Function(oElem) oElem.Name = "IMembershipCondition" _
                                                          AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "UrlMembershipCondition").FirstOrDefault() IsNot Nothing _
                                                          AndAlso oElem.Attributes.Where(Function(oAttr) oAttr.Name = "Url" AndAlso oAttr.Value = strDLLPath).FirstOrDefault() IsNot Nothing).FirstOrDefault() Is Nothing Then

                oBarcodeGroupElement.Add(<IMembershipCondition class="UrlMembershipCondition" version="1" Url=<%= strDLLPath %>/>)
            End If
        Else
            ' The new group is appended after any sibling groups under the innermost
            ' FirstMatchCodeGroup.
            oRootPath.Add(<CodeGroup class="UnionCodeGroup" Name="BarcodeFonts" version="1" PermissionSetName="FullTrust" Description="This code group grants ConnectCodeBarcodeFontsLibrary.dll FullTrust permission.">
                              <IMembershipCondition class="UrlMembershipCondition" version="1" Url=<%= strDLLPath %>/>
                          </CodeGroup>)


        End If

        ' Save rewrites the whole document in place, which is why the caller backs the file up
        ' first.
        oXDoc.Save(strConfigFilePath)

    End Sub
    ''' <summary>
    ''' Walks configuration/mscorlib/security/policy/PolicyLevel, then a CodeGroup with class
    ''' FirstMatchCodeGroup and a nested FirstMatchCodeGroup, creates each missing element, and
    ''' returns the innermost group. After each Add the level is queried again from the document to
    ''' get the element just inserted. New elements get empty string content, which LINQ to XML
    ''' writes as an open and close tag pair.
    ''' </summary>
    Private Function GenerateRootPath(ByVal oXDocument As XDocument) As XElement
        Dim oRootElement As XElement
        oRootElement = oXDocument.Elements("configuration").FirstOrDefault()

        If oRootElement Is Nothing Then
            oXDocument.Add(New XElement("configuration", ""))
            oRootElement = oXDocument.Elements("configuration").FirstOrDefault()
        End If

        Dim oPathElement As XElement
        oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").FirstOrDefault()

        If oPathElement Is Nothing Then
            oRootElement.Add(New XElement("mscorlib", ""))
            oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").FirstOrDefault()
        End If

        oRootElement = oPathElement
        oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").FirstOrDefault()

        If oPathElement Is Nothing Then
            oRootElement.Add(New XElement("security", ""))
            oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").FirstOrDefault()
        End If

        oRootElement = oPathElement
        oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").FirstOrDefault()

        If oPathElement Is Nothing Then
            oRootElement.Add(New XElement("policy", ""))
            oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").FirstOrDefault()
        End If

        oRootElement = oPathElement
        oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").Elements("PolicyLevel").FirstOrDefault()

        If oPathElement Is Nothing Then
            oRootElement.Add(New XElement("PolicyLevel", ""))
            oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").Elements("PolicyLevel").FirstOrDefault()
        End If

        oRootElement = oPathElement
        oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").Elements("PolicyLevel").Elements("CodeGroup").Where(Function(oELem) oELem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "FirstMatchCodeGroup").FirstOrDefault() IsNot Nothing).FirstOrDefault()

        If oPathElement Is Nothing Then
            oRootElement.Add(New XElement("CodeGroup", New XAttribute("class", "FirstMatchCodeGroup"), New XAttribute("version", "1"), New XAttribute("PermissionSetName", "Nothing"), ""))
            oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").Elements("PolicyLevel").Elements("CodeGroup").Where(Function(oELem) oELem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "FirstMatchCodeGroup").FirstOrDefault() IsNot Nothing).FirstOrDefault()
        End If

        oRootElement = oPathElement
        ' The search runs over the children of all CodeGroup elements under PolicyLevel and
        ' returns the first whose class is FirstMatchCodeGroup.
        oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").Elements("PolicyLevel").Elements("CodeGroup").Elements("CodeGroup").Where(Function(oELem) oELem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "FirstMatchCodeGroup").FirstOrDefault() IsNot Nothing).FirstOrDefault()

        If oPathElement Is Nothing Then
            ' A created inner group gets the Execution permission set and a description; the
            ' barcode group is then placed inside it.
            oRootElement.Add(New XElement("CodeGroup", New XAttribute("class", "FirstMatchCodeGroup"), New XAttribute("version", "1"), New XAttribute("PermissionSetName", "Execution"), New XAttribute("Description", "This code group grants MyComputer code Execution permission. "), ""))
            oPathElement = oXDocument.Elements("configuration").Elements("mscorlib").Elements("security").Elements("policy").Elements("PolicyLevel").Elements("CodeGroup").Elements("CodeGroup").Where(Function(oELem) oELem.Attributes.Where(Function(oAttr) oAttr.Name = "class" AndAlso oAttr.Value = "FirstMatchCodeGroup").FirstOrDefault() IsNot Nothing).FirstOrDefault()
        End If

        oRootElement = oPathElement
        Return oRootElement
    End Function
    ''' <summary>
    ''' Lists Reporting Services instances under the given key: subkeys starting with MSRS, plus a
    ''' subkey named exactly SSRS. An instance is added only when both its CurrentVersion value and
    ''' its path value exist; otherwise Continue For skips it, and leaving the Using blocks still
    ''' disposes the opened keys. A missing subkey yields an empty list, not Nothing.
    ''' </summary>
    Friend Shared Function SearchInstalledPathRegistry(ByVal oRoot As RegistryKey, ByVal strSubKeyName As String) As List(Of ReportingServiceInfo)
        Dim colReportingServiceInfo As New List(Of ReportingServiceInfo)
        ' Open a subKey as read-only.
        Using reg As RegistryKey = oRoot.OpenSubKey(strSubKeyName)
            If reg IsNot Nothing Then
                For Each SubKeyName In reg.GetSubKeyNames
                    ' The prefix test ignores case. A name starting with MSRS cannot equal SSRS,
                    ' so each subkey yields at most one entry.
                    If SubKeyName.StartsWith("MSRS", StringComparison.InvariantCultureIgnoreCase) Then
                        ' 64 bit RS = MSRS11.MSSQLSERVER2012
                        ' 32 bit RS = MSRS11.SQLWAREHOUSE
                        Dim oReportingServiceInfo As ReportingServiceInfo
                        ' The full subkey name is stored as the instance, e.g.
                        ' "MSRS13.MSSQLSERVER"; _ExtractInstanceName later strips the part before
                        ' the dot.
                        oReportingServiceInfo = New ReportingServiceInfo With {.Instance = SubKeyName}

                        Using oInstanceRegistry As RegistryKey = reg.OpenSubKey(SubKeyName & "\MSSQLServer\CurrentVersion")
                            If oInstanceRegistry IsNot Nothing Then
                                Dim oCurrentVersion As Object
                                oCurrentVersion = oInstanceRegistry.GetValue("CurrentVersion")

                                If oCurrentVersion IsNot Nothing Then
                                    ' The registry object is converted late-bound to the property
                                    ' type; _RestartReportingService later splits this version on
                                    ' dots.
                                    oReportingServiceInfo.Version = oCurrentVersion
                                Else
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        End Using
                        Using oInstanceRegistry As RegistryKey = reg.OpenSubKey(SubKeyName & "\Setup")
                            If oInstanceRegistry IsNot Nothing Then
                                Dim oCurrentPath As Object
                                oCurrentPath = oInstanceRegistry.GetValue("SQLPath")
                                If oCurrentPath IsNot Nothing Then
                                    oReportingServiceInfo.Path = oCurrentPath
                                Else
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        End Using
                        colReportingServiceInfo.Add(oReportingServiceInfo)
                    End If

                    ' The SSRS key is read like the MSRS keys, but its path comes from
                    ' InstallRootDirectory.
                    If SubKeyName.Equals("SSRS", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim oReportingServiceInfo As ReportingServiceInfo
                        oReportingServiceInfo = New ReportingServiceInfo With {.Instance = SubKeyName}

                        Using oInstanceRegistry As RegistryKey = reg.OpenSubKey(SubKeyName & "\MSSQLServer\CurrentVersion")
                            If oInstanceRegistry IsNot Nothing Then
                                Dim oCurrentVersion As Object
                                oCurrentVersion = oInstanceRegistry.GetValue("CurrentVersion")

                                If oCurrentVersion IsNot Nothing Then
                                    oReportingServiceInfo.Version = oCurrentVersion
                                Else
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        End Using
                        Using oInstanceRegistry As RegistryKey = reg.OpenSubKey(SubKeyName & "\Setup")
                            If oInstanceRegistry IsNot Nothing Then
                                Dim oCurrentPath As Object
                                oCurrentPath = oInstanceRegistry.GetValue("InstallRootDirectory")
                                If oCurrentPath IsNot Nothing Then
                                    oReportingServiceInfo.Path = oCurrentPath
                                    ' A trailing backslash is ensured first, so both "D:\RS" and
                                    ' "D:\RS\" become "D:\RS\SSRS".
                                    If oReportingServiceInfo.Path.EndsWith("\") = False Then
                                        oReportingServiceInfo.Path &= "\"
                                    End If
                                    oReportingServiceInfo.Path &= "SSRS"
                                Else
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        End Using
                        colReportingServiceInfo.Add(oReportingServiceInfo)
                    End If
                Next
            End If
        End Using
        Return colReportingServiceInfo
    End Function
    Private Shared ReadOnly Property SetupLocationRoot As String
        Get
            ' The folder of the running application, from which the library source path is built.
            Return My.Application.Info.DirectoryPath
        End Get
    End Property
    ''' <summary>
    ''' Handles each path independently; a failed add is reported with its Win32 code and the loop
    ''' moves on to the next font.
    ''' </summary>
    Public Sub InstallFonts(ByVal colFontPaths As List(Of String))
        For Each strFontPath In colFontPaths
            ' AddFontResource returns 0 on failure, and only then is the last Win32 error read. It
            ' makes the font available for the session only, so an added font is also copied into
            ' the system Fonts folder, unless already there, and registered, to stay after a reboot.
            Dim intAdded As Integer = AddFontResource(strFontPath)
            ' Read immediately after the call, before another interop call can replace the error;
            ' it matters only when intAdded is 0.
            Dim intError As Integer = Runtime.InteropServices.Marshal.GetLastWin32Error()
            If intAdded = 0 Then
                RaiseEvent StatusEvent(InstallManagerEventType.ErrorEvent, "Error While installing font " & strFontPath & " Error code (win32 error code): " & intError)
            Else
                ' Only the file name is kept, so two sources with the same name map to one
                ' destination.
                Dim strInstalledFont As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), Path.GetFileName(strFontPath))
                If Not File.Exists(strInstalledFont) Then File.Copy(strFontPath, strInstalledFont)
                ' Uses the 64-bit view of HKLM, and CreateSubKey opens the key when it exists.
                ' "Foo.ttf" is recorded as the value "Foo (TrueType)" with data "Foo.ttf", and a
                ' rerun overwrites that same value.
                Using oFontsKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts")
                    oFontsKey.SetValue(Path.GetFileNameWithoutExtension(strFontPath) & " (TrueType)", Path.GetFileName(strFontPath))
                End Using
            End If
        Next
    End Sub
End Class
