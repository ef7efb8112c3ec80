' Nests a small holder for a ClienteSyncModel in the form, built only by copying another holder.
Imports System.ServiceProcess
Imports AlraTec.PoS.ClassLibrary
Imports Telerik.WinControls.UI
Imports Telerik.WinControls.Data
Imports SKIA.FuncionesComunes.v14

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "Constructor"

    Friend NotInheritable Class ds
        Public bsm As ClienteSyncModel

        Public Sub New(other As ds)
            ' A Nothing source leaves bsm at its default Nothing instead of failing.
            If other IsNot Nothing Then bsm = other.bsm
        End Sub
    End Class


#End Region

End Class
