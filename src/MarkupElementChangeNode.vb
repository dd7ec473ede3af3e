' Tree row describing one recorded edit to a drawing element within a markup header. The
' constructor copies the database row, then classifies the MarkupChange, which yields the label
' and also sets ImageKey. SetValue later reads that ImageKey to decide which detail columns to
' fill. So SetValue must run after construction, once the node belongs to a grid with an
' ImageList.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports System.Windows.Forms
Imports ISH.WinForms

Public Class MarkupElementChangeNode
    Inherits MarkupBaseNode

#Region "Private Member"
    Private m_HeaderUid As Guid
    Private m_Change As MarkupChange
#End Region

#Region "Eigenschaften"
    Public ReadOnly Property HeaderUid As Guid
        Get
            Return m_HeaderUid
        End Get
    End Property

    Public ReadOnly Property ChangedData As MarkupChange
        Get
            Return m_Change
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
    Public Sub New(ByVal headerUid As Guid, ByVal change As MarkupChange, ByVal row As DataRow, ByVal contextMenu As ContextMenuStrip)

        MyBase.New(row)

        Me.m_HeaderUid = headerUid
        Me.m_Change = change
        Me.ContextMenuStrip = contextMenu

        ' This must come before the next line, because the classification assigns ImageKey as a
        ' side effect.
        Text = GetDisplayNameFromType(change)
        SelectedImageKey = ImageKey

    End Sub

    ''' <summary>
    ''' The checks are ordered, so a change with both NewPosition set and IsDeleted true counts as a
    ''' move. An unmatched change leaves ImageKey unset, and SetValue then fills no detail cells.
    ''' </summary>
    Private Function GetDisplayNameFromType(ByVal change As MarkupChange) As String

        If Not change.NewPosition Is Nothing Then

            ImageKey = "move"
            Return "Verschoben"
        ElseIf change.IsDeleted = True Then

            ImageKey = "delete"
            Return "Löschen"
        ElseIf Not change.NewValue Is Nothing OrElse Not change.OldValue Is Nothing Then

            ImageKey = "text"
            Return "Werteänderung"
        ElseIf Not change.NewRotation = change.OldRotation Then

            ImageKey = "rotate"
            Return "Rotation"
        Else

            Return "unbekannt (" & change.GetType.ToString & ")"
        End If

    End Function

    Public Sub SetValue()

        Cells(0).Value = New Drawing.Bitmap(10, 10)
        Cells(1).Value = Me.Text

        ' The element label is the attribute tag, or the block name for group instances, or
        ' otherwise the runtime type name. It stays empty when there is no graph object.
        Dim name As String = ""
        If TypeOf (Me.ChangedData.GraphObject) Is ISHGAttribute Then

            Dim attrib As ISHGAttribute = DirectCast(Me.ChangedData.GraphObject, ISHGAttribute)

            name = attrib.AcadTag
        ElseIf TypeOf (Me.ChangedData.GraphObject) Is ISHGGroupInstance Then

            name = Me.ChangedData.GraphObject.BlockName
        ElseIf Not Me.ChangedData.GraphObject Is Nothing Then

            name = Me.ChangedData.GraphObject.GetType.Name
        End If

        ' Columns 3 to 5 hold the element or property name, the old value and the new value.
        Select Case ImageKey
            Case "move"
                Cells(3).Value = name
                Cells(4).Value = Me.ChangedData.OldPosition.ToString
                Cells(5).Value = Me.ChangedData.NewPosition.ToString
            Case "delete"
                Cells(3).Value = name
            Case "text"
                Cells(3).Value = Me.ChangedData.PropertyName
                Cells(4).Value = Me.ChangedData.OldValue
                Cells(5).Value = Me.ChangedData.NewValue
            Case "rotate"
                Cells(3).Value = name
                Cells(4).Value = Me.ChangedData.OldRotation
                Cells(5).Value = Me.ChangedData.NewRotation
        End Select
        ' IndexOfKey gives -1 when the key is missing from the image list.
        Me.ImageIndex = Me.ImageList.Images.IndexOfKey(Me.ImageKey)

    End Sub
#End Region

End Class
