Imports Xunit

''' <summary>The main window, its buttons and the switches it starts with.</summary>
Public Class WindowTests

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Start_shows_the_main_window_acting_as_a_client_on_a_new_device(ByVal part As String)
        Using device As New Device(part)
            device.Start_Shown()
            For Each sControl As String In {"Settings", "Connect", "Hide", "Exit", "Acting as a Client to ppp_peer"}
                Assert.True(Screen.Shown(sControl), sControl)
            Next
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub Hide_switch_starts_hidden_and_the_PC_is_served(ByVal part As String)
        Using device As New Device(part)
            device.Start("-H", "-L")
            Using pc As PC = PC.Connect()
                Assert.Equal("SEPO", pc.Ask("SEPR|"))
                Assert.False(Screen.Shown(device.Title))
            End Using
        End Using
    End Sub

End Class
