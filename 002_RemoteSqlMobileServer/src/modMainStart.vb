Friend Module modMainStart

    ''' <summary>
    ''' Public flags, each False unless its switch below is given.
    ''' </summary>
    Public bListen_And_End As Boolean
    Public bConnect_And_End As Boolean
    Public bClose_And_End As Boolean
    Public bQuitOnDisconnect As Boolean
    Public bFailSilently As Boolean
    Public bHideForm As Boolean
    Public Sub Main(ByVal commandLineArgs() As String)

        ' Switches are matched without regard to case, and unknown ones are ignored; -L and -C
        ' clear each other, so the later one wins, as in "-C -L" leaving only listen set.
        For n As Integer = 0 To commandLineArgs.Length - 1
            If commandLineArgs(n).ToUpper = "-L" Then
                bListen_And_End = True
                bConnect_And_End = False
            End If
            If commandLineArgs(n).ToUpper = "-C" Then
                bConnect_And_End = True
                bListen_And_End = False
            End If
            If commandLineArgs(n).ToUpper = "-E" Then bClose_And_End = True
            If commandLineArgs(n).ToUpper = "-Q" Then bQuitOnDisconnect = True
            If commandLineArgs(n).ToUpper = "-H" Then bHideForm = True
            If commandLineArgs(n).ToUpper = "-S" Then bFailSilently = True

        Next

        Try
            Current_Position("Starting in sub main")
            ' Mono's message loop keeps exceptions inside Run; handed on, they reach the Catch as on the device.
            AddHandler Application.ThreadException, Sub(sender, e) Throw e.Exception
            ' Every flag is set before the main window is created, and Application.Run blocks
            ' until that window closes.
            Application.Run(New frmSqlMobileServer)
        Catch ex As Exception
            ' Exceptions escaping startup or the window's message loop are passed on here for
            ' reporting.
            Error_In_Application(ex, False, False)
        End Try

    End Sub

End Module
