' Wraps a few Windows entry points so the controls can hide a caret, test for a 32-bit process on
' 64-bit Windows and pause painting. SuspendDrawing and ResumeDrawing are meant as a pair on the
' same control, Suspend first, with changes made in between.
Imports System.Runtime.InteropServices

Namespace Fonctions
    ''' <summary>
    ''' Windows entry points used by the controls and Systeme.
    ''' </summary>
    Public Class API
        ''' <summary>
        ''' WM_SETREDRAW: a wParam of 0 turns the window's redrawing off, and a nonzero wParam turns
        ''' it back on.
        ''' </summary>
        Private Const WM_SETREDRAW As Integer = &HB

        Public Declare Function HideCaret Lib "user32.dll" (ByVal hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean

        Public Declare Function IsWow64Process Lib "kernel32.dll" (ByVal hProcess As IntPtr, <MarshalAs(UnmanagedType.Bool)> ByRef Wow64Process As Boolean) As <MarshalAs(UnmanagedType.Bool)> Boolean

        Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

        ''' <summary>
        ''' Stops the control from redrawing until ResumeDrawing.
        ''' </summary>
        Public Shared Sub SuspendDrawing(ByVal Controle As Control)
            ' Reading Handle creates the window first if it does not exist yet.
            SendMessage(Controle.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        End Sub

        Public Shared Sub ResumeDrawing(ByVal Controle As Control)
            SendMessage(Controle.Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
            ' Turning redrawing back on does not repaint by itself, so Refresh draws now whatever
            ' changed while it was off.
            Controle.Refresh()
        End Sub
    End Class
End Namespace
