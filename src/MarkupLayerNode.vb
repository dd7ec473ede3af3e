' Tree row for one markup layer, built from a database row and a context menu. Properties map to
' upper-cased keys in m_Row, so setters update only this node's copy. The constructor builds a
' summary label from the drawing names and state. SetValue shows the layer name in the grid and
' clears the detail columns.
Imports System.Windows.Forms
Imports ISH.WinForms
Imports System.Data
Imports System.IO
Imports Markup.Core.DBLayer
Imports System.Collections

Public Class MarkupLayerNode
    Inherits MarkupBaseNode

#Region "Eigenschaften"
    Public Property Uid As Guid
        Get
            Return m_Row("UID".ToUpper)
        End Get
        Set(value As Guid)
            m_Row.Item("UID".ToUpper) = value
        End Set
    End Property
    Public Property HeaderUid As Guid
        Get
            Return m_Row("HEADER_UID".ToUpper)
        End Get
        Set(value As Guid)
            m_Row.Item("HEADER_UID".ToUpper) = value
        End Set
    End Property
    ''' <summary>
    ''' ToString turns a DBNull value into an empty string, which the constructor treats as having
    ''' no DWG.
    ''' </summary>
    Public Property DwgName As String
        Get
            Return m_Row("DWG_NAME".ToUpper).ToString
        End Get
        Set(value As String)
            m_Row.Item("DWG_NAME".ToUpper) = value
        End Set
    End Property
    Public Property DwfName As String
        Get
            Return m_Row("DWF_NAME".ToUpper)
        End Get
        Set(value As String)
            m_Row.Item("DWF_NAME".ToUpper) = value
        End Set
    End Property
    Public Property LayerName As String
        Get
            Return m_Row("LAYER_NAME".ToUpper)
        End Get
        Set(value As String)
            m_Row.Item("LAYER_NAME".ToUpper) = value
        End Set
    End Property
    Public Property State As String
        Get
            Return m_Row("STATE".ToUpper)
        End Get
        Set(ByVal value As String)
            m_Row.Item("STATE".ToUpper) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns only what was assigned through the setter, because the row constructor leaves DATA
    ''' out of m_Row.
    ''' </summary>
    Public Property Data As Byte()
        Get
            Return m_Row("DATA".ToUpper)
        End Get
        Set(ByVal value As Byte())
            m_Row.Item("DATA".ToUpper) = value
        End Set
    End Property
    ''' <summary>
    ''' Deserializes Data again on each access rather than caching the result.
    ''' </summary>
    Public ReadOnly Property DataElements As ArrayList
        Get
            Return DeserialzeLayerData(Me.Data)
        End Get
    End Property
    Public ReadOnly Property CRDat As DateTime
        Get
            Return m_Row("CRDAT".ToUpper)
        End Get
    End Property
    Public ReadOnly Property CRUid As Integer
        Get
            Return m_Row("CRUID".ToUpper)
        End Get
    End Property
    Public Property CHDat As DateTime
        Get
            Return m_Row("CHDAT".ToUpper)
        End Get
        Set(ByVal value As DateTime)
            m_Row.Item("CHDAT") = value
        End Set
    End Property
    Public Property CHUid As Integer
        Get
            Return m_Row("CHUID".ToUpper)
        End Get
        Set(ByVal value As Integer)
            m_Row.Item("CHUID") = value
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to the base property. The constructor assigns the menu through it.
    ''' </summary>
    Public Overrides Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip
        Get
            Return MyBase.ContextMenuStrip
        End Get
        Set(ByVal value As System.Windows.Forms.ContextMenuStrip)
            MyBase.ContextMenuStrip = value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New(ByVal row As DataRow, ByVal contextMenu As ContextMenuStrip)

        MyBase.New(row)

        Me.ContextMenuStrip = contextMenu

        ' Example: DWG "", DWF "plan.dwf" and state "open" give "Dwf: plan, Status: open". With
        ' DWG "a.dwg" the label becomes "Dwg: a, Dwf: plan, Status: open".
        Dim strText As String = If(Me.DwgName <> String.Empty, "Dwg: " & System.IO.Path.GetFileNameWithoutExtension(Me.DwgName) & ", ", "")
        strText &= "Dwf: " & System.IO.Path.GetFileNameWithoutExtension(Me.DwfName) & _
                                  ", Status: " & Me.State
        Text = strText

    End Sub

    ''' <summary>
    ''' Columns 2 to 8 are cleared. This class never sets ImageKey, so the image depends on what the
    ''' caller assigns.
    ''' </summary>
    Public Sub SetValue()

        Cells(0).Value = New Drawing.Bitmap(10, 10)
        Cells(1).Value = Me.LayerName

        Cells(2).Value = ""
        Cells(3).Value = ""
        Cells(4).Value = ""
        Cells(5).Value = ""
        Cells(6).Value = ""
        Cells(7).Value = ""
        Cells(8).Value = ""

        Me.ImageIndex = Me.ImageList.Images.IndexOfKey(Me.ImageKey)

    End Sub
#End Region

End Class
