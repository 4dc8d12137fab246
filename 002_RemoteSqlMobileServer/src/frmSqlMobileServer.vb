' Links the device to a PC program over TCP, either by connecting out as a client or by listening
' as a server on a background thread. Once linked, it loops over incoming messages, splits off a
' four-character command code and sends each command to a database or file handler that replies on
' the same socket. The socket, loop flags, buffers and role settings are shared variables that
' both the worker thread and the UI thread read and write. Screen updates from the worker thread
' go through helpers that marshal to the UI thread with Invoke, passing their value in sStatus or
' bEnabled. A timer started with each connection attempt closes the program if no connection stops
' it first.
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Data.SqlServerCe
Imports System.Resources


Public Class frmSqlMobileServer
    ''' <summary>
    ''' Source of the form icon that the Load handler sets.
    ''' </summary>
    Private resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSqlMobileServer))
    Public xmessageWindow As Memory.hwMessageWindow
    ''' <summary>
    ''' Hand-off slot for the status bar, list box and button caption helpers. Each helper stores
    ''' its text here, then calls Invoke, and the matching Invoke_* handler reads it on the UI
    ''' thread. This relies on Invoke waiting until the handler has run.
    ''' </summary>
    Dim sStatus As String
    ''' <summary>
    ''' Same hand-off as sStatus, but for the enabled state of the settings button.
    ''' </summary>
    Dim bEnabled As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub Connect_To_Server()
        Current_Position("Connect_To_Server")
        Try
            Client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim currentIPAddress As IPAddress
            ' An empty Remote_Server makes Substring throw, and the Catch below reports that.
            If IsNumeric(Remote_Server.Substring(0, 1)) Then
                currentIPAddress = IPAddress.Parse(Remote_Server)
            Else
                currentIPAddress = Dns.GetHostEntry(Remote_Server).AddressList(0)
            End If
            Update_Status_Bar("Connecting to " & Remote_Server & " on " & Remote_Port)
            Application.DoEvents()
            Client.Blocking = True
            ' Address is the IPv4 address as a Long, matching the IPEndPoint(Long, Integer)
            ' overload.
            Client.Connect(New IPEndPoint(currentIPAddress.Address, Remote_Port))
            ' Stops Timer1_Tick from counting toward its automatic close once the link is up.
            Timer1.Enabled = False
            Add_To_Listbox(Format(Now, "HH:mm:ss:") & ">Connected")
            Update_Status_Bar("Connected")
            Update_Connect_Caption("Disconnect")
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Sits outside the Try, so the command loop is entered whether or not the connect
        ' succeeded. The code after that loop decides how the outcome is reported.
        Process_Data_From_PC()
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' The Invoke_* handlers run on the UI thread when the helpers below call Invoke. They read the
    ''' shared sStatus or bEnabled rather than taking an argument.
    ''' </summary>
    Private Sub Invoke_Refresh_Me(ByVal o As Object, ByVal e As EventArgs)
        Refresh()
    End Sub

    Private Sub Invoke_Close_Me(ByVal o As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub Invoke_Update_Status(ByVal o As Object, ByVal e As EventArgs)
        sb1.Text = sStatus
    End Sub

    Private Sub Invoke_Update_Listbox(ByVal o As Object, ByVal e As EventArgs)
        lstprogress.Items.Add(sStatus)
    End Sub

    Private Sub Invoke_Update_Command(ByVal o As Object, ByVal e As EventArgs)
        cmdConnect.Text = sStatus
    End Sub

    Private Sub Invoke_Change_Enabled_State(ByVal o As Object, ByVal e As EventArgs)
        cmdSettings.Enabled = bEnabled
    End Sub

    ''' <summary>
    ''' Server mode, run on thdTCP. Binds, then blocks in Accept until one PC connects, then enters
    ''' the same command loop as client mode.
    ''' </summary>
    Private Sub Listen_For_Connection()
        Current_Position("Listen For Connection")
        Try
            Listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' Binds only to the first address returned for the device's own host name, so the PC
            ' must reach the device at that address.
            Dim endPoint As New IPEndPoint(Dns.GetHostEntry(Dns.GetHostName()).AddressList(0), Remote_Port)
            Listener.Blocking = True
            Listener.Bind(endPoint)
            ' A backlog of 0, since only one PC is served at a time.
            Listener.Listen(0)
            Update_Status_Bar("Listening for connection on " & Remote_Port)
            Add_To_Listbox(Format(Now, "HH:mm:ss:") & ">Listening...")
            Application.DoEvents()
            Client = Listener.Accept()
            'One PC at a time: the port is free again for the next Listen
            Listener.Close()
            Client.Blocking = True
            Timer1.Enabled = False
            Add_To_Listbox(Format(Now, "HH:mm:ss:") & ">Connected")
            Update_Status_Bar("Connected")
            Update_Connect_Caption("Disconnect")
            Application.DoEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Process_Data_From_PC()
    End Sub

    Private Sub Process_Data_From_PC()
        ' Counts reads of four characters or fewer. It is never reset, so the eleventh short read
        ' in total, not in a row, ends the loop.
        Dim iNoData As Int32
        Current_Position("Process_Data_From_PC")
        ' bDone can also be set from the UI thread by CloseDown, which ends the loop after the
        ' current message.
        While bDone = False
            Rbuff = ""
            ' strFunc is cleared each pass, so after the loop it holds the code of the last
            ' message handled. It holds "" if the loop ended on short reads.
            strFunc = ""
            Rbuff = Get_Data()
            If Len(Rbuff) > 4 Then
                strFunc = Mid(Rbuff, 1, 4)
                ' Every "~" is removed before the payload is cut out. For example, "SEPR;~" gives
                ' code "SEPR" and payload ";".
                Rbuff = Replace(Rbuff, "~", "")
                Rbuff = Mid(Rbuff, 5, Len(Rbuff) - 4)
                Select Case strFunc
                    ' Ends the session. The code after the loop treats this code as a failed
                    ' connection.
                    Case "****"
                        If IsNothing(Client) = False Then
                            If Client.Connected Then
                                Client.Close()
                                bDone = True
                            End If
                        End If
                        bDone = True
                    ' A numeric payload sets the record limit. For "MAXR0READx", CInt("0READx")
                    ' throws, so the limit becomes 0, every "0READ" is stripped, and Read_Records
                    ' runs with the payload "x".
                    Case "MAXR"
                        Try
                            iMaxRecs = CInt(Rbuff)
                        Catch ex As Exception
                            iMaxRecs = 0
                            If Mid(Rbuff, 1, 5) = "0READ" Then
                                Rbuff = Replace(Rbuff, "0READ", "")
                                Read_Records()
                            End If
                        End Try
                    Case "CNTR"
                        Count_Records()
                    ' The database is closed and CLOK is sent before the socket closes, so the PC
                    ' gets its acknowledgement. bClose_And_End also shuts the program down.
                    Case "CLOS", ""
                        sqlCeConn.Close()
                        SendData("CLOK")
                        Client.Close()
                        If bClose_And_End Then
                            CloseDown()
                        End If
                        bDone = True
                    ' Closes only the database; the socket and the loop stay alive.
                    Case "CLDB"
                        sqlCeConn.Close()
                        SendData("CLOK")
                    ' An empty payload falls back to "|" as the separator.
                    Case "SEPR"
                        strSepchar = Rbuff
                        If strSepchar = "" Then strSepchar = "|"
                        SendData("SEPO")
                    Case "DATE"
                        strDateFormat = Rbuff
                        SendData("DATO")
                    Case "CLRS"
                        ' Errors from closing the reader are ignored, so CLRO is sent even when no
                        ' reader is open.
                        Try
                            drSqlResult.Close()
                        Catch ex As Exception

                        End Try
                        SendData("CLRO")
                    Case "NEWF"
                        Create_New_Folder()
                    Case "COMP"
                        Compress_Base()
                    ' The reply is "DBAS" followed by each found base, joined in sorted order with
                    ' nothing added between entries. The settings button is disabled while fully
                    ' connected.
                    Case "DBAS"
                        strSepchar = Rbuff
                        If strSepchar = "" Then strSepchar = "|"
                        Sbuff = "DBAS"
                        Load_Ignored_Bases()
                        arrBases = New ArrayList
                        ' From "/": Mono refuses the "\/X" paths that Directory.GetDirectories("\") gives.
                        Search_For_Bases("/")
                        Add_Files_From_Root()
                        arrBases.Sort()
                        For Each item As Object In arrBases
                            Sbuff &= item.ToString
                        Next
                        arrBases = Nothing
                        bFullyConnected = True
                        Enable_Settings(False)
                        SendData(Sbuff)

                    Case "TABL"
                        Sbuff = Get_Table_Names()
                        SendData("TABL" & Sbuff)
                    Case "OPEN"
                        Sbuff = Open_Data_Base()
                        SendData(Sbuff)
                    Case "EXCL"
                        Test_If_DB_Open()
                    Case "READ"
                        Read_Records()
                    Case "FLDS"
                        Get_Field_Names(Rbuff)
                    Case "FLST"
                        Get_List_Of_Fields(Rbuff)
                    Case "INDX"
                        Get_Index_Names(Rbuff)
                    Case "EXEC"
                        Execute_Sql()
                    Case "INFO"
                        Get_DB_Info()
                    Case "KILL"
                        Kill_Dbase()
                    Case "CREA"
                        Create_Dbase()
                    Case "FLDR"
                        displayChildNodes()
                End Select
            Else
                iNoData += 1
                If iNoData > 10 Then bDone = True
            End If

        End While
        ' Reset so that the next connection's loop can run.
        bDone = False
        ' bExit is set by CloseDown. When the form is closing, the UI follow-up below is skipped.
        If bExit Then
            Exit Sub
        End If
        bFullyConnected = False
        Enable_Settings(True)
        Select Case strFunc
            Case "****"
                If bClient Then
                    Update_Connect_Caption("Connect")
                Else
                    Update_Connect_Caption("Listen")
                End If
                Add_To_Listbox(Format(Now, "HH:mm:ss:") & ">Can't connect")
                ' In the automatic listen or connect modes, a failed attempt ends the program
                ' instead of waiting for the user.
                If bListen_And_End Or bConnect_And_End Then
                    CloseDown()
                    Exit Sub
                End If

                ' With bFailSilently set, the program closes instead of showing the message.
                If bFailSilently = False Then
                    MsgBox("Unable to connect - Please ensure PC Server is running and listening on port " & Remote_Port, vbInformation, "Can't Connect")
                Else
                    CloseDown()
                    Exit Sub
                End If
                If bClient Then
                    Update_Status_Bar("Acting as a Client to " & Remote_Server)
                Else
                    Update_Status_Bar("Acting as a server")
                End If

                Application.DoEvents()
            Case "CLOS"
                Close_It()
                If bQuitOnDisconnect Then CloseDown()

            ' Reached only if bDone was set elsewhere during a CLDB pass; nothing more is done.
            Case "CLDB"
            ' Covers "" from the short-read exit and any other last command. It may close the
            ' program first, then resets the connection display.
            Case Else
                If bListen_And_End Or bConnect_And_End Or bQuitOnDisconnect Then
                    CloseDown()
                End If
                Close_It()
        End Select
        Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Tears down the socket and the open database and restores the connect button caption for the
    ''' current role. Unless bQuitOnDisconnect is set, it warns the user or closes the program, then
    ''' resets the role display from wkRole. The Sleep calls pause whichever thread called it,
    ''' usually thdTCP.
    ''' </summary>
    Private Sub Close_It()
        Current_Position("Close It")

        If IsNothing(Client) = False Then
            Client.Close()
            If sqlCeConn.State = ConnectionState.Open Then
                sqlCeConn.Close()
                Application.DoEvents()
            End If
            If bClient Then
                Update_Connect_Caption("Connect")
            Else
                Update_Connect_Caption("Listen")
            End If

        End If
        Try
            Add_To_Listbox(Format(Now, "HH:mm:ss:") & ">Lost connection")
        Catch ex As Exception

        End Try
        Application.DoEvents()
        ' With bQuitOnDisconnect, the caller closes the program, so no message or role reset is
        ' needed.
        If bQuitOnDisconnect Then
            Exit Sub
        End If
        If bFailSilently = False Then
            MsgBox("Lost connection with host!" & vbCrLf & "Please re-establish the connection.", vbInformation, "Lost Connection")
        Else
            CloseDown()
        End If
        Application.DoEvents()
        Thread.Sleep(500)
        Refresh_Me()
        Try
            If wkRole = "Client" Then
                bClient = True
                rbClient.Checked = True
                Update_Status_Bar("Acting as a Client to " & Remote_Server)
            Else
                rbClient.Checked = False
                bClient = False
                Update_Status_Bar("Acting as a Server")
            End If
        Catch ex As Exception
            'Don't like this - but is OK.
        End Try
        Application.DoEvents()
        Thread.Sleep(500)
    End Sub


    ''' <summary>
    ''' iTries is reset to 0 at each connect click, and a successful connection disables this timer.
    ''' With no connection, the seventh tick closes the program.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        iTries += 1
        If iTries > 6 Then CloseDown()
    End Sub

    ''' <summary>
    ''' Sets the icon, the tray icon and a title built from the assembly's major.minor.build
    ''' version, then loads the registry settings. Any role other than "Server" is treated as client
    ''' and stored back as "Client". The automatic modes press Connect right away.
    ''' </summary>
    Private Sub frmSqlMobileServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Current_Position("Form Load")
        Me.Icon = CType(resources.GetObject("$this.Icon"), Icon)
        xmessageWindow = New Memory.hwMessageWindow(Me)
        Current_Position("Creating notifyicon")
        Dim wmaj, wmin, wmic As String
        'Create the notify icon in the taskbar
        Dim strPath As String

        ' The program's own module path, from which ExtractIconEx takes icon index 0 for the tray.
        strPath = System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName
        If System.Environment.OSVersion.Version.Major >= 3 Then
            'On CE.NET, we will extract an icon from our own assembly's resources and put it in the tray.
            Memory.ExtractIconEx(strPath, 0, 0, xIcon, 1)
            Memory.CreateNotifyIcon(xmessageWindow.Hwnd, xIcon, "SqlMobileServer from BelbeDor")
        Else
            'On earlier versions of Windows SYSTEM tray support isn't (well... wasn't) documented.
        End If

        wmaj = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major.ToString
        wmin = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor.ToString
        wmic = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build.ToString
        Me.Text = "SqlMobile Server " & wmaj & "." & wmin & "." & wmic

        Get_Values_From_Registry()
        txtServer.Text = Remote_Server
        If wkRole = "Server" Then
            rbClient.Checked = False
            bClient = False
            Update_Status_Bar("Acting as a Server")
            Update_Connect_Caption("Listen")
        Else
            wkRole = "Client"
            bClient = True
            rbClient.Checked = True
            Update_Status_Bar("Acting as a Client to " & Remote_Server)
            Update_Connect_Caption("Connect")

        End If

        Panel2.Location = New Point(0, 24)
        cmdConnect.Focus()
        If bListen_And_End Or bConnect_And_End Then
            Dim args As New EventArgs
            cmdConnect_Click(Me, args)
        End If
        ' Queued with BeginInvoke, so the hide runs after Load has returned.
        If bHideForm Then Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))


    End Sub

    ''' <summary>
    ''' Shows the settings panel over the main panel, at the same position as Panel2.
    ''' </summary>
    Private Sub Show_Settings()
        Panel1.Location = New Point(0, 24)
        Panel1.BringToFront()
        Panel1.Visible = True

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Panel1.Visible = False

    End Sub

    ''' <summary>
    ''' Validates the port and the date format before saving. Server, port and date are written to
    ''' the registry before the role check, so they are stored even if client mode then stops on a
    ''' blank server name.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        If IsNumeric(txtPort.Text) = False Then
            MsgBox("Please enter a numeric port number", vbInformation, "Invalid Port")
            txtPort.Focus()
            Exit Sub
        End If
        ' A non-zero length counts as True, so an empty format skips the test.
        If txtDate.TextLength Then
            Try
                ' Formatting the current time both tests the pattern and shows a preview in
                ' lblDate.
                lblDate.Text = Format(Now, txtDate.Text)
            Catch ex As Exception
                MsgBox("This appears to be an invalid date format", vbInformation, "Invalid Date")
                txtDate.Focus()
                Exit Sub
            End Try
        End If
        Set_Registry_Value("LM", "SOFTWARE\BelbeDor\SqlMobileServer", "Server", txtServer.Text)
        Set_Registry_Value("LM", "SOFTWARE\BelbeDor\SqlMobileServer", "Port", txtPort.Text)
        Set_Registry_Value("LM", "SOFTWARE\BelbeDor\SqlMobileServer", "Date", txtDate.Text)
        If rbClient.Checked Then
            If Len(txtServer.Text) = 0 Then
                MsgBox("Please enter the name/IP address of the server", vbInformation, "Server Needed")
                txtServer.Focus()
                Exit Sub
            Else
                Set_Registry_Value("LM", "SOFTWARE\BelbeDor\SqlMobileServer", "Role", "Client")
                bClient = True
                Update_Status_Bar("Acting as a Client to " & txtServer.Text)
                wkRole = "Client"
                Update_Connect_Caption("Connect")
            End If
        Else
            Set_Registry_Value("LM", "SOFTWARE\BelbeDor\SqlMobileServer", "Role", "Server")
            bClient = False
            Update_Status_Bar("Acting as a Server")
            wkRole = "Server"
            Update_Connect_Caption("Listen")
        End If

        ' Reached only after all checks pass. Val turns the already-checked port text into a
        ' number.
        Remote_Server = txtServer.Text
        Remote_Port = Val(txtPort.Text)
        strDateFormat = txtDate.Text
        Panel1.Visible = False
    End Sub


    '
    '=================================================================================================

    Private Sub rbServer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbServer.CheckedChanged
        Update_Settings_Status()
    End Sub

    ''' <summary>
    ''' CloseDown destroys the tray icon before closing, so this second attempt may fail; the Try
    ''' ignores that.
    ''' </summary>
    Private Sub frmSqlMobileServer_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            Memory.DestroyNotifyIcon(xmessageWindow.Hwnd, xIcon)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub rbClient_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbClient.CheckedChanged
        Update_Settings_Status()
    End Sub

    ''' <summary>
    ''' Both radio buttons call this. The server name field is shown only in client mode.
    ''' </summary>
    Private Sub Update_Settings_Status()
        If rbServer.Checked Then
            lblServer.Visible = False
            txtServer.Visible = False
            Update_Status_Bar("Acting as a Server")
        Else
            lblServer.Visible = True
            txtServer.Visible = True
            Update_Status_Bar("Acting as a Client to " & txtServer.Text)
        End If

    End Sub

    Private Sub cmdSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSettings.Click
        Show_Settings()

    End Sub

    ''' <summary>
    ''' Any open socket is closed first. When the caption reads "Disconnect", only the caption is
    ''' reset and no thread is started. Otherwise a new worker thread connects or listens, and
    ''' Timer1 starts its countdown from iTries = 0.
    ''' </summary>
    Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click
        If IsNothing(Client) = False Then
            If Client.Connected Then
                Client.Close()
            End If
        End If

        If cmdConnect.Text = "Disconnect" Then
            If bClient Then
                Update_Connect_Caption("Connect")
            Else
                Update_Connect_Caption("Listen")
            End If
            Exit Sub
        End If
        Add_To_Listbox(Format(Now, "HH:mm:ss:") & ">Connecting...")
        Update_Status_Bar("May be unresponsive until connection..")
        Application.DoEvents()
        iTries = 0

        If bClient Then
            thdTCP = New Thread(AddressOf Connect_To_Server)
            thdTCP.Start()
            Timer1.Enabled = True

        Else
            thdTCP = New Thread(AddressOf Listen_For_Connection)
            thdTCP.Start()
            Timer1.Enabled = True

        End If
    End Sub

    Private Sub cmdHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHide.Click
        Me.Hide()
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        CloseDown()
    End Sub

    ''' <summary>
    ''' Closes the sockets and sets bDone so the command loop stops. It then removes the tray icon,
    ''' sets bExit and stops the timer. The Finally makes sure the form is closed even if a cleanup
    ''' step throws.
    ''' </summary>
    Private Sub CloseDown()
        If IsNothing(Client) = False Then
            If Client.Connected Then
                Client.Close()
                Client = Nothing
                bDone = True
            End If
        Else
            Client = Nothing
            bDone = True
        End If
        If IsNothing(Listener) = False Then
            Listener.Close()
            Listener = Nothing
            bDone = True
        End If

        ' Major > 2 matches the >= 3 check used when the icon was created.
        If Environment.OSVersion.Version.Major > 2 Then Memory.DestroyNotifyIcon(xmessageWindow.Hwnd, xIcon)
        Try
            bExit = True
            Timer1.Enabled = False
            Timer1.Dispose()
            thdTCP = Nothing
        Catch ex As Exception

        Finally
            Close_Me()
        End Try
    End Sub

    ''' <summary>
    ''' Safe to call from either thread. Off the UI thread, the text goes through sStatus and
    ''' Invoke; failures are ignored.
    ''' </summary>
    Private Sub Update_Status_Bar(ByVal strStatus As String)
        Try
            If sb1.InvokeRequired Then
                sStatus = strStatus
                sb1.Invoke(New EventHandler(AddressOf Invoke_Update_Status))
            Else
                sb1.Text = strStatus
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same marshalling pattern as Update_Status_Bar, adding a line to the progress list.
    ''' </summary>
    Private Sub Add_To_Listbox(ByVal strStatus As String)
        Try
            If lstprogress.InvokeRequired Then
                sStatus = strStatus
                lstprogress.Invoke(New EventHandler(AddressOf Invoke_Update_Listbox))
            Else
                lstprogress.Items.Add(strStatus)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Same pattern, setting the connect button caption.
    ''' </summary>
    Private Sub Update_Connect_Caption(ByVal strCap As String)
        Try
            If cmdConnect.InvokeRequired Then
                sStatus = strCap
                cmdConnect.Invoke(New EventHandler(AddressOf Invoke_Update_Command))
            Else
                cmdConnect.Text = strCap
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, using bEnabled for the settings button.
    ''' </summary>
    Private Sub Enable_Settings(ByVal bCond As Boolean)
        Try
            If cmdSettings.InvokeRequired Then
                bEnabled = bCond
                cmdSettings.Invoke(New EventHandler(AddressOf Invoke_Change_Enabled_State))
            Else
                cmdSettings.Enabled = bCond
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Refresh_Me()
        Try

            If Me.InvokeRequired Then
                Me.Invoke(New EventHandler(AddressOf Invoke_Refresh_Me))
            Else
                Me.Refresh()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Lets CloseDown close the form from thdTCP as well as from the UI thread.
    ''' </summary>
    Private Sub Close_Me()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New EventHandler(AddressOf Invoke_Close_Me))
            Else
                Me.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The payload is a file path. Opening it with FileShare.None fails if another handle holds the
    ''' file or it is missing, which sends OPER; otherwise it sends OPOK.
    ''' </summary>
    Private Sub Test_If_DB_Open()
        Dim FS As FileStream
        Try
            FS = File.Open(Rbuff, FileMode.Open, FileAccess.Read, FileShare.None)
            FS.Close()
            SendData("OPOK")
        Catch ex As Exception
            SendData("OPER")
        End Try
    End Sub


End Class
