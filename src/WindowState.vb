Imports System.Windows
Imports System.Windows.Interop

Namespace RebuildDB
''' <summary>
''' System menu values: SC_CLOSE is the close command, and the MF_ flags select an item by command
''' id and gray it out. Inside this namespace the name hides System.Windows.WindowState.
''' </summary>
<Flags()>
Enum WindowState As UInt32
    [SC_CLOSE] = 61536
    [MF_BYCOMMAND] = 0
    [MF_GRAYED] = 1
End Enum
End Namespace

Namespace RebuildDB
''' <summary>
''' Grays out Close in a window's system menu, which also disables the title bar's close button.
''' </summary>
Public Class WindowNotClose

    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function EnableMenuItem(ByVal hMenu As IntPtr, ByVal uIDEnableItem As WindowState, ByVal uEnable As WindowState) As Integer
    End Function

    ''' <summary>
    ''' Needs the window's handle, so it is called from Loaded.
    ''' </summary>
    Public Sub DisabledCloseButton(ByVal oWindow As Window)
        Dim hMenu As IntPtr = GetSystemMenu(New WindowInteropHelper(oWindow).Handle, False)
        Call EnableMenuItem(hMenu, WindowState.SC_CLOSE, WindowState.MF_BYCOMMAND Or WindowState.MF_GRAYED)
    End Sub

End Class
End Namespace
