Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

Partial Public Class frmError

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    <DllImport("aygshell", EntryPoint:="SHFullScreen")> _
    Public Shared Function SHFullScreen(ByVal hwndRequester As IntPtr, ByVal dwState As Integer) As Boolean
    End Function

    <DllImport("CoreDll", EntryPoint:="FindWindow")> _
    Public Shared Function FindWindow(ByVal className As String, ByVal WindowsName As String) As IntPtr
    End Function

    <DllImport("CoreDll", EntryPoint:="ShowWindow")> _
    Public Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    <DllImport("CoreDll", EntryPoint:="SetForegroundWindow")> _
    Private Shared Function SetForegroundWindow(ByVal hwnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Fills the dialog from values set elsewhere before it is shown, then raises it and optionally
    ''' goes full screen; it reads those values but never changes them.
    ''' </summary>
    Private Sub frmError_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim isOK As Boolean
        Dim FHwnd As IntPtr

        lblError.Text = strEmsg

        ' The exception text is wrapped in > and < so an empty message or stray spaces still show
        ' as a visible first entry in the list.
        lstErrors.Items.Add(">" & strException & "<")
        ' Reads exactly twenty slots, indexes 0 to 19, matching the "Last 20 routines" caption; a
        ' nonzero Len converts to True, so empty slots are skipped.
        For i = 0 To 19
            If Len(arr_stack(i)) Then
                lstErrors.Items.Add(arr_stack(i))
            End If
        Next

        lblVersion.Text = "Version: " & _
            System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString & _
            "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString & _
            "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString
        lblApp.Text = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase

        Me.BringToFront()

        ' The handle is looked up by window caption, so this depends on Me.Text matching the
        ' form's title at the moment Load runs.
        FHwnd = FindWindow(Nothing, Me.Text)
        isOK = SetForegroundWindow(FHwnd)
        If bErrScreenFull Then
            FullScreen(FHwnd, True)
        End If

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns whatever SHFullScreen returns; Full passes flag 32, anything else passes 16.
    ''' </summary>
    Public Function FullScreen(ByVal sHwnd As IntPtr, ByVal Full As Boolean) As Boolean
        If Full Then
            FullScreen = SHFullScreen(sHwnd, 32)
        Else
            FullScreen = SHFullScreen(sHwnd, 16)
        End If
    End Function

End Class
