' A Windows CE form that serves the device's SQL Server Compact databases to a PC over TCP.
' Depending on the saved role, it either connects out to the PC or listens for it. The
' Connect/Listen button starts a background thread that opens the socket and then runs a command
' loop. In that loop, the first four characters of each message pick an operation, the rest is its
' argument, and replies go back through SendData. State such as Client, Listener, bDone, bExit and
' the role flags is shared between the window thread and that connection thread, which changes
' controls only through On_Window. Ending a session, losing it or exiting goes through Close_It or
' CloseDown, which honour the quit-on-disconnect, fail-silently and auto-end flags.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Sockets
Imports System.Data.SqlServerCe
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Public Class frmSqlCEServer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loads the form's icon in the Load handler from the resources embedded under this form's
    ''' type.
    ''' </summary>
    Private resources As New System.Resources.ResourceManager(GetType(frmSqlCEServer))
    ''' <summary>
    ''' Receives the notify icon's messages; its Hwnd is passed both when the icon is created and
    ''' when it is destroyed.
    ''' </summary>
    Public xmessageWindow As Memory.hwMessageWindow

    Private Sub Connect_To_Server()
        Current_Position("Connect_To_Server")
        Try
            Client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim obj As IPAddress
            If Not IsNumeric(Remote_Server.Substring(0, 1)) Then
                obj = Dns.Resolve(Remote_Server).AddressList(0)
            Else
                obj = IPAddress.Parse(Remote_Server)
            End If
            On_Window(Sub() sb1.Text = "Connecting to " & Remote_Server & " on " & CStr(Remote_Port))
            Application.DoEvents()
            ' With blocking on, Connect waits here until the PC accepts or the attempt fails into
            ' the Catch.
            Client.Blocking = True
            Client.Connect(New IPEndPoint(obj.Address, Remote_Port))
            ' Stopping the timer once connected keeps Timer1_Tick from counting toward its
            ' shutdown.
            On_Window(Sub() Timer1.Enabled = False)
            On_Window(Sub() Me.lstprogress.Items.Add(Format(Now, "HH:mm:ss:") & ">Connected"))
            On_Window(Sub() sb1.Text = "Connected")
            On_Window(Sub() Me.cmdConnect.Text = "Disconnect")
            Application.DoEvents()
        Catch e As Exception
            MsgBox(e.Message)
        End Try
        Process_Data_From_PC()
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Runs on thdTCP. Binds to the first address of the device's own host name on Remote_Port,
    ''' then blocks in Accept until a PC connects. Blocking on this thread leaves the window
    ''' responsive.
    ''' </summary>
    Private Sub Listen_For_Connection()    'Server received connection - now wating for data
        Current_Position("Listen For Connection")
        Try
            'Endpoint identifier
            Listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            Dim oIP As New IPEndPoint(Dns.Resolve(Dns.GetHostName()).AddressList(0), Remote_Port)
            Listener.Blocking = True
            Listener.Bind(oIP)
            ' A backlog of zero: only the connection being accepted matters, and the listener is
            ' closed right after it.
            Listener.Listen(0)
            On_Window(Sub() sb1.Text = "Listening for connection on " & CStr(Remote_Port))
            On_Window(Sub() Me.lstprogress.Items.Add(Format(Now, "HH:mm:ss:") & ">Listening..."))
            Application.DoEvents()
            Client = Listener.Accept
            'One PC at a time: the port is free again for the next Listen
            Listener.Close()
            Client.Blocking = True
            On_Window(Sub() Timer1.Enabled = False)
            On_Window(Sub() Me.lstprogress.Items.Add(Format(Now, "HH:mm:ss:") & ">Connected"))
            On_Window(Sub() sb1.Text = "Connected")
            On_Window(Sub() cmdConnect.Text = "Disconnect")
            Application.DoEvents()
        Catch e As Exception
            MsgBox(e.Message)
        End Try

        Process_Data_From_PC()
    End Sub

    ''' <summary>
    ''' Reads messages until bDone is set. A message longer than four characters is split: the first
    ''' four are the function code, every "~" is removed from the message, and the code is dropped.
    ''' For example, "DATEdd/MM/yy~" gives strFunc "DATE" and Rbuff "dd/MM/yy". When the loop ends,
    ''' the last strFunc chooses how the session is wrapped up.
    ''' </summary>
    Private Sub Process_Data_From_PC() 'Sit here and endlessly check for data from the PC
        ' Counts every read of four characters or fewer during this call. It is not reset by valid
        ' messages, so the eleventh short read ends the loop.
        Dim iEmpty As Integer
        Current_Position("Process_Data_From_PC")
        Do Until bDone

            'Wait for data coming from the PC, the techncal term is "forever loop"
            Rbuff = ""
            ' Cleared on every pass, so a loop ended by short reads leaves strFunc empty and falls
            ' to Case Else below.
            strFunc = ""
            Rbuff = Get_Data()

            If Len(Rbuff) > 4 Then 'strip off the function indicator
                strFunc = Mid(Rbuff, 1, 4)
                Rbuff = Replace(Rbuff, "~", "")
                Rbuff = Mid(Rbuff, 5, Len(Rbuff) - 4)

                Select Case strFunc
                    ' The loop ends whether or not a socket was connected.
                    Case "****"  'PC Requested close down
                        If Not IsNothing(Client) Then
                            If Client.Connected Then
                                Client.Close()
                                bDone = True
                            End If
                        End If
                        bDone = True

                    Case "MAXR"  'Maximum number of records to return
                        ' A numeric argument sets the record limit; for example, "MAXR50" gives
                        ' 50. A non-numeric argument sets the limit to 0, and if it starts with
                        ' "0READ", that prefix is stripped and the remainder is handled as a read
                        ' request.
                        Try
                            iMaxRecs = CInt(Rbuff)
                        Catch
                            iMaxRecs = 0
                            If Mid(Rbuff, 1, 5) = "0READ" Then
                                Rbuff = Replace(Rbuff, "0READ", "")
                                Read_Records()
                            End If
                        End Try

                    Case "CNTR" 'Return records in a table
                        Count_Records()

                    ' The CLOK reply is sent before the socket is closed, so the PC receives the
                    ' acknowledgement.
                    Case "CLOS", "" 'Client wishes to close connections ** Also - something else wth error
                        sqlCeConn.Close()
                        SendData("CLOK")
                        Client.Close()
                        If bClose_And_End Then CloseDown()
                        bDone = True

                    ' Closes only the database; the socket and loop stay up for further commands.
                    Case "CLDB"
                        sqlCeConn.Close()
                        SendData("CLOK")

                    ' An empty argument falls back to "|"; SEPO acknowledges the change.
                    Case "SEPR"  'Separator string ie | or tab etc, the default is |
                        strSepchar = Rbuff
                        If strSepchar = "" Then strSepchar = "|"
                        SendData("SEPO")

                    Case "DATE"  'The date format to use when sonverting dates
                        strDateFormat = Rbuff
                        SendData("DATO")

                    Case "CLRS" 'Close recoll set
                        ' Any error from closing the result reader is ignored, so CLRO is always
                        ' sent.
                        Try
                            drSqlResult.Close()
                        Catch e As Exception
                        End Try
                        SendData("CLRO")

                    Case "NEWF"  'Create new folder to store dbase in
                        Create_New_Folder()

                    Case "COMP"  'Compact the Sql Compact Edition database
                        Compress_Base()

                    ' The argument also sets the separator. The reply is "DBAS" followed by every
                    ' collected name in sorted order, appended one after another. bFullyConnected
                    ' is set, and the Settings button is disabled until the loop ends.
                    Case "DBAS" 'Get list of dbase names
                        strSepchar = Rbuff
                        If strSepchar = "" Then strSepchar = "|"
                        Sbuff = "DBAS"
                        Load_Ignored_Bases()
                        arrBases = New ArrayList()
                        ' From "/": Mono refuses the "\/X" paths that Directory.GetDirectories("\") gives.
                        Search_For_Bases("/")
                        Add_Files_From_Root()
                        arrBases.Sort()
                        Dim d As Object
                        For Each d In arrBases
                            Sbuff = Sbuff + d
                        Next
                        arrBases = Nothing

                        bFullyConnected = True

                        On_Window(Sub() cmdSettings.Enabled = False)
                        SendData(Sbuff)

                    Case "TABL"  'Get tables and views from the dBase
                        Sbuff = Get_Table_Names()
                        SendData("TABL" & Sbuff)


                    Case "OPEN"  'Open the current database1
                        Sbuff = Open_Data_Base()
                        SendData(Sbuff)

                    Case "READ" 'Return records in a table
                        Read_Records()

                    Case "FLDS"  'Get names of all the fields
                        Get_Field_Names(Rbuff)

                    Case "FLST" 'Get names of all the fields as a string list
                        Get_List_Of_Fields(Rbuff)

                    Case "INDX" 'Get index name(s)
                        Get_Index_Names(Rbuff)

                    Case "EXEC" 'Exec a given sql statement
                        Execute_Sql()

                    Case "INFO" 'Get Data base info
                        Get_DB_Info()

                    Case "KILL" 'Delete database
                        Kill_Dbase()

                    Case "CREA" 'Create Dbase
                        Create_Dbase()

                    Case "FLDR" 'Populate folders
                        displayChildNodes()

                End Select
            Else
                iEmpty = iEmpty + 1
                If iEmpty > 10 Then
                    bDone = True
                End If

            End If
        Loop
        ' Reset so the next session's loop can run.
        bDone = False
        ' bExit is set by CloseDown; once the application is closing, nothing more is done to the
        ' form.
        If bExit Then Exit Sub
        bFullyConnected = False
        'The PC wants to close the connection
        On_Window(Sub() cmdSettings.Enabled = True)
        Select Case strFunc
            ' The PC asked to shut down, or the connect attempt was treated as failed. The caption
            ' returns to Connect or Listen by role. An auto-end launch closes the application.
            ' Otherwise, a message is shown, unless bFailSilently is set, in which case the
            ' application closes instead.
            Case "****" 'PC Requested close down
                Try
                    If bClient Then
                        On_Window(Sub() cmdConnect.Text = "Connect")
                    Else
                        On_Window(Sub() cmdConnect.Text = "Listen")
                    End If
                Catch e As Exception
                End Try
                Try
                    On_Window(Sub() Me.lstprogress.Items.Add(Format(Now, "HH:mm:ss:") & ">Can't connect"))
                Catch e As Exception
                End Try
                If bListen_And_End Or bConnect_And_End Then
                    On_Window(AddressOf CloseDown)
                    Exit Sub
                Else
                    If Not bFailSilently Then
                        MsgBox("Unable to connect - Please ensure PC Server is running and listening on port " & CStr(Remote_Port), MsgBoxStyle.Information, "Can't Connect")
                    Else
                        On_Window(AddressOf CloseDown)
                        Exit Sub
                    End If
                End If
                Try
                    If bClient Then
                        On_Window(Sub() sb1.Text = "Acting as a Client to " & Remote_Server)
                    Else
                        On_Window(Sub() sb1.Text = "Acting as a Server ")
                    End If
                Catch
                End Try
                Application.DoEvents()

            ' A normal close: Close_It resets the form, and bQuitOnDisconnect additionally exits
            ' the application.
            Case "CLOS" 'Client wishes to close connections
                Close_It()
                If bQuitOnDisconnect Then
                    On_Window(AddressOf CloseDown)
                End If

            Case "CLDB" 'Client wishes to close current database connection

            ' This also covers a loop ended by repeated short reads, where strFunc is empty. Any
            ' of the auto-end or quit flags closes the application, and Close_It runs in every
            ' case.
            Case Else ' Something went wrong - so close everything down
                If bListen_And_End Or bConnect_And_End Or bQuitOnDisconnect Then On_Window(AddressOf CloseDown)
                Close_It()
        End Select
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Does nothing when no socket exists. Closes the socket and any open database, then restores
    ''' the button caption and logs the loss. With bQuitOnDisconnect set, it returns before any
    ''' message. Otherwise it either shows a message or, when failing silently, closes the
    ''' application. Finally it re-applies the saved role to the radio button and status bar.
    ''' </summary>
    Private Sub Close_It()
        Current_Position("Close It")
        If IsNothing(Client) Then Exit Sub
        Client.Close()
        If sqlCeConn.State = ConnectionState.Open Then
            sqlCeConn.Close()
            Application.DoEvents()
        End If
        Try
            Try
                If bClient Then
                    On_Window(Sub() Me.cmdConnect.Text = "Connect")
                Else
                    On_Window(Sub() Me.cmdConnect.Text = "Listen")
                End If
                On_Window(Sub() lstprogress.Items.Add(Format(Now, "HH:mm:ss:") & ">Lost connection"))
            Catch e As Exception
            End Try
        Catch
        End Try
        Application.DoEvents()

        If bQuitOnDisconnect Then Exit Sub

        If Not bFailSilently Then
            MsgBox("Lost connection with host!" & vbCrLf & "Please re-establish the connection.", MsgBoxStyle.Information, "Lost Connection")
        Else
            On_Window(AddressOf CloseDown)
        End If
        Application.DoEvents()
        System.Threading.Thread.Sleep(500)
        On_Window(AddressOf Me.Refresh)
        Try
            ' Only a saved role of "Client" restores client mode; any other value is shown as
            ' server mode.
            If wkRole = "Client" Then
                bClient = True
                On_Window(Sub() rbClient.Checked = True)
                On_Window(Sub() sb1.Text = "Acting as a Client to " & Remote_Server)
            Else
                On_Window(Sub() rbClient.Checked = False)
                bClient = False
                On_Window(Sub() sb1.Text = "Acting as a Server")
            End If
        Catch e As Exception
        End Try

        Application.DoEvents()
        System.Threading.Thread.Sleep(500)
    End Sub

    'The connection thread changes the window through here, on the window's own thread
    Private Sub On_Window(ByVal change As MethodInvoker)
        ' Invoke runs the change on the window's thread and waits for it to finish. Any exception,
        ' such as one from a form that is already disposed, is swallowed so the connection thread
        ' keeps going.
        Try
            If Me.InvokeRequired Then
                Me.Invoke(change)
            Else
                change()
            End If
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counts ticks while a connect or listen is pending. The seventh tick closes the application,
    ''' since iTries starts at 0 and must exceed 6.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        iTries = iTries + 1
        If iTries > 6 Then CloseDown()
    End Sub

    ''' <summary>
    ''' Sets the icon, creates the notify icon and builds the title from the assembly version; for
    ''' example, version 2.1.7 gives "SqlCE Server 2.1.7". Loads the saved settings and applies the
    ''' role: any saved role other than "Server" becomes Client. An auto-end launch starts
    ''' connecting at once, as if the button were clicked.
    ''' </summary>
    Private Sub frmSqlCEServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Current_Position("Form Load")
        Me.Icon = CType(resources.GetObject("$this.Icon"), Icon)

        'Capture messages for notify icon.
        Me.xmessageWindow = New Memory.hwMessageWindow(Me)

        'Create notify icon.
        Dim moduleName As String
        Dim xMajor, xMinor, xBuild As String
        Current_Position("Creating notifyicon")
        moduleName = System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName
        'Extract icon - Needs PocketPc2002 or higher apparently!
        If System.Environment.OSVersion.Version.Major >= 3 Then
            ' Extracts the module's first icon into xIcon; the same handle is later passed to
            ' DestroyNotifyIcon.
            Memory.ExtractIconEx(moduleName, 0, 0, xIcon, 1)
            'Create Notify icon using extracted icon.
            Memory.CreateNotifyIcon(Me.xmessageWindow.Hwnd, xIcon, "SqlCEServer from BelbeDor")
        Else
            'Notify icons only work on PocketPc 2002 or higher
        End If

        xMajor = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major.ToString
        xMinor = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor.ToString
        xBuild = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build.ToString
        Me.Text = "SqlCE Server " & xMajor & "." & xMinor & "." & xBuild
        Get_Values_From_Registry()
        Me.txtServer.Text = Remote_Server
        If wkRole = "Server" Then
            bClient = False
            Try
                rbClient.Checked = False
                sb1.Text = "Acting as a Server"
                cmdConnect.Text = "Listen"
            Catch ex As Exception
            End Try
        Else
            wkRole = "Client"
            bClient = True
            Try
                rbClient.Checked = True
                sb1.Text = "Acting as a Client to " & Remote_Server
                cmdConnect.Text = "Connect"
            Catch ex As Exception
            End Try
        End If
        Panel2.Location = New System.Drawing.Point(0, 24)
        Try
            cmdConnect.Focus()
        Catch ex As Exception
        End Try

        If bListen_And_End Or bConnect_And_End Then
            Dim ee As New System.EventArgs
            cmdConnect_Click(Me, ee)
        End If
        ' Queued with BeginInvoke so Hide runs after the form has been shown. A direct Hide inside
        ' Load would be undone when the form appears.
        If bHideForm Then Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))

    End Sub

    Private Sub Show_Settings()
        Panel1.Location = New System.Drawing.Point(0, 24)
        Panel1.BringToFront()
        Panel1.Visible = True
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Panel1.Visible = False
    End Sub

    ''' <summary>
    ''' Validates the port as numeric and checks the date format by formatting the current time with
    ''' it, which also shows a sample in lblDate. Server, port and date are written to the registry
    ''' before the client-mode check for an empty server name, so they are saved even when that
    ''' check fails. The role, the in-memory settings and the hidden panel follow only when the
    ''' check passes.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim m As Exception
        If Not IsNumeric(txtPort.Text) Then
            MsgBox("Please enter a numeric port number", MsgBoxStyle.Information, "Invalid Port")
            txtPort.Focus()
            Exit Sub
        End If
        ' A non-zero length counts as True; an empty format skips the check.
        If txtDate.TextLength Then
            Try
                lblDate.Text = Format(Now, txtDate.Text)
            Catch m
                MsgBox("This appears to be an invalid date format", MsgBoxStyle.Information, "Invalid Date")
                txtDate.Focus()
                Exit Sub
            End Try
        End If
        Registry.Save_Registry_String("SOFTWARE\BelbeDor\SqlCEServer", "Server", txtServer.Text)
        Registry.Save_Registry_String("SOFTWARE\BelbeDor\SqlCEServer", "Port", txtPort.Text)
        Registry.Save_Registry_String("SOFTWARE\BelbeDor\SqlCEServer", "Date", txtDate.Text)
        If rbClient.Checked Then
            If Len(Me.txtServer.Text) = 0 Then
                MsgBox("Please enter the name/IP address of the server", MsgBoxStyle.Information, "Server Needed")
                txtServer.Focus()
                Exit Sub
            End If
            Registry.Save_Registry_String("SOFTWARE\BelbeDor\SqlCEServer", "Role", "Client")
            bClient = True
            sb1.Text = "Acting as a Client to " & Me.txtServer.Text
            wkRole = "Client"
            cmdConnect.Text = "Connect"
        Else
            Registry.Save_Registry_String("SOFTWARE\BelbeDor\SqlCEServer", "Role", "Server")
            bClient = False
            sb1.Text = "Acting as a Server"
            wkRole = "Server"
            cmdConnect.Text = "Listen"
        End If
        Remote_Server = Me.txtServer.Text
        ' For example, "8080" gives 8080.
        Remote_Port = CInt(Val(Me.txtPort.Text))
        strDateFormat = txtDate.Text
        Panel1.Visible = False
    End Sub

    Private Sub rbServer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbServer.CheckedChanged
        Update_Settings_Status()
    End Sub

    Private Sub frmSqlCEServer_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            Memory.DestroyNotifyIcon(Me.xmessageWindow.Hwnd, xIcon)
        Catch
        End Try
    End Sub

    Private Sub rbClient_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbClient.CheckedChanged
        Update_Settings_Status()
    End Sub

    ''' <summary>
    ''' The server name field is shown only in client mode, and the status bar follows the selected
    ''' radio button.
    ''' </summary>
    Private Sub Update_Settings_Status()
        Try
            If Me.rbServer.Checked Then
                Me.lblServer.Visible = False
                Me.txtServer.Visible = False
                Me.sb1.Text = "Acting as a Server"
            Else
                Me.lblServer.Visible = True
                Me.txtServer.Visible = True
                Me.sb1.Text = "Acting as a Client to " & Me.txtServer.Text
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSettings.Click
        Show_Settings()
    End Sub

    ''' <summary>
    ''' Any connected socket is closed first. If the caption reads Disconnect, only the caption is
    ''' reset. Otherwise, iTries is zeroed, and a new thdTCP runs Connect_To_Server or
    ''' Listen_For_Connection by role, with Timer1 limiting how long the wait may go on.
    ''' </summary>
    Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click
        If Not IsNothing(Client) Then
            If Client.Connected Then
                Client.Close()
            End If
        End If
        If Me.cmdConnect.Text = "Disconnect" Then
            Try
                If bClient Then
                    Me.cmdConnect.Text = "Connect"
                Else
                    Me.cmdConnect.Text = "Listen"
                End If
            Catch ex As Exception
            End Try
        Else
            Try

                Me.lstprogress.Items.Add(Format(Now, "HH:mm:ss:") & ">Connecting...")
                sb1.Text = "May be unresponsive until connection.."
            Catch ex As Exception
            End Try
            Application.DoEvents()
            iTries = 0
            'PC Initiates connection and then sends the processing function to be carried out.
            If bClient Then 'We are connecting to a PC running in server mode
                thdTCP = New Thread(AddressOf Connect_To_Server)
                thdTCP.Start()
                Timer1.Enabled = True
            Else 'We are waiting for the client PC to connect(In server mode)
                thdTCP = New Thread(AddressOf Listen_For_Connection)
                thdTCP.Start()
                Timer1.Enabled = True
            End If
        End If

    End Sub

    Private Sub cmdHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHide.Click
        Me.Hide()
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        CloseDown()
    End Sub

    ''' <summary>
    ''' Closes and clears the client only if it is connected. It closes the listener, which makes a
    ''' pending Accept fail. bDone stops the command loop, and bExit makes the loop's wrap-up return
    ''' early. The notify icon is destroyed under the same OS-version condition used when it was
    ''' created.
    ''' </summary>
    Private Sub CloseDown()
        If Not IsNothing(Client) Then
            If Client.Connected Then
                Client.Close()
                Client = Nothing
                bDone = True
            End If
        Else
            Client = Nothing
            bDone = True
        End If
        If Not IsNothing(Listener) Then
            Listener.Close()
            Listener = Nothing
            bDone = True
        End If
        If System.Environment.OSVersion.Version.Major > 2 Then
            Memory.DestroyNotifyIcon(Me.xmessageWindow.Hwnd, xIcon)
        End If
        Try
            bExit = True

            Timer1.Enabled = False
            Timer1.Dispose()

            thdTCP = Nothing
        Catch

        Finally

            ' In Finally, so the form closes even if stopping or disposing the timer throws.
            Me.Close()
        End Try
    End Sub
End Class
