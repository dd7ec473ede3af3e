' Base row for the markup tree grid. Subclasses keep display text, image keys and tooltip here,
' and read database values from m_Row, which the DataRow constructor fills.
Imports System.Windows.Forms
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.WinForms
Imports System.Data

Public Class MarkupBaseNode
    Inherits TreeGridNode

#Region "Eigenschaften"
    Public Property Text As String
    Public Property ImageKey As String
    Public Property SelectedImageKey As String
    Public Property ToolTipText As String
#End Region

#Region "Private Member"
    Protected m_Row As New Dictionary(Of String, Object)
#End Region

#Region "Constructors"
    Public Sub New(ByVal Text As String)

        MyBase.New()
        Me.Text = Text

    End Sub
    Public Sub New(ByVal row As DataRow)

        MyBase.New()
        For Each column As DataColumn In row.Table.Columns

            ' DATA is skipped. Keys are upper-cased, so two columns that differ only in letter
            ' case make Add throw.
            If column.ColumnName.ToUpper <> "DATA" Then
                m_Row.Add(column.ColumnName.ToUpper, row.Item(column))
            End If
        Next

    End Sub
#End Region

End Class
