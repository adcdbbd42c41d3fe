' Stand-in for the StedySoft Sense SDK's list controls, on plain WinForms: a scrolling list that
' stacks its items top-down, and the text box, check box and divider rows that the reply screen
' puts in it. The SIP calls are no-ops, as a desktop has no on-screen keyboard.
Namespace StedySoft.SenseSDK

    Public Enum ItemStatus
        Off
        [On]
    End Enum

    Public Class SIP
        Public Shared Sub Enable(ByVal handle As IntPtr)
        End Sub
    End Class

    ''' <summary>
    ''' A scrolling panel that stacks the items it is given top-down, as wide as itself less room for
    ''' its scroll bar.
    ''' </summary>
    Public Class SenseListControl
        Inherits FlowLayoutPanel

        Public Interface ISenseListItem
            ReadOnly Property ClientRectangle() As Rectangle
        End Interface

        Public Sub New()
            FlowDirection = FlowDirection.TopDown
            WrapContents = False
            AutoScroll = True
        End Sub

        Public Property IsSecondaryScrollType As Boolean
        Public Property MinimumMovement As Integer
        Public Property ShowScrollIndicator As Boolean
        Public Property ThreadSleep As Integer
        Public Property TopIndex As Integer
        Public Property Velocity As Single
        Public Property Springback As Single

        Private ReadOnly Property RowWidth() As Integer
            Get
                Return ClientSize.Width - SystemInformation.VerticalScrollBarWidth
            End Get
        End Property

        Public Sub AddItem(ByVal item As ISenseListItem)
            Dim row As Control = CType(item, Control)
            row.Margin = Padding.Empty
            row.Width = RowWidth
            Controls.Add(row)
        End Sub

        ''' <summary>The item of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As ISenseListItem
            Get
                Return TryCast(Controls(name), ISenseListItem)
            End Get
        End Property

        ''' <summary>The item holding the focus, or Nothing.</summary>
        Public ReadOnly Property FocusedItem() As ISenseListItem
            Get
                For Each row As Control In Controls
                    If row.ContainsFocus Then Return CType(row, ISenseListItem)
                Next
                Return Nothing
            End Get
        End Property

        Public Sub Clear()
            Controls.Clear()
        End Sub

        Public Sub BeginUpdate()
            SuspendLayout()
        End Sub

        Public Sub EndUpdate()
            ResumeLayout()
        End Sub

        ''' <summary>Moves the items down by offset pixels, up when it is negative.</summary>
        Public Sub ScrollList(ByVal offset As Integer)
            AutoScrollPosition = New Point(0, -AutoScrollPosition.Y - offset)
        End Sub

        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            For Each row As Control In Controls
                row.Width = RowWidth
            Next
            MyBase.OnLayout(levent)
        End Sub
    End Class

    ''' <summary>A row of a SenseListControl, found by its name.</summary>
    Public MustInherit Class SenseListItem
        Inherits UserControl
        Implements SenseListControl.ISenseListItem

        Protected Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>Where the row stands in the list.</summary>
        Private ReadOnly Property RowRectangle() As Rectangle Implements SenseListControl.ISenseListItem.ClientRectangle
            Get
                Return Bounds
            End Get
        End Property
    End Class

    ''' <summary>A row holding a text box; Text is the box's text.</summary>
    Public Class SensePanelTextboxItem
        Inherits SenseListItem

        Private ReadOnly box As New TextBox

        Public Sub New(ByVal name As String)
            MyBase.New(name)
            box.Dock = DockStyle.Fill
            Controls.Add(box)
        End Sub

        Public Property LabelWidth As Integer
        Public Property LabelText As String
        Public Property ShowSeparator As Boolean

        Public Overrides Property Text() As String
            Get
                Return box.Text
            End Get
            Set(ByVal value As String)
                box.Text = value
            End Set
        End Property

        Public Property Multiline() As Boolean
            Get
                Return box.Multiline
            End Get
            Set(ByVal value As Boolean)
                box.Multiline = value
            End Set
        End Property

        Public Property WordWrap() As Boolean
            Get
                Return box.WordWrap
            End Get
            Set(ByVal value As Boolean)
                box.WordWrap = value
            End Set
        End Property

        Public Property ScrollBars() As ScrollBars
            Get
                Return box.ScrollBars
            End Get
            Set(ByVal value As ScrollBars)
                box.ScrollBars = value
            End Set
        End Property
    End Class

    ''' <summary>A check box row; OnStatusChanged is raised when Status changes.</summary>
    Public Class SensePanelCheckboxItem
        Inherits SenseListItem

        Private currentStatus As ItemStatus

        Public Event OnStatusChanged As EventHandler

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Property ButtonAnimation As Boolean
        Public Property ProcessEntireButton As Boolean
        Public Property SecondaryText As String

        Public Property Status() As ItemStatus
            Get
                Return currentStatus
            End Get
            Set(ByVal value As ItemStatus)
                If value <> currentStatus Then
                    currentStatus = value
                    RaiseEvent OnStatusChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property
    End Class

    ''' <summary>A header row showing its text.</summary>
    Public Class SensePanelDividerItem
        Inherits SenseListItem

        Public Sub New(ByVal name As String, ByVal text As String)
            MyBase.New(name)
            Me.Text = text
            Height = 20
            BackColor = Color.DimGray
            ForeColor = Color.White
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor, TextFormatFlags.VerticalCenter)
            MyBase.OnPaint(e)
        End Sub
    End Class

End Namespace
