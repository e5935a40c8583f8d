' Stand-in for host members that only the cemetery module (004) calls: the trade ids of the drawing's
' graves, the host's theme colours, the extension point that a change names, and the layers looked up by name.
Imports System.Runtime.CompilerServices
Imports ISH.ISH2DEngine.ISHLayers

Namespace ISH

    ''' <summary>The trade (GewerkID) of a graphic object: graves (locations) and urn places (holders).</summary>
    Public Enum GewerkIDs As Integer
        Gewerk_Location = 500
        Gewerk_Holder = 502
    End Enum

End Namespace

Namespace ISH.ISH_Theming

    Public Class Theming
        Public Shared Property CurrentTheme As New Theming
        Public Property AccentColor As System.Drawing.Color = System.Drawing.SystemColors.Highlight
    End Class

End Namespace

Namespace ISH.PlugInLib

    Partial Public Class ExtensionPointChangedEventArgs

        ''' <summary>The extension point's key.</summary>
        Public ReadOnly Property Name As String
            Get
                Return Key
            End Get
        End Property

        ''' <summary>The object registered under the key (a menu, a context menu ...).</summary>
        Public ReadOnly Property ExtensionPoint As Object
            Get
                Return PlugInManager.Instance.ExtensionPoints(Key)
            End Get
        End Property

    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments

    Public Module LayerLookup

        ''' <summary>Whether a layer of that name is among the layers.</summary>
        <Extension>
        Public Function ContainsKey(layers As List(Of ISHLayer), name As String) As Boolean
            Return layers.Any(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Module

End Namespace
