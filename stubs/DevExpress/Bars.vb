' Stand-in for DevExpress.XtraBars (not served by any registry): ribbon items drawn with a ToolStrip,
' the status bar with a StatusStrip. Only the members that Reports calls.
Namespace DevExpress.XtraBars

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public ReadOnly Item As BarItem
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
    End Class

    Public MustInherit Class BarItem
        Public ReadOnly Link As ToolStripItem
        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)

        Protected Sub New(link As ToolStripItem)
            Me.Link = link
            AddHandler link.Click, Sub() PerformClick()
        End Sub

        Public Property Caption As String
            Get
                Return Link.Text
            End Get
            Set(value As String)
                Link.Text = value
            End Set
        End Property

        Public Overridable Sub PerformClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem
        Public Sub New()
            MyBase.New(New ToolStripButton)
        End Sub
    End Class

    Public Class BarStaticItem
        Inherits BarItem
        Public Sub New()
            MyBase.New(New ToolStripStatusLabel)
        End Sub
    End Class

    Public Class BarSubItem
        Inherits BarItem
        Public Sub New()
            MyBase.New(New ToolStripDropDownButton)
        End Sub
        Public Sub AddItem(item As BarItem)
            CType(Link, ToolStripDropDownButton).DropDownItems.Add(item.Link)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Ribbon

    Public Class RibbonPageGroup
        Public Property Text As String
        Public ReadOnly ItemLinks As New List(Of BarItem)
    End Class

    Public Class RibbonPage
        Public Property Text As String
        Public ReadOnly Groups As New List(Of RibbonPageGroup)
    End Class

    ''' <summary>Shows each page's groups in one strip: the group's caption, then its items.</summary>
    Public Class RibbonControl
        Inherits ToolStrip
        Public ReadOnly Pages As New List(Of RibbonPage)

        Public Sub New()
            MyBase.New()
            LayoutStyle = ToolStripLayoutStyle.Flow
        End Sub

        ''' <summary>
        ''' The items are built once, when the control is created, and every page's groups are laid
        ''' out together in one strip. The DevExpress ribbon shows one page at a time under tabs and
        ''' reflects later changes to its pages.
        ''' </summary>
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            For Each page In Pages
                For Each group In page.Groups
                    If Items.Count > 0 Then Items.Add(New ToolStripSeparator)
                    Items.Add(New ToolStripLabel(group.Text) With {.ForeColor = SystemColors.GrayText})
                    For Each item In group.ItemLinks
                        Items.Add(item.Link)
                    Next
                Next
            Next
        End Sub
    End Class

    Public Class RibbonStatusBar
        Inherits StatusStrip
        Public Sub AddItem(item As BarItem)
            Items.Add(item.Link)
        End Sub
    End Class

End Namespace
