' Drives the device program through its window and its TCP commands, with each test run once for
' part "001" and once for part "002". Each test owns a Device inside Using, so its process is
' killed and its folder deleted even when an assert fails. Screen finds controls by their text to
' click and type into them. PC plays the other end: it either connects to a program started with
' -L or Listen, or accepts the program's connection on loopback port 9891. Tests run one at a
' time, since they all share the one X display and port 9891.
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>The main window, its buttons and the switches it starts with.</summary>
Public Class WindowTests

    ''' <summary>
    ''' The part picks the program, and with it the Title and Name that Device derives from it.
    ''' </summary>
    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Start_shows_the_main_window_acting_as_a_client_on_a_new_device(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            ' No settings are written here, so these are the controls and role label of a new
            ' device.
            For Each sControl As String In {"Settings", "Connect", "Hide", "Exit", "Acting as a Client to ppp_peer"}
                Assert.True(Screen.Shown(sControl), sControl)
            Next
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Settings_saved_with_OK_are_read_back_at_the_next_start(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            Screen.Click("Settings")
            ' Type_Into finds the box by the text it shows now, so the port box is named by its
            ' current value, 9891.
            Screen.Type_Into("9891", "9900")
            Screen.Click("Server?")
            Screen.Click("OK")
            Assert.False(Screen.Shown("Cancel"))
            ' Exiting and starting again shows that the settings were saved and read back, not
            ' only kept in memory.
            Screen.Click("Exit")
            Assert.True(device.Ended())
            device.Start_Shown()
            Assert.True(Screen.Shown("Acting as a Server"))
            Screen.Click("Listen")
            ' Connect retries for up to 30 seconds, so the program need not be listening yet when
            ' Listen returns.
            Using pc As PC = PC.Connect(9900)
                ' SEPR| answered by SEPO serves throughout as proof that the program serves the
                ' PC.
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
            End Using
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Settings_refuses_a_bad_port_a_bad_date_format_and_a_client_without_hostname(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            Screen.Click("Settings")
            Screen.Type_Into("9891", "98x1")
            Screen.Click("OK")
            Assert.True(Screen.Wait_For("Invalid Port"))
            ' The settings dialog and the message box both show OK; Click picks the highest window
            ' id, which is the newest window, so this OK closes the message box.
            Screen.Click("OK")
            ' The port is put back so that the next refusal can come only from the date format.
            Screen.Type_Into("9891", "9891")
            Screen.Type_Into("dd/MMM/yyyy HH:mm:ss", "%")
            Screen.Click("OK")
            Assert.True(Screen.Wait_For("Invalid Date"))
            Screen.Click("OK")
            ' With empty text, Type_Into only clicks and backspaces, so the box is left blank.
            Screen.Type_Into("dd/MMM/yyyy HH:mm:ss", "")
            Screen.Click("Client?")
            Screen.Type_Into("ppp_peer", "")
            Screen.Click("OK")
            Assert.True(Screen.Wait_For("Server Needed"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Settings_radio_buttons_show_the_hostname_and_Cancel_saves_nothing(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            Screen.Click("Settings")
            Screen.Click("Server?")
            ' Shown searches only visible windows, so a hidden Hostname label counts as not shown.
            Assert.False(Screen.Shown("Hostname:"))
            Screen.Click("Client?")
            Assert.True(Screen.Shown("Hostname:"))
            Screen.Click("Server?")
            Screen.Click("Cancel")
            ' No OK anywhere on screen means that Cancel closed the dialog.
            Assert.False(Screen.Shown("OK"))
            Screen.Click("Exit")
            Assert.True(device.Ended())
            device.Start_Shown()
            ' The Server? choice was cancelled, so after a restart the role is still client to
            ' ppp_peer.
            Assert.True(Screen.Shown("Acting as a Client to ppp_peer"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Listen_button_waits_for_the_PC_and_serves_it_and_again_after_it_closed(ByVal part As String)
        Using device As New Device(part)
            ' The setting is written before Start because the program reads its registry when it
            ' starts.
            device.Write_Setting("Role", "Server")
            device.Start_Shown()
            Screen.Click("Listen")
            Using pc As PC = PC.Connect()
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
                Assert.Equal("CLOK", pc.Ask("CLOS"))
            End Using
            ' This OK dismisses the box that follows the PC's close; the Lost Connection test
            ' below shows that box.
            Screen.Click("OK")
            Screen.Click("Listen")
            Using pc As PC = PC.Connect()
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
            End Using
        End Using
    End Sub

    ''' <summary>A command cut off by the connection's end (or, after DBAS, by a reset) is dropped, and -L ends the session.</summary>
    <Theory, InlineData("001", False), InlineData("001", True), InlineData("002", False), InlineData("002", True)>
    Public Sub A_connection_lost_in_the_middle_of_a_command_ends_the_session(ByVal part As String, ByVal bReset As Boolean)
        Using device As New Device(part)
            Dim pc As PC = device.Serve()
            If bReset Then Assert.StartsWith("DBAS", pc.Ask("DBAS|"))
            ' Sends TABL without its ~, so the program holds an unfinished command when the
            ' connection goes.
            pc.Send_Unfinished("TABL")
            ' The pause gives the partial bytes time to arrive before the drop.
            Threading.Thread.Sleep(1000)
            pc.Drop(bReset)
            Dim until As Date = Now.AddSeconds(15)
            ' Made also finds hidden windows, so the loop waits up to 15 seconds for the window to
            ' be gone, not merely hidden.
            Do While Screen.Made(device.Title) AndAlso Now < until
                Threading.Thread.Sleep(200)
            Loop
            Assert.False(Screen.Made(device.Title))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Connect_switch_connects_to_the_PC_that_listens_and_is_served(ByVal part As String)
        ' The test plays a PC in server mode, so it must be listening before the program tries to
        ' connect.
        Dim listener As New TcpListener(IPAddress.Loopback, 9891)
        listener.Start()
        Using device As New Device(part)
            device.Write_Setting("Server", "127.0.0.1")
            ' Start does not wait for the main window; Accept waits up to 30 seconds for the
            ' connection instead.
            device.Start("-C")
            Using pc As PC = PC.Accept(listener)
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
            End Using
        End Using
        listener.Stop()
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Disconnect_button_drops_the_PC_that_the_Connect_button_reached(ByVal part As String)
        Dim listener As New TcpListener(IPAddress.Loopback, 9891)
        listener.Start()
        Using device As New Device(part)
            device.Write_Setting("Server", "127.0.0.1")
            device.Start_Shown()
            Screen.Click("Connect")
            Using pc As PC = PC.Accept(listener)
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
                Screen.Click("Disconnect")
                ' Reply returns Nothing when a read gets zero bytes, which means the program
                ' closed the connection.
                Assert.Null(pc.Reply())
            End Using
        End Using
        listener.Stop()
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Connecting_with_nobody_listening_shows_the_error_then_Cant_Connect_or_ends_with_C(ByVal part As String)
        Using device As New Device(part)
            device.Write_Setting("Server", "127.0.0.1")
            device.Start_Shown()
            Screen.Click("Connect")
            ' The first error box carries the program's Name as its title.
            Assert.True(Screen.Wait_For(device.Name))
            Screen.Click("OK")
            Assert.True(Screen.Wait_For("Can't Connect"))
            Screen.Click("OK")
            Assert.True(Screen.Wait_For("Acting as a Client to 127.0.0.1"))
            ' Stop kills the running copy before each restart. With -C the program connects at
            ' start, while with -S the test clicks Connect; either way it ends after OK.
            For Each sSwitch As String In {"-C", "-S"}
                device.Stop()
                device.Start_Shown(sSwitch)
                If sSwitch = "-S" Then Screen.Click("Connect")
                Assert.True(Screen.Wait_For(device.Name))
                Screen.Click("OK")
                Assert.True(device.Ended(), sSwitch)
            Next
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Hide_button_hides_the_window(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            Screen.Click("Hide")
            Assert.False(Screen.Shown(device.Title))
            ' Ended(1) is False when the process is still running after one second, so Hide did
            ' not end the program.
            Assert.False(device.Ended(1))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Hide_switch_starts_hidden_and_the_PC_is_served(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = device.Serve("-H")
            Assert.Equal("SEPO", pc.Ask("SEPR|"))
            Assert.False(Screen.Shown(device.Title))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Exit_ends_the_program(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            Screen.Click("Exit")
            Assert.True(device.Ended())
        End Using
    End Sub

    ''' <summary>The window closes; the listening thread's socket error then waits for its OK.</summary>
    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Listening_with_no_PC_closes_the_program_after_about_seventy_seconds(ByVal part As String)
        Using device As New Device(part)
            device.Start("-L")
            Assert.True(Screen.Wait_For("Listening for connection on 9891"))
            ' The window must still show after 55 seconds, and the error box must come within 35
            ' seconds more.
            Threading.Thread.Sleep(55000)
            Assert.True(Screen.Shown(device.Title))
            Assert.True(Screen.Wait_For(device.Name, 35))
            Assert.False(Screen.Shown(device.Title))
            Screen.Click("OK")
            Assert.True(device.Ended())
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub CLOS_answers_CLOK_and_with_E_ends_the_program(ByVal part As String)
        Using device As New Device(part)
            ' -E together with -L; CLOS should answer CLOK and then end the program.
            Dim pc As PC = device.Serve("-E")
            Assert.Equal("CLOK", pc.Ask("CLOS"))
            Assert.True(device.Ended())
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Lost_connection_ends_the_program_with_Q_and_shows_Lost_Connection_without(ByVal part As String)
        Using device As New Device(part)
            device.Write_Setting("Role", "Server")
            device.Start_Shown("-Q")
            Screen.Click("Listen")
            Using pc As PC = PC.Connect()
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
            End Using
            ' Leaving the Using closes the PC's connection, and with -Q that ends the program.
            Assert.True(device.Ended())
            device.Start_Shown()
            Screen.Click("Listen")
            Using pc As PC = PC.Connect()
                Assert.Equal("CLOK", pc.Ask("CLOS"))
            End Using
            Assert.True(Screen.Wait_For("Lost Connection"))
            ' Without -Q the program keeps running after showing Lost Connection.
            Assert.False(device.Ended(1))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub An_unexpected_exception_shows_the_error_screen_until_OK(ByVal part As String)
        Using device As New Device(part)
            ' A port that is not a number makes the program fail at start. Start is used rather
            ' than Start_Shown because the main window is not expected.
            device.Write_Setting("Port", "abc")
            device.Start()
            Assert.True(Screen.Wait_For("Program Error - Sorry"))
            Assert.True(Screen.Shown("Last 20 routines were:-"))
            Assert.True(Screen.Shown("Version: 1.0.0"))
            Screen.Click("OK")
            Assert.True(device.Ended())
        End Using
    End Sub

End Class
