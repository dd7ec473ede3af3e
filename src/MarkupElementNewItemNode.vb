' Tree row for an element added by a markup, labelled with the new graph object's block name and
' shown under the "newitem" image.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports System.Windows.Forms
Imports ISH.WinForms

Public Class MarkupElementNewItemNode
    Inherits MarkupBaseNode

#Region "Private Member"
    Private m_HeaderUid As Guid
    Private m_NewItem As MarkupNewItem
#End Region

#Region "Eigenschaften"
    Public ReadOnly Property HeaderUid As Guid
        Get
            Return m_HeaderUid
        End Get
    End Property

    Public ReadOnly Property ChangedData As MarkupNewItem
        Get
            Return m_NewItem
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
    Public Sub New(ByVal headerUid As Guid, ByVal newItem As MarkupNewItem, ByVal row As DataRow, ByVal contextMenu As ContextMenuStrip)

        MyBase.New(row)

        Me.m_HeaderUid = headerUid
        Me.m_NewItem = newItem
        Me.ContextMenuStrip = contextMenu

        ' This relies on m_NewItem being assigned above, since the label is read from the field
        ' rather than the parameter.
        Text = GetDisplayNameFromType(newItem)
        SelectedImageKey = ImageKey

    End Sub

    ''' <summary>
    ''' Only a non-null item sets ImageKey. For Nothing, the label becomes the type name and no
    ''' image key is set.
    ''' </summary>
    Private Function GetDisplayNameFromType(ByVal change As MarkupNewItem) As String

        If Not change Is Nothing Then

            ImageKey = "newitem"
            Return "Neues Element: " & Me.m_NewItem.GraphObject.BlockName
        Else

            Return "unbekannt (" & GetType(MarkupNewItem).ToString & ")"
        End If

    End Function

    Public Sub SetValue()

        Cells(0).Value = New Drawing.Bitmap(10, 10)
        Cells(1).Value = Me.Text
        ' The old and new value columns stay empty, as an addition has no previous state.
        ' ChangedData and its GraphObject must both be non-null here.
        Cells(3).Value = Me.ChangedData.GraphObject.BlockName
        Cells(4).Value = ""
        Cells(5).Value = ""
        Me.ImageIndex = Me.ImageList.Images.IndexOfKey(Me.ImageKey)

    End Sub
#End Region

End Class
