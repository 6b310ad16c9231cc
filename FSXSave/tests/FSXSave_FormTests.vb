Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' FSXSave_Form started as the program starts it (its default instance), against the simulator
' stand-in. Runs under Xvfb with MONO_IOMAP=all, as the README says.
Public Class FSXSave_FormTests
    Implements IDisposable

    ''' <summary>
    ''' Shared and raised in each constructor before use, and xUnit makes a new instance for every
    ''' test, so each test's simulator gets its own port, the first being 50601.
    ''' </summary>
    Private Shared port As Integer = 50600
    Private Shared ReadOnly settingsRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Flight Simulator X Files")
    Private ReadOnly logFile As String = Path.Combine(folder, "FSXSave_Log.txt")
    Private ReadOnly sim As Global.Sim.Simulator
    Private form As Global.FSXSave.FSXSave_Form

    Public Sub New()
        ' The settings go to a folder of the tests' own; a user's saves folder is set aside.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", settingsRoot)
        If Directory.Exists(folder) Then Directory.Move(folder, folder & ".before-tests")
        port += 1
        ' Set before Start, because the form's SimConnect connection reads SIMCONNECT_PORT when it
        ' is created; the no-simulator test overrides it later.
        Environment.SetEnvironmentVariable("SIMCONNECT_PORT", port.ToString())
        sim = New Global.Sim.Simulator(port)
        Settings.Reset()
        ' This is in milliseconds and is written straight to My.Settings, so the form property's
        ' range check is not applied; one second brings the first save well within WaitFor's
        ' limit.
        Settings.SaveInterval = 1000
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Quit first, then wait: the form closes on QUIT, so it no longer writes saves or log
        ' lines when its folder is deleted below.
        sim.Command("quit")
        If form IsNot Nothing Then WaitFor(Function() form.IsDisposed)
        Directory.Delete(folder, True)
        If Directory.Exists(folder & ".before-tests") Then Directory.Move(folder & ".before-tests", folder)
        If Directory.Exists(settingsRoot) Then Directory.Delete(settingsRoot, True)
    End Sub

    Private Shared ReadOnly Property Settings As Global.FSXSave.My.MySettings
        Get
            Return Global.FSXSave.My.Settings
        End Get
    End Property

    ''' <summary>
    ''' The tests run on the thread that owns the form, so this loop pumps messages with DoEvents
    ''' every 20 ms. SimConnect messages arrive through BeginInvoke, and the form's timer ticks only
    ''' while messages are pumped. After 15 seconds it gives up, and the final call still lets a
    ''' condition that became true at the deadline pass.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(15)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Private Function Log() As String
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    ' The first save shows that the simulator has had every request sent at the start.
    Private Function Saved() As Boolean
        Return WaitFor(Function() Saves().Length > 0)
    End Function

    Private Function Saves() As String()
        Return Directory.GetFiles(folder, "*.FSSAVE").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray()
    End Function

    Private Sub Start()
        form = Global.FSXSave.My.Forms.FSXSave_Form
        form.Show()
    End Sub

    <Fact>
    Public Sub Start_ConnectsAndStartsTheTimer()
        Start()

        Assert.True(WaitFor(Function() Log().Contains("Connected to FSX")))
        Assert.Contains("Connection request sent", Log())
        Assert.True(form.tmrFSXSave.Enabled)
    End Sub

    <Fact>
    Public Sub Tick_SavesTheFlightWithTitleAndPosition()
        ' Set before Start so the first data answer carries them. The simulator writes only the
        ' given title, the description and its own variables into the .FLT, so the text checked
        ' below, with the latitude in four decimals, is what the form passed to FlightSave.
        sim.Command("set Title=Cessna Skyhawk")
        sim.Command("set Plane Latitude=47.45")
        Start()

        Assert.True(WaitFor(Function() Saves().Length = 1))
        Dim flight As String = File.ReadAllText(Path.Combine(folder, Saves()(0) & ".FLT"))
        Assert.Contains("Title=FSXSave Cessna Skyhawk", flight)
        Assert.Contains("lat 47.4500", flight)
        Assert.True(File.Exists(Path.Combine(folder, Saves()(0) & ".WX")))
        Assert.Contains("Flight saved: " & Saves()(0), Log())
    End Sub

    <Fact>
    Public Sub PauseStopsTheTimerAndUnpauseStartsIt()
        Start()
        Assert.True(Saved())

        sim.Command("pause")
        Assert.True(WaitFor(Function() Not form.tmrFSXSave.Enabled))
        sim.Command("unpause")
        Assert.True(WaitFor(Function() form.tmrFSXSave.Enabled))
    End Sub

    <Fact>
    Public Sub OptionsMenu_OkKeepsTheNewValuesAndSetsTheTimer()
        Start()
        Assert.True(Saved())
        ' Changed after start, so Options_Load shows 300000 \ 60000 = 5 minutes.
        Settings.SaveInterval = 300000
        Dim shown As Decimal
        Dim clickOk As New Timer With {.Interval = 100}
        AddHandler clickOk.Tick,
            Sub()
                ' ToArray copies the list first, because PerformClick closes the dialog and so
                ' removes it from OpenForms while the list is being walked.
                For Each dialog As Global.FSXSave.Options In Application.OpenForms.OfType(Of Global.FSXSave.Options)().ToArray()
                    shown = dialog.nudSaveInterval.Value
                    dialog.chkSaveWhileOnGround.Checked = True
                    ' Seven minutes: the property stores 7 × 60000 = 420000 ms, and OK copies that
                    ' into the running timer.
                    dialog.nudSaveInterval.Value = 7
                    dialog.nudMaxNumberOfSaves.Value = 4
                    dialog.btnOK.PerformClick()
                Next
            End Sub
        clickOk.Start()

        sim.Command("menu Options")
        ' Both parts are needed: OK writes the settings before it closes the dialog, so the count
        ' alone could pass while the dialog is still open.
        Dim closed As Boolean = WaitFor(Function() Settings.MaximumNumberOfSaves = 4 AndAlso Not Application.OpenForms.OfType(Of Global.FSXSave.Options)().Any())
        clickOk.Dispose()

        Assert.True(closed)
        Assert.Equal(5D, shown)
        Assert.Equal(420000, form.tmrFSXSave.Interval)
        Settings.Reload()
        Assert.Equal({420000, 4}, {Settings.SaveInterval, Settings.MaximumNumberOfSaves})
        Assert.True(Settings.SaveWhileOnGround)
    End Sub

    <Fact>
    Public Sub Log_DropsEntriesOlderThanAWeekAtStart()
        ' Uses the log's dd/MM/yyyy invariant timestamps: the entry eight days old must be
        ' dropped, and the one seven days old kept.
        Dim old As String = Today.AddDays(-8).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 10:00:00: old entry"
        Dim recent As String = Today.AddDays(-7).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 10:00:00: recent entry"
        File.WriteAllLines(logFile, {old, recent})

        Start()

        Assert.True(WaitFor(Function() Log().Contains("Connected to FSX")))
        Assert.DoesNotContain("old entry", Log())
        Assert.StartsWith(recent, Log())
    End Sub

    <Fact>
    Public Sub Log_NotWrittenWhileLoggingIsOff()
        Settings.LoggingEnabled = False
        Start()

        Assert.True(Saved())
        Assert.False(File.Exists(logFile))
    End Sub

    <Fact>
    Public Sub SimulatorQuit_ClosesTheConnectionAndTheForm()
        Start()
        Assert.True(WaitFor(Function() Log().Contains("Connected to FSX")))

        sim.Command("quit")

        Assert.True(WaitFor(Function() form.IsDisposed))
        Assert.Contains("FSX has exited", Log())
        Assert.Contains("Connection closed", Log())
    End Sub

    <Fact>
    Public Sub OnTheGround_SavedOnlyWhenSaveWhileOnGroundIsSet()
        sim.Command("set SIM ON GROUND=1")
        Start()

        ' The tick that skips a save because the plane is on the ground logs it; the setting
        ' changed afterwards gives a save on a later tick.
        Assert.True(WaitFor(Function() Log().Contains("on the ground")))
        Assert.Empty(Saves())
        Settings.SaveWhileOnGround = True
        Assert.True(WaitFor(Function() Saves().Length = 1))
    End Sub

    <Fact>
    Public Sub Tick_DeletesTheOldestSavesWithTheirFltAndWx()
        Settings.MaximumNumberOfSaves = 4
        For Each day As Integer In {5, 2, 6, 1, 4, 3}
            For Each extension As String In {".FSSAVE", ".FLT", ".WX"}
                File.WriteAllText(Path.Combine(folder, "FSXSave_2020010" & day & "_000000" & extension), "")
            Next
        Next
        Start()

        ' With the new save there are seven; keeping four drops days 1, 2 and 3, so the wait ends
        ' once day 3's save is no longer first.
        Assert.True(WaitFor(Function() Saves().Length = 4 AndAlso Not Saves()(0).EndsWith("3_000000")))
        Assert.Equal({"FSXSave_20200104_000000", "FSXSave_20200105_000000", "FSXSave_20200106_000000"}, Saves().Take(3))
        ' 4 saves × 3 files = 12, plus the log file kept in the same folder.
        Assert.Equal(13, Directory.GetFiles(folder).Length)
    End Sub

    <Fact>
    Public Sub Properties_TurnAwayAnIntervalOrSaveCountOutOfRange()
        Start()

        form.SaveInterval = 120
        form.MaxNumberOfSaves = 30
        ' 120 minutes is accepted and stored as 120 × 60000 = 7200000 ms.
        Assert.Equal({7200000, 30}, {Settings.SaveInterval, Settings.MaximumNumberOfSaves})
        form.SaveInterval = 121
        form.MaxNumberOfSaves = 31
        ' 121 minutes and 31 saves are both refused; only the count is checked to keep its earlier
        ' value of 30.
        Assert.NotEqual(121 * 60000, Settings.SaveInterval)
        Assert.Equal(30, Settings.MaximumNumberOfSaves)
    End Sub

    <Fact>
    Public Sub NoSimulator_LogsFailedToConnectAndCloses()
        ' Set after the constructor, so the simulator still listens on its own port for Dispose;
        ' nothing listens on port 1, so the SimConnect constructor throws.
        Environment.SetEnvironmentVariable("SIMCONNECT_PORT", "1")
        Start()

        Assert.True(WaitFor(Function() form.IsDisposed))
        Assert.Contains("Failed to Connect", Log())
    End Sub

End Class
