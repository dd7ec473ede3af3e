''' <summary>
''' Zero-height, text-less placeholder row that can sit under a tree node.
''' </summary>
Public Class MarkupDummyNode
    Inherits MarkupBaseNode

#Region "Constructors"
    Public Sub New()

        MyBase.New("")
        Me.ToolTipText = ""
        Me.Height = 0

    End Sub
#End Region

End Class
