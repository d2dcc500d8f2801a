Imports System.Runtime.InteropServices

Namespace Nexus
''' <summary>
''' user32 calls that read and set a ListView's vertical scroll position.
''' </summary>
Friend NotInheritable Class NativeMethods
    ''' <summary>
    ''' Sequential layout keeps the fields in declared order to match the native SCROLLINFO, and
    ''' cbSize must hold the struct's byte size before GetScrollInfo reads fMask.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SCROLLINFO
        Public cbSize As UInteger
        Public fMask As UInteger
        Public nMin As Integer
        Public nMax As Integer
        Public nPage As UInteger
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure

    <DllImport("user32.dll")>
    Public Shared Function GetScrollInfo(hwnd As IntPtr, fnBar As Integer, ByRef lpsi As SCROLLINFO) As Boolean
    End Function

    ''' <summary>
    ''' With IntPtr for both parameters and the result, one declaration serves any window message.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As UInteger, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
End Class
End Namespace
