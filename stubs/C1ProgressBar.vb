' Stand-in for the C1ProgressBar control that ProgressWindow.xaml and RebuildWindow.xaml use; its
' maker's package is not served by NuGet. It is a plain WPF ProgressBar under the XAML namespace
' that those windows name.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "Stubs")>

''' <summary>
''' A ProgressBar, so Minimum, Maximum, Value and LargeChange behave as WPF's own.
''' </summary>
Public Class C1ProgressBar
    Inherits System.Windows.Controls.ProgressBar
End Class
