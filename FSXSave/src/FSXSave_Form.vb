' Runs a hidden form as a SimConnect client that saves the user's flight at a set interval and
' keeps only a limited number of recent saves. The constructor prepares the log and connects,
' binding SimConnect to this window so DefWndProc can pump its messages into ReceiveMessage, which
' raises the handlers. Each timer tick asks for the user aircraft's data and prunes old saves; the
' data reply then writes a new save through FlightSave. Pause and unpause events stop and restart
' the timer, and a quit event closes the connection and the form. Settings-backed properties
' supply the interval, save limit, logging switch and ground-save rule.
Imports Microsoft.FlightSimulator.SimConnect
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports System.Globalization

Partial Public Class FSXSave_Form

#Region "Declarations"
    
    ' SimConnect object
    Dim fsx_simconnect As SimConnect

    ' User-defined win32 event
    Const WM_USER_SIMCONNECT As Integer = &H402

    'Variables
    Dim FSXFolder As New DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\Flight Simulator X Files")
    ''' <summary>
    ''' Set only by CheckLog; until then WriteLog writes nothing.
    ''' </summary>
    Dim log As FileInfo
    ''' <summary>
    ''' Opened and closed within each write, so the log file is not held open between calls.
    ''' </summary>
    Dim fsxsw As StreamWriter

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' CheckLog runs before Connect so that Connect's log lines reach the file; if Connect fails,
    ''' Load later closes the form because no connection object exists.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        ' Add any initialization after the InitializeComponent() call.
        InitializeComponent()

        ' Create default i/ps to SimConnect Constructor
        fsx_simconnect = Nothing

        ' The stored setting is in milliseconds, so 5 minutes set through SaveInterval arrives
        ' here as 300000; the interval is set only here, before Connect starts the timer.
        tmrFSXSave.Interval = SaveInterval

        If LoggingEnabled Then
            CheckLog()
        End If

        If Connect() = False Then
            WriteLog("Failed to Connect")

        End If

        ' Fully transparent, yet the form still owns a window handle for SimConnect's messages.
        Me.Opacity = 0

    End Sub

#End Region

#Region "Connection"

    ''' <summary>
    ''' Returns True only when a new connection is created; with one already open it closes it and
    ''' returns False, so a repeat call tears the link down instead of reconnecting.
    ''' </summary>
    Private Function Connect() As Boolean

        If fsx_simconnect Is Nothing Then

            ' Passing Me.Handle and WM_USER_SIMCONNECT makes SimConnect post that message to this
            ' form when data is waiting; an exception from the constructor or setup ends in False.
            Try
                ' Try to Connect
                fsx_simconnect = New SimConnect(" VB Managed Data Request", Me.Handle, WM_USER_SIMCONNECT, Nothing, 0)

                initDataRequest()

                WriteLog("Connection request sent ...")

                ' The timer starts only once the connection and all data definitions are in place.
                tmrFSXSave.Start()

                Return True
            Catch ex As Exception

#If DEBUG Then
                Console.WriteLine(ex.Message + vbCrLf + vbCrLf + ex.StackTrace)
#End If
                Return False
            End Try
        Else
            ' If connected - try again
            WriteLog("Error - try again")
            closeConnection()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Needs fsx_simconnect already created; registers handlers, pause subscriptions, the add-on
    ''' menu and the Struct1 data layout.
    ''' </summary>
    Private Sub initDataRequest()

        ' listen for events
        AddHandler fsx_simconnect.OnRecvOpen, AddressOf fsx_simconnect_OnRecvOpen
        AddHandler fsx_simconnect.OnRecvQuit, AddressOf fsx_simconnect_OnRecvQuit
        AddHandler fsx_simconnect.OnRecvEvent, AddressOf fsx_simconnect_OnRecvEvent

        'Add to System Event
        'SimConnect client will send a notification when the flight is paused / unpaused
        fsx_simconnect.SubscribeToSystemEvent(MES_EVENT_SYSTEM.PAUSED, "Paused")
        ' The IDs passed here come back as uEventID in OnRecvEvent, which compares them with
        ' MES_EVENT_SYSTEM.
        fsx_simconnect.SubscribeToSystemEvent(MES_EVENT_SYSTEM.UNPAUSED, "Unpaused")

        'Add an options button to the toolbar
        fsx_simconnect.MenuAddItem("FSXSave", EVENT_ID.EVENT_MENU_ONE, CUInt(54321))
        ' The sub-item's event ID with data 54322 is the exact pair OnRecvEvent checks before
        ' opening Options.
        fsx_simconnect.MenuAddSubItem(EVENT_ID.EVENT_MENU_ONE, "Options", EVENT_ID.EVENT_SUB_MENU_ONE, CUInt(54322))

        ' Catch a simconnect exception
        AddHandler fsx_simconnect.OnRecvException, AddressOf fsx_simconnect_OnRecvException

        ' Define our datadefinitions for our request object
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Latitude", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 0)
        ' Definitions are added in the same order as the Struct1 fields, because the marshaller
        ' fills the struct sequentially.
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Longitude", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 1)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Altitude", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 2)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Ground Velocity", "knots", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 3)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "SIM ON GROUND", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, 4)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Alt Above Ground", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 5)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Title", "", SIMCONNECT_DATATYPE.STRING256, 0.0F, 6)

        ' IMPORTANT: register it with the simconnect managed wrapper marshaller
        ' if you skip this step, you will only receive a uint in the .dwData field.
        fsx_simconnect.RegisterDataDefineStruct(Of Struct1)(StructDefinitions.Struct1)

        ' Catch a response for a request
        AddHandler fsx_simconnect.OnRecvSimobjectDataBytype, AddressOf fsx_simconnect_OnRecvSimobjectDataBytype

    End Sub

    ''' <summary>
    ''' Does nothing without a connection; clearing the field stops DefWndProc from pumping and
    ''' makes later calls skip.
    ''' </summary>
    Private Sub closeConnection()

        If fsx_simconnect Is Nothing = False Then
            fsx_simconnect.Dispose()
            fsx_simconnect = Nothing

            WriteLog("Connection closed")
        End If

    End Sub

#End Region

#Region "Writing to Log"

    ''' <summary>
    ''' Rebuilds the log keeping only lines whose leading date is at most 7 days old: an entry from
    ''' 7 days ago stays, one from 8 days ago is dropped.
    ''' </summary>
    Private Sub CheckLog()
        ' Check log exists, if not create it

        log = New FileInfo(FSXFolder.ToString + "\FSXSave_Log.txt")

        If Not log.Exists Then
            Try
                log.Create().Dispose()
            Catch ex As Exception
                Throw ex
            End Try
        Else

            Dim LogEntries As New ArrayList
            Dim sr As New StreamReader(log.FullName)

            ' Read in log entries and remove anything older than 1 week
            While sr.EndOfStream = False
                Dim line As String = sr.ReadLine

                ' A non-empty line needs at least 10 characters, or Substring throws.
                If line.Length > 0 Then
                    Dim datecheck As Date
                    ' WriteLog stamps dates as dd/MM/yyyy invariantly, so its own lines parse
                    ' here; other text falls to CDate under the current culture, which throws if
                    ' it is not a date.
                    If Not Date.TryParseExact(line.Substring(0, 10), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, datecheck) Then
                        datecheck = CDate(line.Substring(0, 10))
                    End If

                    If DateDiff(DateInterval.Day, datecheck, Today) <= 7 Then
                        LogEntries.Add(line)
                    End If
                End If
            End While

            sr.Close()

            ' Deleting and recreating empties the file so the append below leaves only the kept
            ' lines.
            log.Delete()
            log.Create().Dispose()

            fsxsw = New StreamWriter(log.FullName, True)

            ' Update log
            For Each line As String In LogEntries
                If line.Length > 0 Then fsxsw.WriteLine(line)
            Next

            fsxsw.Close()
            fsxsw.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Appends one line such as "dd/MM/yyyy HH:mm:ss: message", reopening and closing the file each
    ''' time; nothing is written while log is unset or logging is off.
    ''' </summary>
    Private Sub WriteLog(ByVal Message As String)
        ' Write to file

        If log IsNot Nothing Then

            If LoggingEnabled Then

                fsxsw = New StreamWriter(log.FullName, True)
                fsxsw.WriteLine(Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + ": " + Message)
                fsxsw.Close()
                fsxsw.Dispose()

            End If

        End If
    End Sub

#End Region

#Region "Manage Saves"

    ''' <summary>
    ''' Save names hold yyyyMMdd_HHmmss, so an ordinal sort by name puts the oldest save at index 0.
    ''' </summary>
    Private Sub ManageSaves()

        Dim CurrentSaves As New ArrayList

        ' Get current saves
        For Each fi As FileInfo In FSXFolder.GetFiles.OrderBy(Function(f) f.Name, StringComparer.Ordinal)

            If fi.FullName.Contains("FSXSave") Then
                ' String.Equals is case-sensitive, so only the exact ".FSSAVE" extension counts.
                If fi.Extension.Equals(".FSSAVE") Then
                    CurrentSaves.Add(fi)
                End If
            End If
        Next

        ' Check no. of saves
        If CurrentSaves.Count > (MaxNumberOfSaves - 1) Then

            ' Prunes down to one below the limit, leaving room for the save requested on the same
            ' tick: with a limit of 10 and 12 saves, 3 are deleted and 9 remain.
            While CurrentSaves.Count <> (MaxNumberOfSaves - 1)
                ' Delete the oldest file
                Dim fiToDelete As FileInfo = CType(CurrentSaves(0), FileInfo)

                Try
                    File.Delete(fiToDelete.FullName)

                    ' The .FLT and .WX files share the save's base name; File.Delete does not
                    ' throw when a file is absent.
                    File.Delete(Path.GetDirectoryName(fiToDelete.FullName) + "\" + Path.GetFileNameWithoutExtension(fiToDelete.FullName) + ".FLT")
                    File.Delete(Path.GetDirectoryName(fiToDelete.FullName) + "\" + Path.GetFileNameWithoutExtension(fiToDelete.FullName) + ".WX")
                Catch ex As Exception
                    Throw ex
                End Try

                ' Removing the deleted entry makes index 0 the next oldest.
                CurrentSaves.RemoveAt(0)
                CurrentSaves.TrimToSize()

            End While
        End If
    End Sub

#End Region

#Region "FSX Events"

    ''' <summary>
    ''' Pausing stops the timer, so no saves or pruning happen while paused; unpausing restarts it.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvEvent(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EVENT)

        WriteLog(data.uGroupID.ToString + " " + data.uEventID.ToString)

        If data.uEventID = MES_EVENT_SYSTEM.PAUSED Then
            tmrFSXSave.Stop()
        End If

        If data.uEventID = MES_EVENT_SYSTEM.UNPAUSED Then
            tmrFSXSave.Start()
        End If

        If data.uEventID = EVENT_ID.EVENT_SUB_MENU_ONE AndAlso data.dwData = 54322 Then
            Dim frmOptions As New Options
            frmOptions.ShowDialog()

        End If
    End Sub

    Private Sub fsx_simconnect_OnRecvOpen(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
        WriteLog("Connected to FSX")
    End Sub

    ''' <summary>
    ''' The connection closes before the form, so the FormClosed handler then finds nothing to
    ''' dispose.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
        WriteLog("FSX has exited")

        closeConnection()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Replies to the tick's request carry Request_1; dwData(0) is a Struct1 because that type was
    ''' registered for the definition.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvSimobjectDataBytype(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)

        If data.dwRequestID = DataRequests.Request_1 Then
            Dim s1 As Struct1 = CType(data.dwData(0), Struct1)

            If s1.onground AndAlso Not SaveWhileOnGround Then
                WriteLog("Aircraft on the ground - flight not saved")
            Else
                ' The date and time in the name sort the saves oldest first for ManageSaves
                Dim SaveName As String = "FSXSave_" + Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)
                ' Builds text like "title: lat 51.4700, lon -0.4543, altitude 1200 ft (300 ft
                ' above ground), 140 knots".
                Dim Description As String = String.Format(CultureInfo.InvariantCulture, "{0}: lat {1:F4}, lon {2:F4}, altitude {3:F0} ft ({4:F0} ft above ground), {5:F0} knots", s1.title, s1.latitude, s1.longitude, s1.altitude, s1.altaboveground, s1.speed)

                ' The files written here are the ones ManageSaves later counts and deletes.
                fsx_simconnect.FlightSave(FSXFolder.ToString + "\" + SaveName, "FSXSave " + s1.title, Description, 0)
                WriteLog("Flight saved: " + SaveName)
            End If
        End If
    End Sub


#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Only the exception code is logged; the connection stays open.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
        WriteLog("Exception received: " + data.dwException.ToString)
    End Sub

    Private Sub FSXSave_Form_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        closeConnection()
    End Sub

    ' Simconnect client will send a win32 message when there is 
    ' a packet to process. ReceiveMessage must be called to
    ' trigger the events.
    Protected Overrides Sub DefWndProc(ByRef m As System.Windows.Forms.Message)
        ' Only the SimConnect message is consumed; ReceiveMessage raises the handlers on the UI
        ' thread, so they can use the timer and form directly.
        If m.Msg = WM_USER_SIMCONNECT Then
            If fsx_simconnect IsNot Nothing Then
                fsx_simconnect.ReceiveMessage()
            End If
        Else
            ' Not interested
            MyBase.DefWndProc(m)
        End If

    End Sub

#End Region

#Region "Form & Timer"

    ''' <summary>
    ''' Connect leaves the field Nothing when the SimConnect constructor fails, so the form closes
    ''' right after loading.
    ''' </summary>
    Private Sub FSXSave_Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Close form if it's not connected
        If fsx_simconnect Is Nothing Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The data reply arrives later through the message pump, so pruning runs before the new save
    ''' exists, which is why ManageSaves keeps one fewer than the limit.
    ''' </summary>
    Private Sub tmrFSXSave_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrFSXSave.Tick
        fsx_simconnect.RequestDataOnSimObjectType(DataRequests.Request_1, StructDefinitions.Struct1, 0, SIMCONNECT_SIMOBJECT_TYPE.USER)

        ManageSaves()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Each getter rereads My.Settings; the backing fields only hold the last value read.
    ''' </summary>
    Public Property SaveWhileOnGround() As Boolean
        Get
            _savewhileonground = My.Settings.SaveWhileOnGround
            Return _savewhileonground
        End Get
        Set(ByVal Value As Boolean)
            My.Settings.SaveWhileOnGround = Value
            My.Settings.Save()
        End Set
    End Property

    Private _savewhileonground As Boolean


    ''' <summary>
    ''' Get returns milliseconds while Set takes minutes from 1 to 120, so 30 is stored as 1800000;
    ''' other values put 36000 into the settings without calling Save.
    ''' </summary>
    Public Property SaveInterval() As Integer
        Get
            _saveinterval = My.Settings.SaveInterval
            Return _saveinterval
        End Get
        Set(ByVal value As Integer)
            If value > 0 AndAlso value < 121 Then
                My.Settings.SaveInterval = value * 60000
                My.Settings.Save()
            Else
                My.Settings.SaveInterval = 36000
            End If
        End Set
    End Property

    Private _saveinterval As Integer

    ''' <summary>
    ''' Values from 1 to 30 are saved; any other value sets only the field to 10, and the getter
    ''' returns the unchanged setting.
    ''' </summary>
    Public Property MaxNumberOfSaves() As Integer
        Get
            _maxnumberofsaves = My.Settings.MaximumNumberOfSaves
            Return _maxnumberofsaves
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 AndAlso Value < 31 Then
                My.Settings.MaximumNumberOfSaves = Value
                My.Settings.Save()
            Else
                _maxnumberofsaves = 10
            End If
        End Set
    End Property

    Private _maxnumberofsaves As Integer

    ''' <summary>
    ''' Enabling runs CheckLog first so log is set before any WriteLog call.
    ''' </summary>
    Public Property LoggingEnabled() As Boolean
        Get
            _loggingenabled = My.Settings.LoggingEnabled
            Return _loggingenabled
        End Get
        Set(ByVal value As Boolean)

            If value = True Then CheckLog()

            My.Settings.LoggingEnabled = value
            My.Settings.Save()
        End Set
    End Property

    Private _loggingenabled As Boolean

#End Region

#Region "Other Code"

    'Data Structures
    Public Enum DataRequests
        ''' <summary>
        ''' Matched against dwRequestID in the data handler.
        ''' </summary>
        Request_1 = 1
    End Enum

    ' Menu event IDs
    Public Enum EVENT_ID
        EVENT_MENU_ONE = 0
        EVENT_SUB_MENU_ONE = 1
    End Enum

    ''' <summary>
    ''' Client IDs for the pause subscriptions, compared with uEventID in OnRecvEvent.
    ''' </summary>
    Public Enum MES_EVENT_SYSTEM

        PAUSED = 0

        UNPAUSED = 1

    End Enum

    ' this is how you declare a data structure so that simconnect knows how to fill it/marshal it
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure Struct1

        ' Position info
        Public latitude As Double
        ''' <summary>
        ''' Sequential layout with Pack 1 lines the fields up with the definition order; title is a
        ''' fixed 256-character ANSI buffer to match STRING256.
        ''' </summary>
        Public longitude As Double
        Public altitude As Double
        Public speed As Double
        Public onground As Boolean
        Public altaboveground As Double

        ' this is how you declare a fixed size string
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public title As String

    End Structure

    ''' <summary>
    ''' One ID links AddToDataDefinition, RegisterDataDefineStruct and RequestDataOnSimObjectType.
    ''' </summary>
    Public Enum StructDefinitions
        Struct1 = 1
    End Enum

#End Region

End Class
