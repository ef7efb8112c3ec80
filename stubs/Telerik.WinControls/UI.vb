' Stand-in for Telerik UI for WinForms (Telerik.WinControls.UI): the controls the WinApp places on its
' forms, as thin subclasses of the WinForms controls they resemble.
Imports System.Windows.Forms

Namespace UI

    Public Class RadForm
        Inherits Form
    End Class

    Public Class RadLabel
        Inherits Label
    End Class

    Public Class RadTextBox
        Inherits TextBox
    End Class

    Public Class RadMenuButtonItem
        Inherits ToolStripMenuItem
    End Class

    Public Class RadProgressBar
        Inherits ProgressBar

        ' The bar's first (main) value; WinForms' ProgressBar has one value only.
        Public Property Value1 As Integer
            Get
                Return Value
            End Get
            Set(v As Integer)
                Value = v
            End Set
        End Property
    End Class

End Namespace
