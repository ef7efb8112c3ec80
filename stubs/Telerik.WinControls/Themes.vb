' Stand-in for Telerik's TelerikMetroBlue theme component (Telerik.WinControls.Themes): forms hold it as
' a component; plain WinForms drawing is kept.
Namespace Themes

    Public Class TelerikMetroBlueTheme
        Inherits System.ComponentModel.Component
    End Class

End Namespace
