' Stand-in for the VectorDraw Professional ActiveX control's wrapper (AxVDProLib5), not the real
' one: a control that holds a VDProLib5.vdDocument and raises DrawAfter each time the document is
' drawn, which is just after a drawing is opened and whenever the control paints. Nothing is drawn.
Imports System.ComponentModel

Namespace AxVDProLib5
    Public Class _DVdrawEvents_DrawAfterEvent
    End Class

    Public Class AxVDPro
        Inherits Control
        Implements ISupportInitialize
        Private WithEvents Document As New VDProLib5.vdDocument

        Public Event DrawAfter(ByVal sender As Object, ByVal e As _DVdrawEvents_DrawAfterEvent)

        Public Property OcxState As AxHost.State

        Public ReadOnly Property ActiveDocument As VDProLib5.vdDocument
            Get
                Return Document
            End Get
        End Property

        Private Sub Drawn() Handles Document.Drawn
            RaiseEvent DrawAfter(Me, New _DVdrawEvents_DrawAfterEvent)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Drawn()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit : End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit : End Sub
    End Class
End Namespace
