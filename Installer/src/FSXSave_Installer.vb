' Registers an add-on executable in the simulator's EXE.xml launch lists during setup, and removes
' it again on uninstall. SetupPath reads the install directory from the local-machine registry,
' and Install uses it to build the executable's path. Install and Uninstall each visit the
' per-user roaming and the all-users application data folders. For each EXE.xml that exists, they
' first copy it to a backup file, load it, and drop every Launch.Addon entry naming FSXSave.
' Install then appends a fresh entry, or writes a whole new EXE.xml where none exists, while
' Uninstall only saves the pruned file.
Imports System
Imports System.IO
Imports System.Configuration.Install
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Collections
Imports System.Environment
Imports System.Xml


''' <summary>
''' RunInstaller(True) lets installer tooling, such as InstallUtil or setup custom actions, find
''' this class and call Install and Uninstall on it.
''' </summary>
<RunInstaller(True)> _
Public Class FSXSave_Installer
    Inherits System.Configuration.Install.Installer

    'Designer Variables
    Private components As System.ComponentModel.IContainer

    'Program Variables
    Private regkey As RegistryKey

    'Installer Specific Properties
    Private ReadOnly Property SetupPath() As String
        Get
            'return directory of FSX Install
            regkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\microsoft games\flight simulator\10.0", False)
            ' A missing key aborts the installation with an InstallException before any EXE.xml is
            ' read or written.
            If regkey Is Nothing Then Throw New InstallException("Flight Simulator X was not found in the registry, so FSXSave cannot be added to it.")
            Using regkey
                ' Using closes the key once the value is read; Install appends a relative path
                ' straight onto the result, so the stored value is expected to end with a
                ' backslash.
                Return CStr(regkey.GetValue("SetupPath"))
            End Using
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'Override Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees the base component is disposed even if disposing the container
        ' throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form Designer Generated Code

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub 'InitializeComponent

    'Main Installer Procedures
    Public Overrides Sub Install(ByVal savedState As IDictionary)
        Dim exec_To_XML As FileInfo

        ' Read once before the loop, so a missing registry key fails before either folder is
        ' touched. Example: a SetupPath of C:\Sim\ gives C:\Sim\Modules\FSXSave\FSXSave.exe.
        Dim FSXSave_path As String = Me.SetupPath & "Modules\FSXSave\FSXSave.exe"

        Dim MyUserAppPath As ArrayList

        MyUserAppPath = New ArrayList

        ' Roaming per-user folder first, then the all-users folder; both get identical treatment
        ' below.
        Dim aUserApp As DirectoryInfo = New DirectoryInfo(GetFolderPath(SpecialFolder.ApplicationData))
        MyUserAppPath.Add(aUserApp.FullName)

        Dim aCommonApp As DirectoryInfo = New DirectoryInfo(GetFolderPath(SpecialFolder.CommonApplicationData))
        MyUserAppPath.Add(aCommonApp.FullName)

        For Each FSXPath As String In MyUserAppPath
            exec_To_XML = New FileInfo(FSXPath & "\Microsoft\FSX\EXE.xml")
            If exec_To_XML.Exists Then
                Try
                    ' The backup is overwritten on each run, so it holds the file as it was just
                    ' before the latest install.
                    exec_To_XML.CopyTo(FSXPath & "\Microsoft\FSX\FSXSave_Install_Backup_EXE.xml", True)
                Catch e As Exception
                    Throw e
                End Try

                'Define the xml format of the FSXSave addition
                Dim sNewXmlEntry As String = "<Launch.Addon>" & Environment.NewLine & "    <Disabled>False</Disabled>" & Environment.NewLine & "    <ManualLoad>False</ManualLoad>" & Environment.NewLine & "    <Name>FSXSave</Name>" & Environment.NewLine & "    <Path>" & System.Security.SecurityElement.Escape(FSXSave_path) & "</Path>" & Environment.NewLine & "    <CommandLine />" & Environment.NewLine & "    <NewConsole>True</NewConsole>" & Environment.NewLine & "  </Launch.Addon>"

                'Load EXE.xml into memory and strip out any previously installed reference to FSXSave
                Dim xmlExecFSX_Doc As New XmlDocument
                ' With no resolver, Load fetches no external DTDs or entities referenced by the
                ' file.
                xmlExecFSX_Doc.XmlResolver = Nothing
                xmlExecFSX_Doc.Load(exec_To_XML.ToString)

                'Removing previous references
                Dim Node As XmlNode
                Dim xRoot As XmlNode = xmlExecFSX_Doc.DocumentElement
                ' ToList takes a snapshot of the root's children, so detaching a matched node
                ' inside the loop does not disturb this enumeration.
                For Each Node In xRoot.ChildNodes.Cast(Of XmlNode).ToList()
                    If Node.Name.Equals("Launch.Addon") Then
                        For Each SubNode As XmlNode In Node.ChildNodes
                            ' Any child whose text is exactly FSXSave (case-sensitive) marks the
                            ' entry, not only Name; removing every match before appending means
                            ' repeated installs leave a single entry.
                            If SubNode.InnerText.Equals("FSXSave") Then
                                ' RemoveAll clears the entry's children and attributes, then the
                                ' entry itself is detached from the root.
                                SubNode.ParentNode.RemoveAll()
                                Node.ParentNode.RemoveChild(Node)
                            End If
                        Next
                    End If
                Next


                'Create FSXSave XML element
                Dim Elements As XmlDocumentFragment = xmlExecFSX_Doc.CreateDocumentFragment
                ' InnerXml parses the string against this document; the path was escaped with
                ' SecurityElement.Escape when the string was built, so characters such as & in it
                ' do not break the parse.
                Elements.InnerXml = sNewXmlEntry

                'Add element to the EXE.xml File

                Dim ParentNode As XmlNode = xmlExecFSX_Doc.DocumentElement
                ' The new entry becomes the root's last child, after any other add-ons already
                ' listed.
                ParentNode.AppendChild(Elements)

                'Save xml document
                Try
                    xmlExecFSX_Doc.Save(exec_To_XML.ToString)
                Catch e As Exception
                    Throw e
                End Try

            Else
                'New File
                'Create document
                Dim XMLFile_Exec As New XmlTextWriter(exec_To_XML.ToString, System.Text.Encoding.Default)
                ' With no EXE.xml, a complete launch document is written containing only this
                ' add-on; the writer does not create a missing Microsoft\FSX folder, so its
                ' constructor throws in that case.
                With XMLFile_Exec
                    Try
                        .Formatting = Xml.Formatting.Indented
                        .Indentation = 4
                        .IndentChar = CChar(" ")

                        .WriteStartDocument()
                        .WriteComment("File Created by FSXSave Installer")
                        .WriteStartElement("SimBase.Document")
                        .WriteAttributeString("Type", "Launch")
                        .WriteAttributeString("version", "1,0")
                        .WriteElementString("Descr", "Launch")
                        .WriteElementString("Filename", "EXE.xml")
                        .WriteElementString("Disabled", "False")
                        .WriteElementString("Launch.ManualLoad", "True")
                        .WriteStartElement("Launch.Addon")
                        .WriteElementString("Disabled", "False")
                        .WriteElementString("ManualLoad", "False")
                        .WriteElementString("Name", "FSXSave")
                        ' WriteElementString escapes the path itself, unlike the string-built
                        ' entry in the other branch.
                        .WriteElementString("Path", FSXSave_path)
                        .WriteElementString("CommandLine", "")
                        .WriteElementString("NewConsole", "True")
                        'Close Nodes
                        .WriteEndElement() 'Launch.Addon
                        .WriteEndElement() 'SimBase.Document
                        'Close File
                        .Close()
                    Catch e As Exception
                        Throw e
                    End Try
                End With
            End If
        Next

    End Sub

    ''' <summary>
    ''' Mirrors Install's pruning over the same two folders but appends nothing and creates no file
    ''' where EXE.xml is absent; it never reads SetupPath, so the registry key is not required here.
    ''' </summary>
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        Dim exec_To_XML As FileInfo

        'Define user and all users Application Folders
        Dim MyUserAppPath As New ArrayList

        Dim aUserApp As DirectoryInfo = New DirectoryInfo(GetFolderPath(SpecialFolder.ApplicationData))
        MyUserAppPath.Add(aUserApp.FullName)

        Dim aCommonApp As DirectoryInfo = New DirectoryInfo(GetFolderPath(SpecialFolder.CommonApplicationData))
        MyUserAppPath.Add(aCommonApp.FullName)

        'Removing FSXSave configuration from EXE.xml files (concerned by backup and restore process) in users and all users Application data
        For Each FSXPath As String In MyUserAppPath
            exec_To_XML = New FileInfo(FSXPath & "\Microsoft\FSX\EXE.xml")
            If exec_To_XML.Exists Then
                Try
                    ' Uses its own backup name, so uninstalling does not overwrite the copy taken
                    ' at install time.
                    exec_To_XML.CopyTo(FSXPath & "\Microsoft\FSX\FSXSave_UnInstall_Backup_EXE.xml", True)
                Catch e As Exception
                    Throw e
                End Try

                'Load EXE.xml into memory and strip out any previously installed reference to FSXSave
                Dim xmlExecFSX_Doc As New XmlDocument
                xmlExecFSX_Doc.XmlResolver = Nothing
                xmlExecFSX_Doc.Load(exec_To_XML.ToString)

                'Removing previous references
                Dim Node As XmlNode
                Dim xRoot As XmlNode = xmlExecFSX_Doc.DocumentElement
                For Each Node In xRoot.ChildNodes.Cast(Of XmlNode).ToList()
                    If Node.Name.Equals("Launch.Addon") Then
                        For Each SubNode As XmlNode In Node.ChildNodes
                            If SubNode.InnerText.Equals("FSXSave") Then
                                SubNode.ParentNode.RemoveAll()
                                Node.ParentNode.RemoveChild(Node)
                            End If
                        Next
                    End If
                Next

                'Save xml document
                Try
                    ' The file is saved even when no entry matched, rewriting it with the loaded
                    ' document's content.
                    xmlExecFSX_Doc.Save(exec_To_XML.ToString)
                Catch e As Exception
                    Throw e
                End Try
            End If
        Next
    End Sub

End Class
