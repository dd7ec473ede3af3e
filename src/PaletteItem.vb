' Holds one palette entry: a graph object with its XML document, thumbnail image and optional
' palette name, and passes the object's block name through.
Imports System.Drawing
Imports ISH.XMLStructure
Imports ISH.ISH2DEngine.ISHGraphObjects

Public Class PaletteItem

#Region "Properties"

    Public Property Item As ISHGBase
    Public Property XMLDoc As XMLDocument.XMLDoc
    Public Property Thumbnail As Image
    Public Property PaletteName As String

    ''' <summary>
    ''' Gives an empty string while Item is Nothing, and otherwise Item.BlockName.
    ''' </summary>
    Public ReadOnly Property BlockName As String
        Get
            If Item IsNot Nothing Then
                Return Item.BlockName
            Else
                Return String.Empty
            End If
        End Get
    End Property


#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

    Public Sub New(ByVal xmlDoc As XMLDocument.XMLDoc,
                   ByVal item As ISHGBase,
                   ByVal thumbnail As Image)

        Me.XMLDoc = xmlDoc
        Me.Item = item
        Me.Thumbnail = thumbnail

    End Sub

    Public Sub New(ByVal xmlDoc As XMLDocument.XMLDoc,
                   ByVal item As ISHGBase,
                   ByVal thumbnail As Image,
                   ByVal paletteName As String)

        ' Reuses the three-argument constructor for the shared fields; PaletteName stays Nothing
        ' when that shorter overload is called directly.
        Me.New(xmlDoc, item, thumbnail)
        Me.PaletteName = paletteName

    End Sub

#End Region

End Class
