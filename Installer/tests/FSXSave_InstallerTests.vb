Imports System.IO
Imports System.Xml
Imports Xunit

' Runs with MONO_IOMAP=all and MONO_REGISTRY_PATH at stubs/registry (SetupPath C:\FSX\), as the README says.
Public Class FSXSave_InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' The registry's SetupPath C:\FSX\ followed by Modules\FSXSave\FSXSave.exe, which is the path
    ''' the installer is expected to write.
    ''' </summary>
    Const Entry As String = "C:\FSX\Modules\FSXSave\FSXSave.exe"
    Private ReadOnly userRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly userFSX As String = Path.Combine(userRoot, "Microsoft", "FSX")
    Private ReadOnly commonMicrosoft As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Microsoft")
    Private ReadOnly commonFSX As String = Path.Combine(commonMicrosoft, "FSX")
    ''' <summary>
    ''' Field initializers run before the constructor creates commonFSX, so this records whether the
    ''' Microsoft folder was absent, and Dispose removes only a folder the tests made.
    ''' </summary>
    Private ReadOnly madeMicrosoft As Boolean = Not Directory.Exists(commonMicrosoft)

    Public Sub New()
        ' ApplicationData follows XDG_CONFIG_HOME; an all-users FSX folder already there is set aside.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", userRoot)
        Directory.CreateDirectory(userFSX)
        If Directory.Exists(commonFSX) Then Directory.Move(commonFSX, commonFSX & ".before-tests")
        ' Both FSX folders start empty, so each test sees only the EXE.xml files that it or the
        ' installer writes.
        Directory.CreateDirectory(commonFSX)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(userRoot, True)
        Directory.Delete(commonFSX, True)
        If Directory.Exists(commonFSX & ".before-tests") Then Directory.Move(commonFSX & ".before-tests", commonFSX)
        If madeMicrosoft Then Directory.Delete(commonMicrosoft)
    End Sub

    Private Shared Function Addons(ByVal file As String) As String()
        Dim doc As New XmlDocument
        doc.Load(file)
        ' Gives one Name=Path string for each Launch.Addon in document order, so the assertions
        ' also check where the installer put its entry.
        Return doc.SelectNodes("/SimBase.Document/Launch.Addon").Cast(Of XmlNode).Select(Function(n) n("Name").InnerText & "=" & n("Path").InnerText).ToArray()
    End Function

    Private Sub WriteExeXml(ByVal folder As String, ByVal ParamArray names() As String)
        File.WriteAllText(Path.Combine(folder, "EXE.xml"), "<SimBase.Document Type=""Launch"" version=""1,0""><Descr>Launch</Descr>" &
            String.Concat(names.Select(Function(n) "<Launch.Addon><Name>" & n & "</Name><Path>" & n & ".exe</Path></Launch.Addon>")) & "</SimBase.Document>")
    End Sub

    <Fact>
    Public Sub Install_WritesNewExeXmlWithTheEntryForUserAndAllUsers()
        Install()

        Assert.Equal({"FSXSave=" & Entry}, Addons(Path.Combine(userFSX, "EXE.xml")))
        Assert.Equal({"FSXSave=" & Entry}, Addons(Path.Combine(commonFSX, "EXE.xml")))
    End Sub

    <Fact>
    Public Sub Install_BacksUpExistingExeXmlAndReplacesThePreviousEntryAfterTheOthers()
        WriteExeXml(userFSX, "Other", "FSXSave", "Third")
        Dim before As String = File.ReadAllText(Path.Combine(userFSX, "EXE.xml"))

        Install()

        Assert.Equal(before, File.ReadAllText(Path.Combine(userFSX, "FSXSave_Install_Backup_EXE.xml")))
        ' The FSXSave entry was second of three; install removes it and appends the new one after
        ' the others, while the backup keeps the old file unchanged.
        Assert.Equal({"Other=Other.exe", "Third=Third.exe", "FSXSave=" & Entry}, Addons(Path.Combine(userFSX, "EXE.xml")))
    End Sub

    <Fact>
    Public Sub Install_WithoutTheSimulatorInTheRegistryFailsWithAnInstallException()
        ' Mono reads MONO_REGISTRY_PATH once in each application domain, so this install runs in a new one that sees an empty registry.
        Dim before As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        ' The registry folder is empty, so the new domain finds no simulator key.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Directory.CreateDirectory(Path.Combine(userRoot, "registry")).FullName)
        ' The new domain takes this domain's setup so it loads the same assemblies, and Install is
        ' Shared, so DoCallBack needs no test instance in the other domain.
        Dim domain As AppDomain = AppDomain.CreateDomain("NoSimulator", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' The InstallException raised in the other domain is serialized back, so Assert.Throws
            ' sees it here.
            Assert.Throws(Of System.Configuration.Install.InstallException)(Sub() domain.DoCallBack(AddressOf Install))
        Finally
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", before)
            AppDomain.Unload(domain)
        End Try
        Assert.False(File.Exists(Path.Combine(userFSX, "EXE.xml")))
    End Sub

    Private Shared Sub Install()
        Call New Global.Installer.FSXSave_Installer().Install(New Hashtable)
    End Sub

    <Fact>
    Public Sub Uninstall_RemovesTheEntryKeepsOthersAndWritesItsOwnBackup()
        WriteExeXml(userFSX, "Other", "FSXSave", "Third")
        Dim before As String = File.ReadAllText(Path.Combine(userFSX, "EXE.xml"))

        Call New Global.Installer.FSXSave_Installer().Uninstall(New Hashtable)

        ' Uninstall writes under its own backup name, so it does not overwrite an install backup
        ' beside it.
        Assert.Equal(before, File.ReadAllText(Path.Combine(userFSX, "FSXSave_UnInstall_Backup_EXE.xml")))
        Assert.Equal({"Other=Other.exe", "Third=Third.exe"}, Addons(Path.Combine(userFSX, "EXE.xml")))
        ' The all-users folder had no EXE.xml, and uninstall does not create one there.
        Assert.False(File.Exists(Path.Combine(commonFSX, "EXE.xml")))
    End Sub

End Class
