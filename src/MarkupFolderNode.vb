' Grouping row in the markup tree, optionally tagged with an image key.
Imports System.Windows.Forms
Imports ISH.WinForms
Imports System.IO

Public Class MarkupFolderNode
    Inherits MarkupBaseNode

#Region "Constructors"
    Public Sub New(ByVal text As String)

        MyBase.New(text)

    End Sub
    Public Sub New(ByVal text As String, ByVal imageKey As String)

        MyBase.New(text)

        Me.ImageKey = imageKey
        Me.SelectedImageKey = imageKey

    End Sub

    Public Sub SetValue()

        Cells(0).Value = New Drawing.Bitmap(10, 10)

        ' Drawing rows show the file name without its extension, so "plans\A.dwg" becomes "A". The
        ' full text is kept in column 11.
        If Me.ImageKey = "dwg" Or ImageKey = "dwf" Then

            Cells(1).Value = System.IO.Path.GetFileNameWithoutExtension(Me.Text)
            Cells(11).Value = Me.Text
        Else

            Cells(1).Value = Me.Text
        End If

        Me.ImageIndex = Me.ImageList.Images.IndexOfKey(Me.ImageKey)

    End Sub
#End Region

End Class
