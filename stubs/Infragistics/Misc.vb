' Stands in for the Infragistics button and label (Infragistics.Win.Misc): a standard Button, and
' a Label that takes its font name and alignment from an Appearance.
Namespace Infragistics.Win.Misc

    Public Class UltraButton
        Inherits Button
    End Class

    Public Class UltraLabel
        Inherits Label

        Private mAppearance As Appearance

        Public Property Appearance() As Appearance
            Get
                Return mAppearance
            End Get
            Set(ByVal value As Appearance)
                mAppearance = value
                If value Is Nothing Then Return
                If Not String.IsNullOrEmpty(value.FontData.Name) Then Font = New Font(value.FontData.Name, Font.Size, Font.Style)
                If value.TextHAlign = HAlign.Center Then TextAlign = ContentAlignment.TopCenter
            End Set
        End Property
    End Class

End Namespace
