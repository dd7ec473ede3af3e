' Stand-ins for the host library's themed controls: plain Windows Forms controls that keep the
' theme they are given. SplitButton opens its SplitMenuStrip on a click.
Imports ISH.ISH_Theming.Themes

Namespace ISH.ISH_Theming.Themes
    Public Class DefaultTheme
    End Class
End Namespace

Namespace ISH
    Public Class ISH_TreeView
        Inherits TreeView
        Public Property Theme As DefaultTheme
    End Class

    Public Class ISH_DataGridView
        Inherits DataGridView
        Public Property Theme As DefaultTheme
    End Class

    Public Class ISH_AlternatingRowsDefaultCellStyleDG
        Inherits DataGridViewCellStyle
        Public Property Theme As DefaultTheme
    End Class

    Public Class ISH_ColumnHeadersDefaultCellStyleDG
        Inherits DataGridViewCellStyle
        Public Property Theme As DefaultTheme
    End Class

    Public Class ISH_RowHeadersDefaultCellStyleDG
        Inherits DataGridViewCellStyle
        Public Property Theme As DefaultTheme
    End Class

    Public Class SplitButton
        Inherits Button

        Public Property SplitMenu As ContextMenu
        Public Property SplitMenuStrip As ContextMenuStrip

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            SplitMenuStrip?.Show(Me, New Point(0, Height))
        End Sub
    End Class
End Namespace
