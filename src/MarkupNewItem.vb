Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure

''' <summary>
''' Binary serialization of this class needs the types of every property, including ISHGBase,
''' ISHGroupDefinition and ISHTheme, to be serializable too.
''' </summary>
<Serializable()> _
Public Class MarkupNewItem

#Region "Eigenschaften"
    ''' <summary>
    ''' The constructor never assigns ID, so it stays Guid.Empty until set afterwards.
    ''' </summary>
    Public Property ID As Guid = Guid.Empty
    Public Property GraphObject As ISHGBase
    Public Property Definition As ISHGGroupDefinition
    Public Property SourceDWG As String
    Public Property Theme As ISHTheme
#End Region

#Region "New"
    ''' <summary>
    ''' Arguments are stored exactly as given, with no check for Nothing.
    ''' </summary>
    Public Sub New(ByVal graphObject As ISHGBase, ByVal definition As ISHGGroupDefinition, ByVal sourceDWG As String, ByVal theme As ISHTheme)

        ' Me is required because Visual Basic ignores case, so without it each parameter would be
        ' assigned to itself.
        Me.GraphObject = graphObject
        Me.Definition = definition
        Me.SourceDWG = sourceDWG
        Me.Theme = theme

    End Sub
#End Region

End Class
