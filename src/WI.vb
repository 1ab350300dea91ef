Imports System.Reflection
Imports System.Windows.Forms
Imports System.IO


''' <summary>
''' Lets callers use these functions without the module prefix.
''' </summary>
<HideModuleName()> _
Public Module WI


    ''' <summary>
    ''' Restituisce la versione del prodotto specificato (la prima trovata)
    ''' </summary>
    ''' <param name="InstalledProductName">Nome del prodotto</param>
    ''' <param name="UpdateCode">UpdateCode (Upgrade Code) su cui filtrare la ricerca</param>
    ''' <returns>Versione del prodotto</returns>
    ''' <remarks>E' "impossibile" verificare se uno specifico aggiornamento sia stato
    ''' applicato a un'installazione di un prodotto basato su pacchetto MSI (poiché ogni
    ''' MsiKey può rappresentare un prodotto diverso) pertanto in questo caso è necessario
    ''' che per ogni installazione MSI sia stato previsto uno UpgradeCode, che tutte le
    ''' versioni siano prodotte sempre con gli stessi UpgradeCode per ogni "linea di prodotto".
    ''' In fase di rilascio di un aggiornamento deve poi essere prodotto un nuovo pacchetto
    ''' MSI (sempre con lo stesso UpgradeCode e con numerazione di versione maggiore) in
    ''' modo da permettere comunque l'aggiornamento dell'installazione mediante la normale
    ''' procedura MSI (Aggiunta/Rimozione programmi) qualora gli aggiornamenti vengano
    ''' ripristinati in questo modo.</remarks>
    Public Function GetMWIInstalledProductVersion(ByVal InstalledProductName As String, ByVal UpdateCode As String, Optional ByVal StringaEstesa As Boolean = True) As String
        'In questo modo il controllo deve essere effettuato mediante gli UpgradeCode
        Try
            Dim Installer As WindowsInstaller.Installer
            Dim InstallProductKey As String
            Dim Session As WindowsInstaller.Session
            Dim StrUpdateCode As String
            Dim ProductName As String
            Dim Versione() As String

            Installer = CreateObject("WindowsInstaller.Installer")
            ' No installer UI is shown while products are opened and queried.
            Installer.UILevel = WindowsInstaller.MsiUILevel.msiUILevelNone
            ' Returns on the first product in the installer's enumeration order that matches both
            ' the name and the upgrade code.
            For Indice As Integer = 0 To Installer.Products.Count - 1
                InstallProductKey = Installer.Products(Indice)
                ProductName = Installer.ProductInfo(InstallProductKey, "InstalledProductName")
                If ProductName = InstalledProductName Then
                    ' The upgrade code is read from the opened product's properties, so a product
                    ' is opened only when its name already matches.
                    Session = Installer.OpenProduct(InstallProductKey)
                    If Session IsNot Nothing Then
                        StrUpdateCode = Session.ProductProperty("UpgradeCode")
                        If StrUpdateCode = UpdateCode Then
                            Versione = Split(Installer.ProductInfo(InstallProductKey, "VersionString"), ".")
                            If StringaEstesa Then
                                ' Pads the first three parts to four digits and always sets the
                                ' fourth to "0000". For example, "1.2.3" becomes
                                ' "0001.0002.0003.0000". Fewer than three parts, or a non-numeric
                                ' part, throws and is caught below as an empty result.
                                Return String.Concat(Int32.Parse(Versione(0)).ToString("0000"), ".", Int32.Parse(Versione(1)).ToString("0000"), ".", Int32.Parse(Versione(2)).ToString("0000"), ".0000")
                            Else
                                Return Join(Versione, ".")
                            End If
                        End If

                    End If
                End If
            Next
            Return String.Empty
        Catch
            ' Any installer or parsing error gives the same empty string as "not found", so
            ' callers cannot tell the two apart.
            Return String.Empty
        End Try
    End Function

    Private Function NormalizzaPercorso(ByVal Percorso As String) As String
        Dim PercorsoNorm As String

        PercorsoNorm = Environment.ExpandEnvironmentVariables(Percorso)
        ' Removes a single trailing backslash so callers can append "\" and a file name. For
        ' example, "C:\Setup\" becomes "C:\Setup".
        If Right(PercorsoNorm, 1) = "\" Then
            Return Left(PercorsoNorm, Len(PercorsoNorm) - 1)
        Else
            Return PercorsoNorm
        End If
    End Function

    ''' <summary>
    ''' Restituisce il percorso di installazione specificato in fase di installazione
    ''' </summary>
    ''' <param name="InstalledProductName">Nome del prodotto</param>
    ''' <param name="UpdateCode">UpdateCode (Upgrade Code) su cui filtrare la ricerca</param>
    ''' <returns>Percorso</returns>
    Public Function GetMWIInstalledProductInstallSource(ByVal InstalledProductName As String, ByVal UpdateCode As String) As String
        Try
            Dim Installer As WindowsInstaller.Installer
            Dim InstallProductKey As String
            Dim Session As WindowsInstaller.Session
            Dim StrUpdateCode As String
            Dim ProductName As String

            Installer = CreateObject("WindowsInstaller.Installer")
            Installer.UILevel = WindowsInstaller.MsiUILevel.msiUILevelNone
            For Indice As Integer = 0 To Installer.Products.Count - 1
                InstallProductKey = Installer.Products(Indice)
                ProductName = Installer.ProductInfo(InstallProductKey, "InstalledProductName")
                If ProductName = InstalledProductName Then
                    Session = Installer.OpenProduct(InstallProductKey)
                    If Session IsNot Nothing Then
                        StrUpdateCode = Session.ProductProperty("UpgradeCode")
                        If StrUpdateCode = UpdateCode Then
                            Return NormalizzaPercorso(Installer.ProductInfo(InstallProductKey, "InstallSource"))
                        End If

                    End If
                End If
            Next
            Return String.Empty
        Catch
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Restituisce la versione dell'eseguibile specificato
    ''' </summary>
    ''' <param name="File">Percorso del file.exe</param>
    ''' <returns>Versione del file</returns>
    Public Function GetMWIInstalledExeVersion(ByVal File As String, Optional ByVal StringaEstesa As Boolean = True) As String
        Dim Installer As WindowsInstaller.Installer
        Dim Versione As String
        Dim VersionArray() As String

        Installer = CreateObject("WindowsInstaller.Installer")
        Installer.UILevel = WindowsInstaller.MsiUILevel.msiUILevelNone
        Versione = Installer.FileVersion(File)
        VersionArray = Split(Versione, ".")
        Installer = Nothing
        If UBound(VersionArray) = 3 Then
            If StringaEstesa Then
                Return String.Concat(Int32.Parse(VersionArray(0)).ToString("0000"), ".", Int32.Parse(VersionArray(1)).ToString("0000"), ".", Int32.Parse(VersionArray(2)).ToString("0000"), ".", Int32.Parse(VersionArray(3)).ToString("0000"))
            Else
                Return String.Concat(Int32.Parse(VersionArray(0)).ToString, ".", Int32.Parse(VersionArray(1)).ToString, ".", Int32.Parse(VersionArray(3)).ToString)
            End If
        ElseIf UBound(VersionArray) = 2 Then
            If StringaEstesa Then
                ' A three-part version moves its third part into the fourth slot. For example,
                ' "1.2.3" becomes "0001.0002.0000.0003".
                Return String.Concat(Int32.Parse(VersionArray(0)).ToString("0000"), ".", Int32.Parse(VersionArray(1)).ToString("0000"), ".0000.", Int32.Parse(VersionArray(2)).ToString("0000"))
            Else
                Return Join(VersionArray, ".")
            End If
        Else
            ' Any other number of parts is returned unchanged. There is no Try here, so a
            ' non-numeric part throws to the caller.
            Return Versione
        End If
    End Function


    ''' <summary>
    ''' Procede all'installazione del pacchetto MSI
    ''' </summary>
    ''' <param name="InstalledProductName">Nome del prodotto</param>
    ''' <param name="UpdateCode">UpdateCode (Upgrade Code) su cui filtrare la ricerca</param>
    ''' <param name="PackagePath">Percorso del nuovo pacchetto da installare</param>
    ''' <returns>Versione del prodotto</returns>
    Public Function InstallaAggiornamento(ByVal InstalledProductName As String, ByVal UpdateCode As String, ByVal PackagePath As String) As String
        Try

            Dim InstallPath As String
            Dim Proc As Process

            InstallPath = GetMWIInstalledProductInstallSource(InstalledProductName, UpdateCode)
            ' When the product's source folder is known, the package is copied there, overwriting
            ' any file with the same name, and installed from that copy. Otherwise it is installed
            ' from where it is.
            If InstallPath.Length > 0 Then
                InstallPath = InstallPath & "\" & Path.GetFileName(PackagePath)
                If InstallPath <> PackagePath Then
                    File.Copy(PackagePath, InstallPath, True)
                Else
                    InstallPath = PackagePath
                End If
            Else
                InstallPath = PackagePath
            End If

            ' /qb shows basic progress only, /promptrestart asks before rebooting, and the quotes
            ' keep paths with spaces intact.
            Proc = Process.Start("msiexec.exe", String.Concat("/qb /promptrestart /i """, InstallPath, """"))
            ' Blocks until msiexec exits so the version read next reflects the install. The exit
            ' code is not read, so the returned version is the only sign of the outcome.
            Proc.WaitForExit()
            Proc.Dispose()
            Return GetMWIInstalledProductVersion(InstalledProductName, UpdateCode)
        Catch eX As Exception
            ' Errors are reported in a message box, so this must run where a UI can be shown. It
            ' returns an empty string.
            MessageBox.Show(eX.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Procede all'installazione della patch
    ''' </summary>
    ''' <param name="InstalledProductName">Nome del prodotto</param>
    ''' <param name="UpdateCode">UpdateCode (Upgrade Code) su cui filtrare la ricerca</param>
    ''' <param name="PatchPath">Percorso della patch da installare</param>
    ''' <returns>Versione del prodotto</returns>
    Public Function InstallaPatch(ByVal InstalledProductName As String, ByVal UpdateCode As String, ByVal PatchPath As String) As String
        Try

            Dim InstallPath As String
            Dim Proc As Process

            ' When the product's source folder is known, the patch is copied there and applied from
            ' that copy. Otherwise it is applied from where it is.
            InstallPath = GetMWIInstalledProductInstallSource(InstalledProductName, UpdateCode)
            If InstallPath.Length > 0 Then
                InstallPath = InstallPath & "\" & Path.GetFileName(PatchPath)
                File.Copy(PatchPath, InstallPath, True)
            Else
                InstallPath = PatchPath
            End If
            ' /p applies the file as a patch to the installed product.
            Proc = Process.Start("msiexec.exe", String.Concat("/qb /promptrestart /p """, InstallPath, """"))
            Proc.WaitForExit()
            Proc.Dispose()
            Return GetMWIInstalledProductVersion(InstalledProductName, UpdateCode)
        Catch eX As Exception
            MessageBox.Show(eX.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Verifica la presenza del pacchetto MSI nel percorso di installazione
    ''' </summary>
    ''' <param name="InstalledProductName">Nome del prodotto</param>
    ''' <param name="UpdateCode">UpdateCode (Upgrade Code) su cui filtrare la ricerca</param>
    ''' <returns>Versione del prodotto</returns>
    Public Function IsMWIProductPackagePresent(ByVal InstalledProductName As String, ByVal UpdateCode As String) As Boolean
        Try
            Dim Installer As WindowsInstaller.Installer
            Dim InstallProductKey As String
            Dim Session As WindowsInstaller.Session
            Dim ProductName As String
            Dim StrUpdateCode As String

            Installer = CreateObject("WindowsInstaller.Installer")
            Installer.UILevel = WindowsInstaller.MsiUILevel.msiUILevelNone
            For Indice As Integer = 0 To Installer.Products.Count - 1
                InstallProductKey = Installer.Products(Indice)
                ProductName = Installer.ProductInfo(InstallProductKey, "InstalledProductName")
                If ProductName = InstalledProductName Then
                    Session = Installer.OpenProduct(InstallProductKey)
                    If Session IsNot Nothing Then
                        StrUpdateCode = Session.ProductProperty("UpgradeCode")
                        If StrUpdateCode = UpdateCode Then
                            Dim PackageName As String
                            PackageName = Installer.ProductInfo(InstallProductKey, "PackageName")
                            ' Checks for the registered package file name inside the source
                            ' folder. If the file is missing, the loop goes on to any other
                            ' product with the same name and upgrade code.
                            If IO.File.Exists(NormalizzaPercorso(Installer.ProductInfo(InstallProductKey, "InstallSource")) & "\" & PackageName) Then
                                Return True
                            End If
                        End If

                    End If
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function
End Module
