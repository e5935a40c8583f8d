' Stand-in for the host's work-book elements of ISH.Wpf.Controls.WorkBook (the Isc* header,
' field, link and label elements) and the host's view parts of ISH.Wpf.Controls: plain WPF
' controls that the project's styles target.
Namespace ISH.Wpf.Controls.WorkBook

    Public Class IscWBIcon
        Inherits ContentControl
    End Class

    Public Class IscWBElementHeader
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldString
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldDate
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldBoolean
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldNumeric
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldCombo
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldEditCombo
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldHIDCombo
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBFieldHIDList
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBLink
        Inherits HeaderedContentControl
    End Class

    Public Class IscWBLabel
        Inherits HeaderedContentControl
    End Class

End Namespace

Namespace ISH.Wpf.Controls

    Public Class ViewPartContentPortal
        Inherits ContentControl
    End Class

    Public Class ISHPropertyViewPart
        Inherits ContentControl
    End Class

    Public Class ViewPartWorkBook
        Inherits ContentControl
    End Class

End Namespace
