' Stands in for the Infragistics.Shared namespace, which SubMain imports but takes nothing from.
' A namespace exists only through a public type, so this one holds a single empty marker.
Namespace Infragistics.Shared

    Public NotInheritable Class NamespaceMarker
        Private Sub New()
        End Sub
    End Class

End Namespace
