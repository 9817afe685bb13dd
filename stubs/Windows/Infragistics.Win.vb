' Stand-in for Infragistics Windows Forms controls (Infragistics.Win: Appearance and its enums,
' Misc.UltraButton, UltraDropDownButton, UltraPopupControlContainer, FormattedLinkLabel,
' UltraWinProgressBar.ProgressBarStyle), a third-party package that can't be had here. Built on
' plain Windows Forms controls, with only what the program's designer files set.

Namespace Infragistics.Win

    ''' <summary>
    ''' How a control or a status panel looks. Image is an Image, or the key (String) or index
    ''' (Integer) of an image in the control's ImageList.
    ''' </summary>
    Public Class Appearance
        Public Property Image As Object
        Public Property ImageHAlign As HAlign
        Public Property ImageVAlign As VAlign
        Public Property TextHAlignAsString As String
        Public Property TextVAlignAsString As String
        Public Property ForeColor As Color
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property BackColorAlpha As Alpha
        Public Property BackGradientStyle As GradientStyle
    End Class

    Public Enum HAlign
        [Default]
        Left
        Center
        Right
    End Enum

    Public Enum VAlign
        [Default]
        Top
        Middle
        Bottom
    End Enum

    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum

    ''' <summary>
    ''' The designer writes the other styles by number; they all draw as a plain button here.
    ''' </summary>
    Public Enum UIElementButtonStyle
        [Default]
    End Enum

    Public Enum Alpha
        [Default]
        Opaque
        Transparent
    End Enum

    ''' <summary>
    ''' The designer writes the gradients by number; no gradient is drawn here.
    ''' </summary>
    Public Enum GradientStyle
        [Default]
    End Enum

End Namespace

Namespace Infragistics.Win.Misc

    ''' <summary>
    ''' A button showing its Appearance's image, taken from its ImageList when the image is given
    ''' as a key or an index.
    ''' </summary>
    Public Class UltraButton
        Inherits System.Windows.Forms.Button

        Private m_Appearance As Appearance

        Public Property Appearance As Appearance
            Get
                Return m_Appearance
            End Get
            Set(value As Appearance)
                m_Appearance = value
                Dim image As Object = If(value Is Nothing, Nothing, value.Image)
                If TypeOf image Is String Then
                    Me.ImageKey = CStr(image)
                ElseIf TypeOf image Is Integer Then
                    Me.ImageIndex = CInt(image)
                Else
                    Me.Image = TryCast(image, Image)
                End If
            End Set
        End Property

        Public Property ButtonStyle As UIElementButtonStyle
        Public Property UseOsThemes As DefaultableBoolean

    End Class

    ''' <summary>
    ''' A button with a drop-down arrow at its right: a click on its face raises Click, a click on
    ''' the arrow opens the PopupControl of its PopupItemProvider below it.
    ''' </summary>
    Public Class UltraDropDownButton
        Inherits UltraButton

        Private Const ArrowWidth As Integer = 18
        Private m_ArrowPressed As Boolean

        Public Property PopupItemProvider As UltraPopupControlContainer
        Public Property PopupItemKey As String
        Public Property UseHotTracking As DefaultableBoolean

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim x As Integer = Me.Width - ArrowWidth
            Dim y As Integer = Me.Height \ 2
            e.Graphics.DrawLine(SystemPens.ControlDark, x, 4, x, Me.Height - 5)
            e.Graphics.FillPolygon(If(Me.Enabled, Brushes.Black, SystemBrushes.GrayText),
                                   {New Point(x + 5, y - 2), New Point(x + 13, y - 2), New Point(x + 9, y + 2)})
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            ' The base raises Click from here; OnClick reads where the mouse was let go.
            m_ArrowPressed = e.X >= Me.Width - ArrowWidth
            Try
                MyBase.OnMouseUp(e)
            Finally
                m_ArrowPressed = False
            End Try
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            If m_ArrowPressed AndAlso Me.PopupItemProvider IsNot Nothing Then
                Me.PopupItemProvider.Show(Me)
            Else
                MyBase.OnClick(e)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Holds the control that a drop-down button opens.
    ''' </summary>
    Public Class UltraPopupControlContainer
        Inherits Component

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property PopupControl As Control

        ''' <summary>
        ''' Opens PopupControl under the owner. Only a menu (a ToolStripDropDown, as the program
        ''' gives) can be opened here.
        ''' </summary>
        Friend Sub Show(owner As Control)
            Dim menu As ToolStripDropDown = TryCast(Me.PopupControl, ToolStripDropDown)
            If menu IsNot Nothing Then menu.Show(owner, New Point(0, owner.Height))
        End Sub

    End Class

End Namespace

Namespace Infragistics.Win.UltraWinProgressBar

    ''' <summary>
    ''' The designer writes the styles by number; a progress panel draws one way here.
    ''' </summary>
    Public Enum ProgressBarStyle
        [Default]
    End Enum

End Namespace

Namespace Infragistics.Win.FormattedLinkLabel

    Public Enum TreatValueAs
        ''' <summary>Value is shown as it is.</summary>
        Text
        ''' <summary>Value is markup: each &lt;a href='...'&gt;text&lt;/a&gt; shows as a link; other tags show as written.</summary>
        FormattedText
    End Enum

    ''' <summary>
    ''' A label showing Value, whose links open through Process.Start.
    ''' </summary>
    Public Class UltraFormattedLinkLabel
        Inherits LinkLabel

        Private m_Value As Object
        Private m_TreatValueAs As TreatValueAs

        Public Property TreatValueAs As TreatValueAs
            Get
                Return m_TreatValueAs
            End Get
            Set(value As TreatValueAs)
                m_TreatValueAs = value
                Me.ShowValue()
            End Set
        End Property

        Public Property Value As Object
            Get
                Return m_Value
            End Get
            Set(value As Object)
                m_Value = value
                Me.ShowValue()
            End Set
        End Property

        Private Sub ShowValue()
            Dim source As String = If(m_Value Is Nothing, "", m_Value.ToString())
            Dim links As New List(Of LinkLabel.Link)
            If m_TreatValueAs = TreatValueAs.FormattedText Then
                Dim shown As New System.Text.StringBuilder()
                Dim last As Integer = 0
                For Each anchor As Match In Regex.Matches(source, "<a\s+href\s*=\s*(['""])(.*?)\1\s*>(.*?)</a>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    shown.Append(source, last, anchor.Index - last)
                    links.Add(New LinkLabel.Link(shown.Length, anchor.Groups(3).Length, anchor.Groups(2).Value))
                    shown.Append(anchor.Groups(3).Value)
                    last = anchor.Index + anchor.Length
                Next
                source = shown.Append(source, last, source.Length - last).ToString()
            End If
            Me.Text = source
            Me.Links.Clear()
            For Each link In links
                Me.Links.Add(link)
            Next
        End Sub

        Protected Overrides Sub OnLinkClicked(e As LinkLabelLinkClickedEventArgs)
            MyBase.OnLinkClicked(e)
            Try
                Process.Start(CStr(e.Link.LinkData))
            Catch ex As Win32Exception
                ' No program on this system opens such a link.
                Braretix.Shared.Runtime.ErrorManager.LogError(ex, "Unable to open the link.")
            End Try
        End Sub

    End Class

End Namespace
