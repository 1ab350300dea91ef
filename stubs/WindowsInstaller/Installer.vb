' Stand-in for the Windows Installer's automation objects (WindowsInstaller.Installer and Session),
' holding only the members that WI.vb calls. The installed products are read from the plain text
' file named by the environment variable MSI_PRODUCTS, one product a line, tab-separated:
' product code, product name, upgrade code, version, install source, package name.
Public Enum MsiUILevel
    msiUILevelNone = 2
End Enum

Public Interface Installer
    Property UILevel As MsiUILevel
    ReadOnly Property Products As IList(Of String)
    ReadOnly Property ProductInfo(ByVal Product As String, ByVal Attribute As String) As String
    Function OpenProduct(ByVal Product As String) As Session
    Function FileVersion(ByVal FilePath As String) As String
End Interface

Public Class Session
    Private ReadOnly mstrUpgradeCode As String

    Friend Sub New(ByVal UpgradeCode As String)
        mstrUpgradeCode = UpgradeCode
    End Sub

    Public ReadOnly Property ProductProperty(ByVal Name As String) As String
        Get
            If Name = "UpgradeCode" Then Return mstrUpgradeCode
            ' Unlike the real Session.ProductProperty, which returns the named property of the
            ' product, this stub gives an empty string for every name but UpgradeCode.
            Return String.Empty
        End Get
    End Property
End Class

<ProgId("WindowsInstaller.Installer")>
Public Class InstallerClass
    Implements Installer

    Private Shared ReadOnly Attributes As String() = {"", "InstalledProductName", "", "VersionString", "InstallSource", "PackageName"}
    Private ReadOnly mProducts As New Dictionary(Of String, String())

    Public Sub New()
        Dim FileName As String = Environment.GetEnvironmentVariable("MSI_PRODUCTS")
        If String.IsNullOrEmpty(FileName) OrElse Not IO.File.Exists(FileName) Then Return
        For Each Line As String In IO.File.ReadAllLines(FileName)
            Dim Fields As String() = Line.Split(ControlChars.Tab)
            If Fields.Length = Attributes.Length Then mProducts(Fields(0)) = Fields
        Next
    End Sub

    ''' <summary>
    ''' The level is only stored here and nothing reads it, whereas in the real Installer it sets
    ''' the user interface level of the installs it starts.
    ''' </summary>
    Public Property UILevel As MsiUILevel Implements Installer.UILevel

    Public ReadOnly Property Products As IList(Of String) Implements Installer.Products
        Get
            Return New List(Of String)(mProducts.Keys)
        End Get
    End Property

    Public ReadOnly Property ProductInfo(ByVal Product As String, ByVal Attribute As String) As String Implements Installer.ProductInfo
        Get
            Dim Index As Integer = Array.IndexOf(Attributes, Attribute)
            If Index < 1 OrElse Not mProducts.ContainsKey(Product) Then Throw New ArgumentException("Unknown product or attribute", Attribute)
            Return mProducts(Product)(Index)
        End Get
    End Property

    Public Function OpenProduct(ByVal Product As String) As Session Implements Installer.OpenProduct
        If Not mProducts.ContainsKey(Product) Then Throw New ArgumentException("Unknown product", Product)
        Return New Session(mProducts(Product)(2))
    End Function

    Public Function FileVersion(ByVal FilePath As String) As String Implements Installer.FileVersion
        Return FileVersionInfo.GetVersionInfo(FilePath).FileVersion
    End Function
End Class
