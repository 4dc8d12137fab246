Imports System.Runtime.InteropServices
Public Class frmError

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " StatusBar "
    <DllImport("aygshell", EntryPoint:="SHFullScreen")> _
      Public Shared Function SHFullScreen(ByVal hwndRequester As IntPtr, ByVal _
         dwState As Integer) As Boolean
    End Function
    <DllImport("CoreDll", EntryPoint:="FindWindow")> _
            Public Shared Function FindWindow(ByVal className As String, ByVal _
         WindowsName As String) As IntPtr
    End Function
    <DllImport("CoreDll", EntryPoint:="ShowWindow")> _
      Public Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow _
         As Integer) As Boolean
    End Function
    <DllImport("CoreDll", EntryPoint:="SetForegroundWindow")> _
      Private Shared Function SetForegroundWindow(ByVal hwnd As IntPtr) As Boolean
    End Function
#End Region
    ''' <summary>
    ''' Fills the form from strEmsg, strException and arr_stack, then raises the window and goes
    ''' full screen only when bErrScreenFull is set.
    ''' </summary>
    Private Sub frmError_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = strEmsg
        ' The angle brackets mark where the exception text starts and ends, so an empty exception
        ' still shows as "><".
        lstErrors.Items.Add(">" & strException & "<")
        Dim n As Integer
        For n = 0 To 19
            ' Len counts Nothing as zero, so unused slots are skipped; arr_stack needs indices 0
            ' to 19.
            If Len(arr_stack(n)) <> 0 Then
                lstErrors.Items.Add(arr_stack(n))
            End If
        Next
        lblVersion.Text = "Version: " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString _
        & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString _
        & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString
        lblApp.Text = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
        Me.BringToFront()
        Dim hWin As IntPtr
        Dim success As Boolean
        ' The window is found by its caption, so if no window matches, hWin is zero.
        hWin = FindWindow(Nothing, Me.Text)
        success = SetForegroundWindow(hWin)
        If bErrScreenFull Then FullScreen(hWin, True)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Passes &amp;H20 to SHFullScreen when Full is True and &amp;H10 otherwise, and returns its
    ''' result.
    ''' </summary>
    Public Function FullScreen(ByVal sHwnd As IntPtr, ByVal Full As Boolean) As Boolean
        If Full Then
            Return SHFullScreen(sHwnd, &H20)
        Else
            Return SHFullScreen(sHwnd, &H10)
        End If
    End Function
End Class
