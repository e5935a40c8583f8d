' Stand-in for the Extended WPF Toolkit (WPFToolkit.Extended, Microsoft.Windows.Controls): the
' toolkit that Xceed's WPF toolkit grew from; its controls are the Xceed stand-in's.
Namespace Microsoft.Windows.Controls

    Public Class SplitButton
        Inherits Xceed.Wpf.Toolkit.SplitButton
    End Class

    Public Class IntegerUpDown
        Inherits Xceed.Wpf.Toolkit.IntegerUpDown
    End Class

End Namespace
