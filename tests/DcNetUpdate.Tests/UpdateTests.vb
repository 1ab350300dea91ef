''' <summary>
''' The jobs of DcNetUpdate: the program as it runs (the built DcNetUpdate.exe under mono, with the
''' stand-ins in stubs/), its window in this process, and WI's public calls in this process.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private Const UpgradeCode As String = "{E7C19C82-8A81-4263-B5BE-9DA00355EB38}"
    Private Const ProductName As String = "Document Client .NET"

    ''' <summary>
    ''' xUnit creates a new instance for each test and calls Dispose after it, so every test gets
    ''' its own temporary tree, and Dispose deletes that tree whole.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "dcnetupdate-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Packages As String = Directory.CreateDirectory(Path.Combine(Dir, "pkgs")).FullName
    Private ReadOnly Source As String = Directory.CreateDirectory(Path.Combine(Dir, "source")).FullName
    ''' <summary>
    ''' The stub Installer reads this file through MSI_PRODUCTS, and the tests read it back to see
    ''' what was installed.
    ''' </summary>
    Private ReadOnly Products As String = Path.Combine(Dir, "products.txt")
    Private ReadOnly Client As String = Path.Combine(Dir, "client.sh")
    Private ReadOnly Mark As String = Path.Combine(Dir, "client-ran")

    Public Sub New()
        Packaged("2.0.0", "2.1.0")
        File.WriteAllText(Client, "#!/bin/sh" & vbLf & "touch '" & Mark & "'" & vbLf)
        ' The program can only start the script if it is executable, and WaitForExit makes the
        ' mode change finish before any test runs.
        Process.Start("chmod", "+x " & Client).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    Private Sub Packaged(ByVal PackageVersion As String, ByVal PatchVersion As String)
        File.WriteAllText(Path.Combine(Packages, ProductName & ".msi"), "ProductCode={NEW}" & vbLf & "ProductName=" & ProductName & vbLf & "ProductVersion=" & PackageVersion & vbLf & "UpgradeCode=" & UpgradeCode & vbLf)
        File.WriteAllText(Path.Combine(Packages, ProductName & ".msp"), "UpgradeCode=" & UpgradeCode & vbLf & "ProductVersion=" & PatchVersion & vbLf)
    End Sub

    Private Sub Installed(ByVal ParamArray Lines As String())
        File.WriteAllText(Products, String.Join(vbLf, Lines) & vbLf)
    End Sub

    Private Function ProductLine(ByVal Code As String, ByVal Version As String, Optional ByVal Upgrade As String = UpgradeCode, Optional ByVal Package As String = "old.msi") As String
        ' The fields follow the order in which the stub InstallerClass splits them: code, name,
        ' upgrade code, version, install source, package. The install source is Source.
        Return String.Join(vbTab, Code, ProductName, Upgrade, Version, Source, Package)
    End Function

    ''' <summary>Runs DcNetUpdate.exe as a user would and waits until its window has closed.</summary>
    Private Sub RunProgram(ByVal ParamArray Args As String())
        Dim Stubs As String = AppDomain.CurrentDomain.BaseDirectory
        ' The loop climbs from the test output folder until an ancestor holds stubs/msiexec.exe,
        ' so the stubs are found wherever the tests are built.
        Do Until File.Exists(Path.Combine(Stubs, "stubs", "msiexec.exe"))
            Stubs = Path.GetDirectoryName(Stubs.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' UseShellExecute must be False for the EnvironmentVariables set below to apply.
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DcNetUpdate.exe") & """ " & String.Join(" ", Args)) With {.UseShellExecute = False}
        ' Mono's MONO_IOMAP=all lets Windows-style paths, with backslashes or a different letter
        ' case, resolve on this file system.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Info.EnvironmentVariables("MSI_PRODUCTS") = Products
        ' The stubs folder goes first on PATH, so a command named msiexec resolves to
        ' stubs/msiexec.exe before any other.
        Info.EnvironmentVariables("PATH") = Path.Combine(Stubs, "stubs") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        Using Proc As Process = Process.Start(Info)
            Assert.True(Proc.WaitForExit(60000), "the window did not close by itself")
            Assert.Equal(0, Proc.ExitCode)
        End Using
    End Sub

    Private Function ClientRan() As Boolean
        ' This polls for up to 5 seconds (50 tries of 100 ms), because the program may exit before
        ' the client it started has touched the mark file.
        For Attempt As Integer = 1 To 50
            If File.Exists(Mark) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub PackageThenPatchAreInstalledInTheInstallSourceAndTheClientStarts()
        Installed(ProductLine("{OLD}", "1.0.0"))
        ' The arguments are the packages folder, then the installed, package and patch versions,
        ' each part zero-padded to four digits, then the client.
        RunProgram(Packages, "0001.0000.0000.0000", "0002.0000.0000.0000", "0002.0001.0000.0000", Client)

        ' Installing the package replaces {OLD} with {NEW} and the new package name, and the patch
        ' then raises the version to 2.1.0.
        Assert.Equal(ProductLine("{NEW}", "2.1.0", Package:=ProductName & ".msi"), File.ReadAllText(Products).TrimEnd())
        Assert.True(File.Exists(Path.Combine(Source, ProductName & ".msi")))
        Assert.True(File.Exists(Path.Combine(Source, ProductName & ".msp")))
        Assert.True(ClientRan())
    End Sub

    <Fact>
    Public Sub VersionsAreComparedPartByPartAsNumbers()
        ' A build of 10000 is newer than 9999, though "1" sorts before "9".
        Installed(ProductLine("{OLD}", "1.0.9999"))
        Packaged("1.0.10000", "1.0.10001")
        RunProgram(Packages, "0001.0000.9999.0000", "0001.0000.10000.0000", "0001.0000.10001.0000", Client)

        Assert.Equal(ProductLine("{NEW}", "1.0.10001", Package:=ProductName & ".msi"), File.ReadAllText(Products).TrimEnd())
    End Sub

    <Fact>
    Public Sub PatchAloneIsAppliedWhenThePackageIsNotNewer()
        Installed(ProductLine("{NEW}", "2.0.0"))
        ' The installed and package versions are equal, so only the patch applies: the line keeps
        ' old.msi, and no .msi reaches Source.
        RunProgram(Packages, "0002.0000.0000.0000", "0002.0000.0000.0000", "0002.0001.0000.0000", Client)

        Assert.Equal(ProductLine("{NEW}", "2.1.0"), File.ReadAllText(Products).TrimEnd())
        Assert.False(File.Exists(Path.Combine(Source, ProductName & ".msi")))
        Assert.True(ClientRan())
    End Sub

    <Fact>
    Public Sub NothingNewerAndNoClientChangesAndStartsNothing()
        Installed(ProductLine("{NEW}", "2.1.0"))
        ' Installed 2.1.0 already equals the patch. The client path does not exist, yet the exit
        ' code must still be 0.
        RunProgram(Packages, "0002.0001.0000.0000", "0002.0000.0000.0000", "0002.0001.0000.0000", Path.Combine(Dir, "missing.sh"))

        Assert.Equal(ProductLine("{NEW}", "2.1.0"), File.ReadAllText(Products).TrimEnd())
        Assert.Empty(Directory.GetFiles(Source))
    End Sub

    <Fact>
    Public Sub FewerThanFiveArgumentsCloseAtOnceAndInstallNothing()
        Installed(ProductLine("{OLD}", "1.0.0"))
        ' With only four arguments and no client, {OLD} 1.0.0 and Source must stay as they were.
        RunProgram(Packages, "0001.0000.0000.0000", "0002.0000.0000.0000", "0002.0001.0000.0000")

        Assert.Equal(ProductLine("{OLD}", "1.0.0"), File.ReadAllText(Products).TrimEnd())
        Assert.Empty(Directory.GetFiles(Source))
    End Sub

    <Fact>
    Public Sub WindowShowsItsStepsDisablesCloseAndClosesByItself()
        ' In this process the arguments are the test host's, never five: the window does no work.
        Dim Frm As New Global.DcNetUpdate.DcNetUpdate()
        Dim Shown As New List(Of String)
        ' The window closes by itself, so its state is read in FormClosing, while the controls
        ' still exist; Application.Run returns after that.
        AddHandler Frm.FormClosing, Sub()
                                        Shown.AddRange({Frm.Text, Frm.ControlBox.ToString(), Frm.lblRicercaVersioni.Text, Frm.lblAvvio.Text, Frm.lblVersione.Text})
                                        Shown.Add(DirectCast(Frm.imgWork_1.Image, Drawing.Bitmap).GetPixel(0, 0).ToArgb().ToString("X"))
                                        ' This is True only when the fourth step icon is set and
                                        ' the second work icon is empty.
                                        Shown.Add((Frm.imgStep_4.Image IsNot Nothing AndAlso Frm.imgWork_2.Image Is Nothing).ToString())
                                    End Sub
        Application.Run(Frm)

        Assert.Equal({"Aggiornamento Document Client .NET", "False", "Versione installata:", "Avvio"}, Shown.GetRange(0, 4))
        Assert.Matches("^Versione \d+\.\d+\.\d+\.\d+$", Shown(4))
        Assert.Equal({"FF005ADC", "True"}, Shown.GetRange(5, 2))
    End Sub

    <Fact>
    Public Sub StepIconsSetByTheBackgroundWorkAreSetOnTheWindowsThread()
        ' With this check on, as under a debugger, a control touched from another thread throws. The
        ' window is not shown, so it starts no work of its own.
        Dim Frm As New Global.DcNetUpdate.DcNetUpdate()
        Dim Errore As Exception = Nothing
        Dim Work As New Threading.Thread(Sub()
                                             Try
                                                 ' SetIconStep is private, so reflection reaches it,
                                                 ' and it is called from this worker thread as the
                                                 ' background work would call it.
                                                 GetType(Global.DcNetUpdate.DcNetUpdate).GetMethod("SetIconStep", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Frm, {True})
                                             Catch eX As Exception
                                                 Errore = eX
                                             End Try
                                         End Sub)
        ' This setting applies to every control in the process, so Finally turns it back off to
        ' keep other tests unaffected.
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            ' Reading the handles makes the window and its first icon on this thread.
            Assert.NotEqual(Frm.Handle, Frm.imgWork_1.Handle)
            Work.Start()
            ' Pumping messages lets a call marshalled here with a blocking Invoke complete instead
            ' of waiting forever.
            Do While Work.IsAlive
                Application.DoEvents()
            Loop
        Finally
            Control.CheckForIllegalCrossThreadCalls = False
        End Try

        ' An exception from the call arrives wrapped in a TargetInvocationException and fails the
        ' test here.
        Assert.Null(Errore)
        ' The pixel has the same colour as in the window test, so the call did set the icon.
        Assert.Equal(&HFF005ADC, DirectCast(Frm.imgWork_1.Image, Drawing.Bitmap).GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub WIFindsTheProductByNameAndUpgradeCode()
        File.WriteAllText(Path.Combine(Source, "present.msi"), "")
        ' Both products have the same name, but only the second has the right upgrade code, so
        ' matching by name alone could give 9.9.9.
        Installed(ProductLine("{OTHER}", "9.9.9", "{ANOTHER-UPGRADE-CODE}", "other.msi"),
                  ProductLine("{NEW}", "2.10.3", Package:="present.msi"))
        ' WI runs in this process, so the stub Installer it creates reads this variable.
        Environment.SetEnvironmentVariable("MSI_PRODUCTS", Products)

        ' Each part of 2.10.3 is padded to four digits, and the missing fourth part becomes 0000.
        Assert.Equal("0002.0010.0003.0000", GetMWIInstalledProductVersion(ProductName, UpgradeCode))
        Assert.Equal("2.10.3", GetMWIInstalledProductVersion(ProductName, UpgradeCode, False))
        Assert.Equal(Source, GetMWIInstalledProductInstallSource(ProductName, UpgradeCode))
        Assert.True(IsMWIProductPackagePresent(ProductName, UpgradeCode))
        Assert.Equal("", GetMWIInstalledProductVersion("Another product", UpgradeCode))

        Installed(ProductLine("{NEW}", "2.10.3", Package:="absent.msi"))
        Assert.False(IsMWIProductPackagePresent(ProductName, UpgradeCode))

        Dim Exe As String = GetType(UpdateTests).Assembly.Location
        Assert.Equal("0002.0005.0000.0007", GetMWIInstalledExeVersion(Exe))
        Assert.Equal("2.5.7", GetMWIInstalledExeVersion(Exe, False))
    End Sub

End Class
