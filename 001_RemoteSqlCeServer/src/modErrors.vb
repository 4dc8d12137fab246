Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
''' <summary>
''' Keeps a rolling trail of recent program steps and reports unexpected exceptions on a modal error
''' form, optionally soft-resetting the device once that form closes. The shared fields are set
''' before the form is created.
''' </summary>
Module modErrors


    Public strEmsg As String
    Public strException As String
    Public bErrScreenFull As Boolean
    Public arr_stack(19) As String
    ''' <summary>
    ''' The newest step lands at index 0 and older ones shift back one slot, so the entry at index
    ''' 19 is dropped; after "A" then "B", index 0 is "B" and index 1 is "A".
    ''' </summary>
    Public Sub Current_Position(ByVal strCurrent As String)
        Dim i As Integer
        For i = 18 To 0 Step -1
            arr_stack(i + 1) = arr_stack(i)
        Next
        arr_stack(0) = strCurrent
    End Sub


    Public Sub Error_In_Application(ByVal ex As Exception, _
                                    ByVal bReset As Boolean, _
                                    ByVal bFullScreen As Boolean)

        Dim objError As frmError
        bErrScreenFull = bFullScreen

        strException = ex.Message.ToString
        strEmsg = "An unexpected error has occurred in the program."
        strEmsg &= " Please report the following to Head Office..." & vbCrLf
        If bReset Then strEmsg &= "The device will be reset after you press OK"

        objError = New frmError
        objError.ShowDialog()
        objError.Dispose()
        ' The reset runs only after the modal dialog has returned and been disposed, so the
        ' message is seen first.
        If bReset Then
            Soft_Reset_Device()
        End If

    End Sub


    Declare Function KernelIoControl Lib "Coredll" (ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal buf() As Byte, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Integer
    Public Sub Soft_Reset_Device()
        'soft reset
        Dim parr(1) As Byte
        Dim bRet As Boolean
        bRet = CBool(KernelIoControl(&H101003C, IntPtr.Zero, 0, parr, 0, Nothing))
    End Sub


End Module
