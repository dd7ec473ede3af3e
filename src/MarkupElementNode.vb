' Tree row for a graph element on a markup layer. The constructor derives both the label and the
' ImageKey from the element's exact runtime type by comparing full type names. Subclasses of the
' listed types therefore match no case.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports System.Windows.Forms
Imports ISH.WinForms

Public Class MarkupElementNode
    Inherits MarkupBaseNode

#Region "Private Member"
    Private m_LayerUid As Guid
    Private m_Base As ISHGBase
#End Region

#Region "Eigenschaften"
    Public ReadOnly Property LayerUid As Guid
        Get
            Return m_LayerUid
        End Get
    End Property

    Public ReadOnly Property [Base] As ISHGBase
        Get
            Return m_Base
        End Get
    End Property

    Public ReadOnly Property DWGName As String
        Get
            Return m_Row("DWG_Name".ToUpper).ToString
        End Get
    End Property

    Public ReadOnly Property DWFName As String
        Get
            Return m_Row("DWF_Name".ToUpper).ToString
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New(ByVal layerUid As Guid, ByVal base As ISHGBase, ByVal row As DataRow, ByVal contextMenu As ContextMenuStrip)

        MyBase.New(row)

        m_LayerUid = layerUid
        m_Base = base
        Me.ContextMenuStrip = contextMenu
        ' Example: an ISHGText whose Text is "A1" is labelled "Text (A1)".
        Text = GetDisplayNameFromType([base])

        ' Circles and icons reuse the "poly" image. An unlisted type leaves ImageKey unset, so
        ' SelectedImageKey is unset too.
        Select Case base.GetType.ToString
            Case GetType(ISHGPolyLine).ToString
                ImageKey = "poly"
            Case GetType(ISHGText).ToString
                ImageKey = "text"
            Case GetType(ISHGCircle).ToString
                ImageKey = "poly"
            Case GetType(ISHGIcon).ToString
                ImageKey = "poly"
        End Select
        SelectedImageKey = ImageKey

    End Sub

    ''' <summary>
    ''' Fills only the marker and label columns. It needs an ImageList, so call it once the node is
    ''' in a grid.
    ''' </summary>
    Public Sub SetValue()

        Cells(0).Value = New Drawing.Bitmap(10, 10)
        Cells(1).Value = Me.Text
        Me.ImageIndex = Me.ImageList.Images.IndexOfKey(Me.ImageKey)

    End Sub

    Private Function GetDisplayNameFromType(ByVal element As ISHGBase) As String

        Select Case element.GetType.ToString
            Case GetType(ISHGPolyLine).ToString
                Return "Fläche"
            Case GetType(ISHGText).ToString
                Return "Text (" & DirectCast(element, ISHGText).Text & ")"
            Case GetType(ISHGCircle).ToString
                Return "Kreis"
            Case GetType(ISHGIcon).ToString
                Return "Symbol"
            ' The fallback label shows the full type name, so unknown elements still appear.
            Case Else
                Return "unbekannt (" & element.GetType.ToString & ")"
        End Select

    End Function
#End Region

End Class
