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
