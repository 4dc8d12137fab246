Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One program started as its users start it, with the README's start command on a new stand-in
''' device folder; ended by its process id. Settings can be written into the device's registry first.
''' </summary>
Public Class Device
    Implements IDisposable

    Public Shared ReadOnly Top As String = Find_Top(AppDomain.CurrentDomain.BaseDirectory)
    Public ReadOnly Part As String
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "device-" & Guid.NewGuid().ToString("N"))
    Public Program As Process
    Private ReadOnly mSettings As New Dictionary(Of String, String)
    Private mPC As PC

    Public Sub New(ByVal part As String)
        Me.Part = part
        Directory.CreateDirectory(Folder)
    End Sub

    Public ReadOnly Property Title() As String
        Get
            Return If(Part = "001", "SqlCE Server 1.0.0", "SqlMobile Server 1.0.0")
        End Get
    End Property

    ''' <summary>The program's name: its folder in \Program Files, and its message boxes' title.</summary>
    Public ReadOnly Property Name() As String
        Get
            Return If(Part = "001", "RemoteSqlCeServer", "RemoteSqlMobileServer")
        End Get
    End Property

    ''' <summary>A file on the device, from its device path.</summary>
    Public Function File_At(ByVal sDevicePath As String) As String
        Return Path.Combine(Folder, sDevicePath.TrimStart("\"c).Replace("\"c, "/"c))
    End Function

    Public Sub Start(ByVal ParamArray switches As String())
        Dim info As New ProcessStartInfo(Path.Combine(Top, "stubs/device/run"), """" & Folder & """ " & Part & " " & String.Join(" ", switches))
        info.UseShellExecute = False
        Program = Process.Start(info)
        ' Now and then Mono cannot open the X display at a start, with or without the stand-ins ("Could
        ' not open display"), and the program ends before it makes its window: it is started again then.
        Dim until As Date = Now.AddSeconds(30)
        Do Until Program.HasExited OrElse Screen.Made(Title) OrElse Now > until
            Thread.Sleep(200)
        Loop
        If Program.HasExited AndAlso Program.ExitCode <> 0 Then Program = Process.Start(info)
    End Sub

    ''' <summary>Starts the program and waits for its main window.</summary>
    Public Sub Start_Shown(ByVal ParamArray switches As String())
        Start(switches)
        Xunit.Assert.True(Screen.Wait_For(Title), "the main window did not show")
    End Sub

    ''' <summary>Starts the program listening (-L) and connects to it as the PC.</summary>
    Public Function Serve(ByVal ParamArray switches As String()) As PC
        Start(New String() {"-L"}.Concat(switches).ToArray())
        mPC = PC.Connect()
        Return mPC
    End Function

    Public Function Ended(Optional ByVal seconds As Integer = 15) As Boolean
        Return Program.WaitForExit(seconds * 1000)
    End Function

    Public Sub [Stop]()
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        If Program IsNot Nothing Then Program.WaitForExit()
    End Sub

    ''' <summary>A string setting in the device's registry, where the program reads its settings.</summary>
    Public Sub Write_Setting(ByVal sName As String, ByVal sValue As String)
        mSettings(sName) = sValue
        Dim sRegistry As String = File_At("\Windows\Registry")
        Dim text As New StringBuilder
        If Part = "001" Then
            For Each setting As KeyValuePair(Of String, String) In mSettings
                text.Append("80000002\software\belbedor\sqlceserver" & vbTab & setting.Key & vbTab & "1" & vbTab)
                text.AppendLine(BitConverter.ToString(Encoding.Unicode.GetBytes(setting.Value & vbNullChar)).Replace("-", ""))
            Next
            Directory.CreateDirectory(sRegistry)
            File.WriteAllText(Path.Combine(sRegistry, "coredll.txt"), text.ToString())
        Else
            text.Append("<values>")
            For Each setting As KeyValuePair(Of String, String) In mSettings
                text.Append("<value name=""" & setting.Key & """ type=""string"">" & System.Security.SecurityElement.Escape(setting.Value) & "</value>")
            Next
            text.Append("</values>")
            sRegistry = Path.Combine(sRegistry, "LocalMachine/software/belbedor/sqlmobileserver")
            Directory.CreateDirectory(sRegistry)
            File.WriteAllText(Path.Combine(sRegistry, "values.xml"), text.ToString())
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mPC IsNot Nothing Then mPC.Dispose()
        [Stop]()
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function Find_Top(ByVal sFolder As String) As String
        Do Until File.Exists(Path.Combine(sFolder, "stubs/device/run"))
            sFolder = Path.GetDirectoryName(sFolder.TrimEnd("/"c))
        Loop
        Return sFolder
    End Function
End Class

''' <summary>The PC program's side: commands of four letters ending in ~, over TCP on 127.0.0.1.</summary>
Public Class PC
    Implements IDisposable

    Private ReadOnly mClient As TcpClient
    Private mReceived As String = ""

    Public Sub New(ByVal client As TcpClient)
        mClient = client
        mClient.ReceiveTimeout = 20000
    End Sub

    ''' <summary>Connects to a program that listens, trying until it does.</summary>
    Public Shared Function Connect(Optional ByVal port As Integer = 9891) As PC
        Dim until As Date = Now.AddSeconds(30)
        Do
            Try
                Return New PC(New TcpClient("127.0.0.1", port))
            Catch ex As SocketException
                If Now > until Then Throw
                Thread.Sleep(300)
            End Try
        Loop
    End Function

    ''' <summary>Listens as a PC in server mode and waits for the program to connect.</summary>
    Public Shared Function Accept(ByVal listener As TcpListener) As PC
        Dim waiting = listener.AcceptTcpClientAsync()
        Xunit.Assert.True(waiting.Wait(30000), "the program did not connect")
        Return New PC(waiting.Result)
    End Function

    Public Sub Send(ByVal sCommand As String)
        Send_Unfinished(sCommand & "~")
    End Sub

    ''' <summary>Sends the start of a command, without its ~.</summary>
    Public Sub Send_Unfinished(ByVal sText As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(sText)
        mClient.GetStream().Write(data, 0, data.Length)
    End Sub

    ''' <summary>Ends the connection; with bReset, by a reset rather than an orderly close.</summary>
    Public Sub Drop(ByVal bReset As Boolean)
        If bReset Then mClient.LingerState = New LingerOption(True, 0)
        mClient.Close()
    End Sub

    ''' <summary>The next reply without its ~; Nothing once the program has closed the connection.</summary>
    Public Function Reply() As String
        Dim buffer(65535) As Byte
        Do Until mReceived.Contains("~")
            Dim count As Integer = mClient.GetStream().Read(buffer, 0, buffer.Length)
            If count = 0 Then Return Nothing
            mReceived &= Encoding.UTF8.GetString(buffer, 0, count)
        Loop
        Dim sReply As String = mReceived.Substring(0, mReceived.IndexOf("~"c))
        mReceived = mReceived.Substring(sReply.Length + 1)
        Return sReply
    End Function

    Public Function Ask(ByVal sCommand As String) As String
        Send(sCommand)
        Return Reply()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Close()
    End Sub
End Class

''' <summary>The X display, through xdotool: each control is a window named by its text.</summary>
Public Module Screen

    Private Function Xdotool(ByVal sArguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", sArguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using run As Process = Process.Start(info)
            Dim sOutput As String = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return sOutput
        End Using
    End Function

    Private Function Pattern(ByVal sName As String) As String
        Return """^" & Text.RegularExpressions.Regex.Replace(sName, "[][.*+?(){}|^$\\]", "\$0") & "$"""
    End Function

    ''' <summary>Whether a window or control with this text is on screen.</summary>
    Public Function Shown(ByVal sName As String) As Boolean
        Return Xdotool("search --onlyvisible --name " & Pattern(sName)).Trim() <> ""
    End Function

    ''' <summary>Whether a window with this text exists, shown or hidden.</summary>
    Public Function Made(ByVal sName As String) As Boolean
        Return Xdotool("search --name " & Pattern(sName)).Trim() <> ""
    End Function

    Public Function Wait_For(ByVal sName As String, Optional ByVal seconds As Integer = 30) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until Shown(sName)
            If Now > until Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>Clicks the control with this text, the newest one where several show it.</summary>
    Public Sub Click(ByVal sName As String)
        Xunit.Assert.True(Wait_For(sName), sName & " is not on screen")
        Dim windows As String() = Xdotool("search --onlyvisible --name " & Pattern(sName)).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Xdotool("mousemove --window " & windows.Max(Function(w) CLng(w)) & " 4 4 click 1")
        Thread.Sleep(500)
    End Sub

    ''' <summary>Replaces the text of the box that shows this text.</summary>
    Public Sub Type_Into(ByVal sName As String, ByVal sText As String)
        Click(sName)
        Xdotool("key --delay 20 End " & String.Join(" ", Enumerable.Repeat("BackSpace", 40)))
        If sText <> "" Then Xdotool("type --delay 20 """ & sText & """")
    End Sub

End Module
