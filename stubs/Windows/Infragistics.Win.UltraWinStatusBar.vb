' Stand-in for Infragistics.Win.UltraWinStatusBar (UltraStatusBar, UltraStatusPanel), a
' third-party package that can't be had here. A Windows Forms status strip with one item per
' panel: a label, a button, or a label drawn as a progress bar.

Namespace Infragistics.Win.UltraWinStatusBar

    ''' <summary>
    ''' Kinds of panel, numbered as the program's designer file writes them.
    ''' </summary>
    Public Enum PanelStyle
        Text = 0
        Button = 2
        ControlContainer = 4
        Progress = 9
    End Enum

    Public Enum PanelSizingMode
        ''' <summary>The panel keeps its Width.</summary>
        Fixed
        ''' <summary>The panel fits its text and image.</summary>
        Automatic
        ''' <summary>The panel fills the room the others leave.</summary>
        Spring
    End Enum

    ''' <summary>
    ''' A status bar docked at the bottom of its form, showing its Panels from left to right.
    ''' </summary>
    Public Class UltraStatusBar
        Inherits StatusStrip
        Implements ISupportInitialize

        Public Sub New()
            Me.Panels = New UltraStatusPanelsCollection(Me)
            Me.ShowItemToolTips = True
            ' The form's usual text size, not the larger font Mono gives tool strips.
            Me.Font = Control.DefaultFont
        End Sub

        Public ReadOnly Property Panels As UltraStatusPanelsCollection

        ''' <summary>
        ''' Raised when a panel of Style Button is clicked; e.Panel is that panel.
        ''' </summary>
        Public Event ButtonClick(sender As Object, e As PanelEventArgs)

        Friend Sub OnButtonClick(panel As UltraStatusPanel)
            RaiseEvent ButtonClick(Me, New PanelEventArgs(panel))
        End Sub

        ' Panels are shown as they are added, so initialization needs no extra step.
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

    ''' <summary>
    ''' The panels of a status bar, found by Key (Panels("status")).
    ''' </summary>
    Public Class UltraStatusPanelsCollection
        Inherits ObjectModel.KeyedCollection(Of String, UltraStatusPanel)

        Private ReadOnly m_StatusBar As UltraStatusBar

        Friend Sub New(statusBar As UltraStatusBar)
            m_StatusBar = statusBar
        End Sub

        Public Sub AddRange(panels As UltraStatusPanel())
            For Each panel In panels
                Me.Add(panel)
            Next
        End Sub

        Protected Overrides Function GetKeyForItem(item As UltraStatusPanel) As String
            Return item.Key
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As UltraStatusPanel)
            MyBase.InsertItem(index, item)
            m_StatusBar.Items.Insert(index, item.CreateItem(m_StatusBar))
            ' Mono sizes a status strip as if its items were stacked until it is laid out again.
            m_StatusBar.PerformLayout()
        End Sub

    End Class

    ''' <summary>
    ''' One panel of a status bar. Its settings show as soon as they change.
    ''' </summary>
    Public Class UltraStatusPanel

        Private m_Item As ToolStripItem
        Private m_Text As String = ""
        Private m_Visible As Boolean = True
        Private m_Width As Integer = 100

        Public Sub New()
            Me.ProgressBarInfo = New UltraStatusPanelProgressBarInfo(Me)
        End Sub

        Public Property Key As String
        Public Property Style As PanelStyle
        Public Property SizingMode As PanelSizingMode
        Public Property Padding As Size
        Public Property Appearance As Appearance
        Public Property ToolTipText As String
        Public Property AccessibleName As String
        Public Property AccessibleDescription As String
        Public Property WrapText As DefaultableBoolean

        ''' <summary>
        ''' The value, range and label of a panel of Style Progress.
        ''' </summary>
        Public ReadOnly Property ProgressBarInfo As UltraStatusPanelProgressBarInfo

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                Me.ShowSettings()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                m_Visible = value
                Me.ShowSettings()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
                Me.ShowSettings()
            End Set
        End Property

        ''' <summary>
        ''' Makes the item that shows this panel on the status bar.
        ''' </summary>
        Friend Function CreateItem(statusBar As UltraStatusBar) As ToolStripItem
            If Me.Style = PanelStyle.Button Then
                m_Item = New ToolStripButton()
                AddHandler m_Item.Click, Sub() statusBar.OnButtonClick(Me)
            Else
                Dim label As New ToolStripStatusLabel() With {.Spring = (Me.SizingMode = PanelSizingMode.Spring)}
                If Me.Style = PanelStyle.Progress Then AddHandler label.Paint, AddressOf Me.PaintProgress
                m_Item = label
            End If
            m_Item.Name = Me.Key
            m_Item.ToolTipText = Me.ToolTipText
            m_Item.AccessibleName = Me.AccessibleName
            m_Item.AccessibleDescription = Me.AccessibleDescription
            m_Item.Padding = New Padding(Me.Padding.Width, Me.Padding.Height, Me.Padding.Width, Me.Padding.Height)
            If Me.Appearance IsNot Nothing Then
                m_Item.Image = TryCast(Me.Appearance.Image, Image)
                If Not Me.Appearance.ForeColor.IsEmpty Then m_Item.ForeColor = Me.Appearance.ForeColor
                If Not Me.Appearance.BackColor.IsEmpty AndAlso Me.Appearance.BackColorAlpha <> Alpha.Transparent Then
                    m_Item.BackColor = Me.Appearance.BackColor
                End If
            End If
            Me.ShowSettings()
            Return m_Item
        End Function

        ''' <summary>
        ''' Shows the text, visibility and width on the item (once the panel is on a status bar).
        ''' </summary>
        Friend Sub ShowSettings()
            If m_Item Is Nothing Then Return
            m_Item.Text = If(Me.Style = PanelStyle.Progress, Me.ProgressBarInfo.FormatLabel(), m_Text)
            Dim shownChanged As Boolean = m_Item.Available <> m_Visible
            m_Item.Available = m_Visible
            m_Item.AutoSize = Me.SizingMode <> PanelSizingMode.Fixed
            If Not m_Item.AutoSize Then m_Item.Width = m_Width
            ' Mono's status strip places an item that is shown or hidden only when laid out again.
            If shownChanged Then m_Item.Owner?.PerformLayout()
            m_Item.Invalidate()
        End Sub

        ''' <summary>
        ''' Draws the done part of the progress over the label, and a frame round it.
        ''' </summary>
        Private Sub PaintProgress(sender As Object, e As PaintEventArgs)
            Dim bounds As New Rectangle(1, 2, m_Item.Width - 3, m_Item.Height - 5)
            Dim done As Integer = CInt(bounds.Width * Me.ProgressBarInfo.Fraction)
            Using brush As New SolidBrush(Color.FromArgb(96, Color.LimeGreen))
                e.Graphics.FillRectangle(brush, bounds.X, bounds.Y, done, bounds.Height)
            End Using
            e.Graphics.DrawRectangle(SystemPens.ControlDark, bounds)
        End Sub

    End Class

    ''' <summary>
    ''' Value and Maximum of a progress panel (counting from 0), and the Label pattern its text is
    ''' made from: [Formatted] is the percentage done, [Value] the value, [Range] the Maximum.
    ''' </summary>
    Public Class UltraStatusPanelProgressBarInfo

        Private ReadOnly m_Panel As UltraStatusPanel
        Private m_Label As String = "[Formatted]"
        Private m_Value As Integer
        Private m_Maximum As Integer = 100

        Friend Sub New(panel As UltraStatusPanel)
            m_Panel = panel
        End Sub

        Public Property Style As UltraWinProgressBar.ProgressBarStyle

        Public Property Label As String
            Get
                Return m_Label
            End Get
            Set(value As String)
                m_Label = value
                m_Panel.ShowSettings()
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return m_Value
            End Get
            Set(value As Integer)
                m_Value = value
                m_Panel.ShowSettings()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return m_Maximum
            End Get
            Set(value As Integer)
                m_Maximum = value
                m_Panel.ShowSettings()
            End Set
        End Property

        ''' <summary>
        ''' The part done, from 0 to 1 (0 when the range is empty).
        ''' </summary>
        Friend ReadOnly Property Fraction As Double
            Get
                If m_Maximum <= 0 Then Return 0
                Return Math.Min(1, Math.Max(0, m_Value / m_Maximum))
            End Get
        End Property

        Friend Function FormatLabel() As String
            Return If(m_Label, "").Replace("[Formatted]", Me.Fraction.ToString("0%")) _
                                  .Replace("[Value]", m_Value.ToString()) _
                                  .Replace("[Range]", m_Maximum.ToString())
        End Function

    End Class

    ''' <summary>
    ''' Names the panel an event is about.
    ''' </summary>
    Public Class PanelEventArgs
        Inherits EventArgs

        Public Sub New(panel As UltraStatusPanel)
            Me.Panel = panel
        End Sub

        Public ReadOnly Property Panel As UltraStatusPanel

    End Class

End Namespace
