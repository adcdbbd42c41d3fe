' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the device's on-screen keyboard. A desktop
' has a real keyboard, so the panel takes no room: it lies empty at the bottom of the working area.
Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Inherits Component

        Private isEnabled As Boolean

        Public Event EnabledChanged As EventHandler

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Enabled() As Boolean
            Get
                Return isEnabled
            End Get
            Set(ByVal value As Boolean)
                If value <> isEnabled Then
                    isEnabled = value
                    RaiseEvent EnabledChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public ReadOnly Property Bounds() As Rectangle
            Get
                Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
                Return New Rectangle(area.Left, area.Bottom, area.Width, 0)
            End Get
        End Property

        Public ReadOnly Property VisibleDesktop() As Rectangle
            Get
                Return Screen.PrimaryScreen.WorkingArea
            End Get
        End Property

    End Class

End Namespace
