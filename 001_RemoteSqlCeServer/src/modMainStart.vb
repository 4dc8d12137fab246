Module modMainStart
    ''' <summary>
    ''' Listen and connect are kept mutually exclusive: each switch clears the other, so when both
    ''' appear, the later one on the command line wins.
    ''' </summary>
    Public bListen_And_End As Boolean
    Public bConnect_And_End As Boolean

    Public bClose_And_End As Boolean
    Public bQuitOnDisconnect As Boolean
    Public bFailSilently As Boolean
    Public bHideForm As Boolean

    Public Sub Main(ByVal commandLineArgs() As String)
        Dim argIndex As Integer
        ' Each argument is upper-cased before comparison, so "-l" matches like "-L"; unrecognised
        ' arguments are ignored, and an empty array leaves every flag False.
        For argIndex = 0 To commandLineArgs.Length - 1
            If commandLineArgs(argIndex).ToUpper = "-L" Then
                bListen_And_End = True
                bConnect_And_End = False
            End If
            If commandLineArgs(argIndex).ToUpper = "-C" Then
                bConnect_And_End = True
                bListen_And_End = False
            End If

            ' These four flags are only set here, never cleared, so a repeated switch changes
            ' nothing.
            If commandLineArgs(argIndex).ToUpper = "-E" Then bClose_And_End = True
            If commandLineArgs(argIndex).ToUpper = "-Q" Then bQuitOnDisconnect = True
            If commandLineArgs(argIndex).ToUpper = "-H" Then bHideForm = True
            If commandLineArgs(argIndex).ToUpper = "-S" Then bFailSilently = True
        Next
        Try
            Current_Position("Starting in sub main")
            ' Mono's message loop keeps exceptions inside Run; handed on, they reach the Catch as on the device.
            AddHandler System.Windows.Forms.Application.ThreadException, Sub(sender, e) Throw e.Exception
            ' Run blocks until the form closes, and any exception escaping it reaches the Catch
            ' below.
            System.Windows.Forms.Application.Run(New frmSqlCEServer())
        Catch ex As Exception
            Error_In_Application(ex, False, False)
        End Try
    End Sub
End Module
