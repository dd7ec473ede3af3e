' A serializable record of one edit to a graph object: the changed property with its old and new
' values, old and new position and rotation, and a deletion flag. The constructors set only the
' object, or the object with property, values and positions; rotation and deletion are set
' afterwards.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure

<Serializable>
Public Class MarkupChange
    ''' <summary>
    ''' Stays Guid.Empty until a caller assigns it; neither constructor sets it.
    ''' </summary>
    Property ID As Guid = Guid.Empty
    Property GraphObject As ISHGBase
    Property PropertyName As String
    Property OldValue As Object
    Property NewValue As Object
    Property OldPosition As ISHPoint
    Property NewPosition As ISHPoint
    Property OldRotation As Double
    Property NewRotation As Double
    Property IsDeleted As Boolean

    Public Sub New(ByVal graphObject As ISHGBase)
        Me.GraphObject = graphObject
    End Sub

    Public Sub New(ByVal GraphObject As ISHGBase,
                   ByVal PropertyName As String,
                   ByVal OldValue As Object,
                   ByVal NewValue As Object,
                   ByVal OldPosition As ISHPoint,
                   ByVal NewPosition As ISHPoint)
        Me.GraphObject = GraphObject
        Me.PropertyName = PropertyName
        Me.OldValue = OldValue
        Me.NewValue = NewValue
        Me.OldPosition = OldPosition
        Me.NewPosition = NewPosition
    End Sub
End Class
