' Stand-in for Braretix.Win.Controls (ListView, Label, Button, LayoutLogic), the maker's helper
' library, which can't be had here. Written from its callers in the program.

Namespace Braretix.Win.Controls

    ''' <summary>
    ''' A list view whose cells can be links (see AddTextLink); a click on one raises TextLinkClick.
    ''' </summary>
    Public Class ListView
        Inherits System.Windows.Forms.ListView

        ''' <summary>
        ''' The link columns of each item shown in this list.
        ''' </summary>
        Private ReadOnly m_Links As New Dictionary(Of ListViewItem, HashSet(Of Integer))

        Public Event TextLinkClick(sender As Object, e As TextLinkClickEventArgs)

        ''' <summary>
        ''' Shows the cell of the item at the column as a link (blue, underlined); the caller may
        ''' restyle it afterwards.
        ''' </summary>
        Public Sub AddTextLink(item As ListViewItem, column As Integer)
            ' Items no longer in this list (after Items.Clear) are forgotten.
            For Each stale In m_Links.Keys.Where(Function(i) i.ListView IsNot Me).ToList()
                m_Links.Remove(stale)
            Next
            If Not m_Links.ContainsKey(item) Then m_Links.Add(item, New HashSet(Of Integer))
            m_Links(item).Add(column)
            item.UseItemStyleForSubItems = False
            item.SubItems(column).ForeColor = Color.Blue
            item.SubItems(column).Font = New Font(Me.Font, FontStyle.Underline)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button <> MouseButtons.Left Then Return
            Dim hit As ListViewHitTestInfo = Me.HitTest(e.Location)
            If hit.Item Is Nothing OrElse hit.SubItem Is Nothing Then Return
            Dim column As Integer = hit.Item.SubItems.IndexOf(hit.SubItem)
            If m_Links.ContainsKey(hit.Item) AndAlso m_Links(hit.Item).Contains(column) Then
                RaiseEvent TextLinkClick(Me, New TextLinkClickEventArgs(hit.Item, column))
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The clicked link cell: its item and column.
    ''' </summary>
    Public Class TextLinkClickEventArgs
        Inherits EventArgs

        Public Sub New(item As ListViewItem, column As Integer)
            Me.Item = item
            Me.Column = column
        End Sub

        Public ReadOnly Property Item As ListViewItem
        Public ReadOnly Property Column As Integer

    End Class

    ''' <summary>
    ''' The maker's label; a plain Windows Forms label here.
    ''' </summary>
    Public Class Label
        Inherits System.Windows.Forms.Label
    End Class

    ''' <summary>
    ''' The maker's button; a plain Windows Forms button here.
    ''' </summary>
    Public Class Button
        Inherits System.Windows.Forms.Button
    End Class

    ''' <summary>
    ''' Holds a control's layout while it is filled with many children.
    ''' </summary>
    Public NotInheritable Class LayoutLogic

        Public Shared Sub SuspendLayout(control As Control)
            control.SuspendLayout()
        End Sub

        Public Shared Sub ResumeLayout(control As Control)
            control.ResumeLayout(True)
        End Sub

    End Class

End Namespace
