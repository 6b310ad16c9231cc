' Stand-in for the flight simulator, a host program that is not rebuilt here. It listens on
' loopback for the SimConnect stand-in (stubs/SimConnect) at the port in SIMCONNECT_PORT
' (default 50500), keeps what the add-on sends, prints each request, answers data requests and
' writes saved flights. Typed commands: set NAME=VALUE, pause, unpause, menu TEXT, quit.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class Simulator

    Private Class Client
        Public Writer As StreamWriter
        Public Events As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Menu As New Dictionary(Of String, String())
        Public Definitions As New Dictionary(Of String, List(Of String()))
    End Class

    Private listener As TcpListener
    Private clients As New List(Of Client)
    Private variables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal port As Integer)
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Flight Simulator X Files"))
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(AddressOf Accept) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim connection As TcpClient = listener.AcceptTcpClient()
                Dim c As New Client With {.Writer = New StreamWriter(connection.GetStream()) With {.AutoFlush = True}}
                SyncLock Me
                    clients.Add(c)
                End SyncLock
                Dim reader As New Thread(Sub() Serve(c, New StreamReader(connection.GetStream()))) With {.IsBackground = True}
                reader.Start()
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(ByVal c As Client, ByVal reader As StreamReader)
        Try
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing
                Console.WriteLine("request: " & line.Replace(vbTab, " | "))
                SyncLock Me
                    Handle(c, line.Split(CChar(vbTab)))
                End SyncLock
                line = reader.ReadLine()
            End While
        Catch ex As IOException
        End Try
        SyncLock Me
            clients.Remove(c)
        End SyncLock
    End Sub

    Private Sub Send(ByVal c As Client, ByVal ParamArray fields() As Object)
        Try
            c.Writer.WriteLine(String.Join(vbTab, fields))
        Catch ex As Exception
            ' That add-on has gone.
        End Try
    End Sub

    Private Sub Handle(ByVal c As Client, ByVal f() As String)
        Select Case f(0)
            Case "OPEN"
                Send(c, "OPEN")
            Case "SUBSCRIBE"
                ' Only Paused and Unpaused are accepted here; any other system event name gets an
                ' exception, while FSX also accepts its other system events.
                If f(2).Equals("Paused", StringComparison.OrdinalIgnoreCase) OrElse f(2).Equals("Unpaused", StringComparison.OrdinalIgnoreCase) Then
                    c.Events(f(2)) = f(1)
                Else
                    Send(c, "EXCEPTION", 1)
                End If
            Case "MENU"
                c.Menu(f(2)) = New String() {f(3), f(4)}
            Case "DEFINE"
                If Not c.Definitions.ContainsKey(f(1)) Then c.Definitions(f(1)) = New List(Of String())
                c.Definitions(f(1)).Add(New String() {f(2), f(4)})
            Case "REQUEST"
                Dim answer As New List(Of String) From {"DATA", f(1), f(2)}
                For Each datum As String() In c.Definitions(f(2))
                    ' A variable that was never set comes back as an empty string or 0 here, not
                    ' as the simulator's current value.
                    answer.Add(If(variables.ContainsKey(datum(0)), variables(datum(0)), If(datum(1) = "STRING256", "", "0")))
                Next
                Send(c, answer.ToArray())
            Case "SAVE"
                Dim state As String = ""
                For Each v As KeyValuePair(Of String, String) In variables
                    state &= v.Key & "=" & v.Value & vbCrLf
                Next
                ' The .FLT holds only the title, the description and the set variables, far less
                ' than a flight file that FSX writes.
                File.WriteAllText(f(1) & ".FLT", "[Main]" & vbCrLf & "Title=" & f(2) & vbCrLf & "Description=" & f(3) & vbCrLf & "[SimVars]" & vbCrLf & state)
                File.WriteAllText(f(1) & ".WX", "[Weather]" & vbCrLf)
                File.WriteAllText(f(1) & ".FSSAVE", "[Save]" & vbCrLf & "Title=" & f(2) & vbCrLf)
        End Select
    End Sub

    ' Carries out one typed command; returns False once the simulator has quit.
    Public Function Command(ByVal line As String) As Boolean
        If line Is Nothing Then line = "quit"
        Dim word As String = line.Split(" "c)(0).ToLowerInvariant()
        Dim rest As String = line.Substring(Math.Min(line.Length, word.Length + 1)).Trim()
        SyncLock Me
            Select Case word
                Case "set"
                    Dim equals As Integer = rest.IndexOf("="c)
                    If equals > 0 Then
                        variables(rest.Substring(0, equals).Trim()) = rest.Substring(equals + 1).Trim()
                        Return True
                    End If
                Case "pause", "unpause"
                    Dim name As String = If(word = "pause", "Paused", "Unpaused")
                    For Each c As Client In clients
                        If c.Events.ContainsKey(name) Then Send(c, "EVENT", 0, c.Events(name), 0)
                    Next
                    Return True
                Case "menu"
                    For Each c As Client In clients
                        If c.Menu.ContainsKey(rest) Then Send(c, "EVENT", 0, c.Menu(rest)(0), c.Menu(rest)(1))
                    Next
                    Return True
                Case "quit"
                    For Each c As Client In clients
                        Send(c, "QUIT")
                    Next
                    listener.Stop()
                    Return False
            End Select
        End SyncLock
        Console.WriteLine("unknown command: " & line)
        Return True
    End Function

End Class

Module Program
    Sub Main()
        Dim port As String = Environment.GetEnvironmentVariable("SIMCONNECT_PORT")
        Dim sim As New Simulator(If(String.IsNullOrEmpty(port), 50500, CInt(port)))
        Console.WriteLine("Simulator stand-in listening; commands: set NAME=VALUE, pause, unpause, menu TEXT, quit")
        While sim.Command(Console.ReadLine())
        End While
    End Sub
End Module
