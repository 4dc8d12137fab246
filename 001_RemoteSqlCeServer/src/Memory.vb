Imports System.Runtime.InteropServices
''' <summary>
''' Groups native local-heap helpers, notify-icon creation and removal, an exception type for native
''' failures, and a message window that restores the main form when tray messages arrive.
''' </summary>
Public Class Memory
    Private Const SW_MINIMIZE As Int32 = 6
    Private Const SW_NORMAL As Int32 = 1
    Declare Function FindWindow Lib "CoreDll" Alias "FindWindow" (ByVal className As String, _
                                                                  ByVal WindowsName As String) As IntPtr

    Declare Function ShowWindow Lib "CoreDll" Alias "ShowWindow" (ByVal hwnd As IntPtr, _
                                                                  ByVal nCmdShow As Int32) As Boolean
    ''' <summary>
    ''' Private, but still callable from hwMessageWindow because nested classes can reach their
    ''' container's private members.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "CoreDll" Alias "SetForegroundWindow" (ByVal hwnd As IntPtr) As Boolean
#Region "Winapi Declarations"

    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function LoadIcon(ByVal hHnd As IntPtr, ByVal sIcon As String) As IntPtr

    End Function
    <DllImport("coredll.dll", SetLastError:=True)> _
   Public Shared Function GetModuleHandle(ByVal sMod As String) As IntPtr
    End Function
    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function ExtractIconEx(ByVal fPath As String, ByVal iConIndex As Integer, ByVal iConLarge As Integer, ByRef iConSmall As IntPtr, ByVal iIcons As Integer) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
        Private Shared Function LocalReAlloc(ByVal hMem As IntPtr, ByVal uBytes As Integer, ByVal fuFlags As Integer) As IntPtr


    End Function 'LocalReAlloc
    <DllImport("coredll.dll", SetLastError:=True)> _
           Private Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    End Function
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function
    Private Const LMEM_FIXED As Integer = &H0
    Private Const LMEM_MOVEABLE As Integer = &H2
    Private Const LMEM_ZEROINIT As Integer = &H40
    ''' <summary>
    ''' LPTR combines a fixed block with zero-filling, so every AllocHLocal buffer starts as all
    ''' zero bytes.
    ''' </summary>
    Private Const LPTR As Integer = (LMEM_FIXED + LMEM_ZEROINIT)
    Private Declare Function RegisterWindowMessage Lib "coredll" Alias "RegisterWindowMessage" (ByVal lpMessage As String) As Integer
    Private Declare Function DestroyIcon Lib "coredll" Alias "DestroyIcon" (ByVal hIcon As IntPtr) As IntPtr
    Private Declare Function Shell_NotifyIcon Lib "coredll" Alias "Shell_NotifyIcon" (ByVal dwMessage As Memory.TrayConstants, ByVal lpData As IntPtr) As Boolean

#End Region

#Region "Constants & Data Structures"

    Private Enum TrayConstants
        NIM_ADD = &H0
        NIM_DELETE = &H2

        NIF_ICON = &H2
        NIF_MESSAGE = &H1
        NIF_TIP = &H4
        NIF_ALL = NIF_ICON Or NIF_MESSAGE Or NIF_TIP
    End Enum 'TrayConstants

    ''' <summary>
    ''' Holds only the fixed header fields; the tooltip text is not a member but is written into
    ''' extra bytes allocated right after this structure.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Private Structure NOTIFYICONDATA
        Public cbSize As Integer
        Public hWnd As IntPtr
        Public uID As Integer
        Public uFlags As Integer
        Public uCallbackMessage As Integer
        Public hIcon As IntPtr
    End Structure 'NOTIFYICONDATA

#End Region

#Region "Winapi Wrapper Methods"

    Public Shared Function AllocHLocal(ByVal cb As Integer) As IntPtr
        Return LocalAlloc(LPTR, cb)
    End Function 'AllocHLocal

    ''' <summary>
    ''' Does nothing for a zero handle; LocalFree returns zero on success, so any other result
    ''' raises WinCeException with the last Win32 error code as its message.
    ''' </summary>
    Public Shared Sub FreeHLocal(ByVal hlocal As IntPtr)
        If (Not (hlocal.Equals(IntPtr.Zero))) Then
            If (Not (IntPtr.Zero.Equals(LocalFree(hlocal)))) Then
                Throw New WinCeException(CStr(Marshal.GetLastWin32Error()))
            End If

            hlocal = IntPtr.Zero
        End If
    End Sub 'FreeHLocal

    ''' <summary>
    ''' Reallocates as moveable, so the block may move; callers must switch to the returned pointer,
    ''' and a zero result becomes OutOfMemoryException.
    ''' </summary>
    Public Shared Function ReAllocHLocal(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        Dim ptr As IntPtr

        ptr = LocalReAlloc(pv, cb, LMEM_MOVEABLE)

        If (ptr.Equals(IntPtr.Zero)) Then
            Throw New OutOfMemoryException()
        End If

        Return ptr
    End Function 'ReAllocHLocal

    ''' <summary>
    ''' Returns zero for a null string; otherwise the caller owns the returned block and releases it
    ''' with FreeHLocal.
    ''' </summary>
    Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr
        If (s Is Nothing) Then
            Return IntPtr.Zero
        End If

        Dim hlocal As IntPtr
        Dim count As Integer
        Dim sLen As Integer

        sLen = s.Length

        ' allocate a unicode string that can fit the existing string.
        ' Each character is 2 bytes in Unicode. Also add 1 more character
        ' for the null terminating character.
        count = (2 * (1 + sLen))

        ' memory used by CE is typically limited - allocate from local heap
        hlocal = AllocHLocal(count)

        If (hlocal.Equals(IntPtr.Zero)) Then
            Throw New OutOfMemoryException()
        End If

        ' Only the characters are copied; the last two bytes stay zero from the zero-initialized
        ' allocation and act as the terminator, so "OK" gets 6 bytes with 4 written.
        Marshal.Copy(s.ToCharArray(), 0, hlocal, s.Length)
        Return hlocal
    End Function 'StringToHLocalUni

#End Region

    Public Shared messageWindow As hwMessageWindow

#Region "Exception Handler"

    ''' <summary>
    ''' Maps interop exceptions to WinCeException with a method-specific message and rethrows an
    ''' existing WinCeException unchanged; when ExceptionsEnabled is False it returns without
    ''' throwing, so the caller's error is swallowed.
    ''' </summary>
    Public Shared Sub HandleCeError(ByVal ex As Exception, ByVal method As String, ByVal ExceptionsEnabled As Boolean)
        If (Not (ExceptionsEnabled)) Then
            Return
        End If

        If (TypeOf (ex) Is System.NotSupportedException) Then
            Throw New WinCeException(("Bad arguments or incorrect declaration in " + method), 0, ex)
        ElseIf (TypeOf (ex) Is System.MissingMethodException) Then
            Throw New WinCeException(("Entry point not found in " + method), 0, ex)
        ElseIf (TypeOf (ex) Is WinCeException) Then
            Throw ex
        Else
            Throw New WinCeException(("Miscellaneous exception in " + method), 0, ex)
        End If
    End Sub 'HandleCeError

#End Region

    ''' <summary>
    ''' Adds a tray icon for window handle hWnd and returns the registered message ID used for its
    ''' callbacks; uID 1 lets DestroyNotifyIcon identify the same icon later.
    ''' </summary>
    Public Shared Function CreateNotifyIcon(ByVal hWnd As IntPtr, ByVal icon As IntPtr, _
                                            ByVal Tooltip As String) As Integer
        Dim tooltipIcon As NOTIFYICONDATA
        Dim cbTooltipIcon As Integer
        Dim pTooltipIcon As IntPtr
        Dim nMessageID As Integer
        Dim ToolTipChar() As Char

        ' The size is the structure plus room for 64 tooltip characters; with 4-byte handles and
        ' 2-byte characters that is 24 + 128 = 152 bytes, and cbSize reports this full size to the
        ' shell.
        cbTooltipIcon = Marshal.SizeOf(tooltipIcon) + (64 * Marshal.SystemDefaultCharSize)

        Try

            nMessageID = RegisterWindowMessage("NotifyIconMsg")

            tooltipIcon = New NOTIFYICONDATA
            tooltipIcon.cbSize = cbTooltipIcon
            tooltipIcon.hIcon = icon
            tooltipIcon.hWnd = hWnd
            tooltipIcon.uCallbackMessage = nMessageID
            tooltipIcon.uID = 1
            tooltipIcon.uFlags = TrayConstants.NIF_ALL

            pTooltipIcon = AllocHLocal(cbTooltipIcon)
            Marshal.StructureToPtr(tooltipIcon, pTooltipIcon, False)


            'tool tip
            ToolTipChar = Tooltip.ToCharArray
            ' The tooltip characters go immediately after the structure's fields, inside the
            ' reserved area; at most 63 go, so the zero-filled buffer leaves the text terminated.
            Dim ToolTipPointer As New IntPtr(pTooltipIcon.ToInt32 + Marshal.SizeOf(tooltipIcon))
            Marshal.Copy(ToolTipChar, 0, ToolTipPointer, Math.Min(ToolTipChar.Length, 63))

            If (Not (Shell_NotifyIcon(TrayConstants.NIM_ADD, pTooltipIcon))) Then
                Dim lastError As Integer = Marshal.GetLastWin32Error()
                Throw New WinCeException("Could not set the notify icon ", lastError)
            End If

            Return nMessageID


        Catch ex As Exception
            ' Because exceptions are disabled here, a failure is swallowed and the function ends
            ' without a Return, giving the Integer default of 0 instead of a message ID.
            HandleCeError(ex, "CreateNotifyIcon", False)
        Finally
            ' Runs on success and failure alike, so the native buffer never outlives this call.
            FreeHLocal(pTooltipIcon)
        End Try
    End Function

    ''' <summary>
    ''' Removes the tray icon added for window hWnd with uID 1, then destroys the icon handle even if
    ''' removal failed, so the caller must not use icon afterwards.
    ''' </summary>
    Public Shared Sub DestroyNotifyIcon(ByVal hWnd As IntPtr, ByVal icon As IntPtr)
        Dim tooltipIcon As NOTIFYICONDATA
        Dim cbTooltipIcon As Integer
        Dim pTooltipIcon As IntPtr

        tooltipIcon = New NOTIFYICONDATA

        ' Uses the same size and uID as CreateNotifyIcon so the removal matches the icon added
        ' earlier.
        cbTooltipIcon = Marshal.SizeOf(tooltipIcon) + (64 * Marshal.SystemDefaultCharSize)

        tooltipIcon.cbSize = cbTooltipIcon
        tooltipIcon.hWnd = hWnd
        tooltipIcon.uID = 1

        Try
            pTooltipIcon = AllocHLocal(cbTooltipIcon)
            Marshal.StructureToPtr(tooltipIcon, pTooltipIcon, False)

            ' uFlags is not set, not necessary when using NIM_DELETE

            If (Not (Shell_NotifyIcon(TrayConstants.NIM_DELETE, pTooltipIcon))) Then
                Dim lastError As Integer = Marshal.GetLastWin32Error()
                Throw New WinCeException("Could not destroy icon ", lastError)
            End If
        Catch ex As Exception
            HandleCeError(ex, "DestroyNotifyIcon", False)
        Finally
            FreeHLocal(pTooltipIcon)
            DestroyIcon(icon)
        End Try

    End Sub


    ''' <summary>
    ''' Carries an optional native error code in APIErrorNumber alongside the message; it stays 0
    ''' when a constructor without apiError is used.
    ''' </summary>
    Public Class WinCeException

        Inherits ApplicationException

        Public APIErrorNumber As Integer = 0

        Public Sub New()
            MyBase.New()
        End Sub 'New
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub 'New
        Public Sub New(ByVal message As String, ByVal apiError As Integer)
            MyBase.New(message)
            APIErrorNumber = apiError
        End Sub 'New
        Public Sub New(ByVal message As String, ByVal apiError As Integer, ByVal innerexception As Exception)
            MyBase.New(message, innerexception)
            APIErrorNumber = apiError
        End Sub 'New

    End Class

#Region "Windows Message Handler"
    ''' <summary>
    ''' Hidden message window that receives notifications for the main form passed to its
    ''' constructor and brings that form back to the front.
    ''' </summary>
    Public Class hwMessageWindow
        Inherits Microsoft.WindowsCE.Forms.MessageWindow

        Public Const WM_HOTKEY As Integer = 786
        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_NOTIFY_TRAY As Integer = &H400 + 2001

        Dim mainForm As System.Windows.Forms.Form
        Public Sub New(ByVal mainForm As System.Windows.Forms.Form)
            Me.mainForm = mainForm

        End Sub
        Protected Overrides Sub WndProc(ByRef msg As Microsoft.WindowsCE.Forms.Message)

            Select Case msg.Msg


                ' Any listed message makes the form visible, raises it within the application and
                ' then asks the system to give its window the foreground; all other messages go to
                ' the base handler.
                Case WM_LBUTTONDOWN, WM_NOTIFY_TRAY, &HC004, &HC008

                    mainForm.Visible = True
                    mainForm.BringToFront()
                    mainForm.Show()
                    Dim IDHandle As IntPtr
                    ' The native handle is found by the form's current caption, so this depends on
                    ' Text matching the window title at this moment.
                    IDHandle = FindWindow(Nothing, mainForm.Text)
                    Dim isFocused As Boolean = Memory.SetForegroundWindow(IDHandle)
                    mainForm.Refresh()

                Case Else
                    MyBase.WndProc(msg)
            End Select

        End Sub
    End Class
#End Region

End Class ' Memory
