' Stand-in for the host program's drawing engine (ISH2DEngine): documents, layers and graph
' objects hold data and raise the command events the real engine raises. It draws nothing.
Imports System.Collections.Specialized
Imports System.Globalization
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISHCollections
Imports ISH.ISHGeometrics

Namespace ISH.ISHCollections
    ''' <summary>Items kept in insertion order under a key; a missing key gives Nothing.</summary>
    <Serializable>
    Public Class ISHKeyedCollection
        Implements IEnumerable

        Private ReadOnly m_Items As New OrderedDictionary(StringComparer.Ordinal)

        ''' <summary>Adds the item, or replaces the one already held under that key.</summary>
        Public Sub Add(item As Object, key As String)
            ' Setting an existing key through OrderedDictionary's indexer replaces the value in
            ' place, so a replaced item keeps its original position in the enumeration order.
            m_Items(key) = item
        End Sub

        Default Public ReadOnly Property Item(key As String) As Object
            Get
                ' OrderedDictionary throws on a Nothing key and returns Nothing for a missing one,
                ' so this guard makes both cases give Nothing.
                Return If(key Is Nothing, Nothing, m_Items(key))
            End Get
        End Property

        Public Sub Remove(key As String)
            m_Items.Remove(key)
        End Sub

        Public Function ContainsKey(key As String) As Boolean
            Return key IsNot Nothing AndAlso m_Items.Contains(key)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' The values are copied into a list before enumerating, so loops such as RemoveLayer's
            ' can remove items from this collection without the OrderedDictionary enumerator
            ' failing on the change.
            Return m_Items.Values.Cast(Of Object)().ToList().GetEnumerator()
        End Function
    End Class
End Namespace

Namespace ISH.ISHGeometrics
    <Serializable>
    Public Class ISHPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Rotation As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, Optional z As Double = 0, Optional rotation As Double = 0)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.Rotation = rotation
        End Sub

        Public Overrides Function ToString() As String
            ' Invariant culture keeps the decimal point a "." on any machine, for example "1.5; 2;
            ' 0"; Rotation is not part of the text.
            Return String.Format(CultureInfo.InvariantCulture, "{0}; {1}; {2}", X, Y, Z)
        End Function
    End Class
End Namespace

Namespace ISH.ISH2DEngine
    ''' <summary>Text output of the renderer: nothing is drawn here.</summary>
    Public Class NativeTextRenderer
        Implements IDisposable

        Public Sub New(g As Graphics, antiAlias As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace ISH.ISH2DEngine.Math
    Public NotInheritable Class Math
        Public Shared Function RadToDegree(radians As Double) As Double
            Return radians * 180.0 / System.Math.PI
        End Function
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHLayers
    <Serializable>
    Public Class ISHLayer
        Public Property Name As String
        Public Property ParentName As String
        Public Property Color As Color
        Public Property LineWidth As Integer
        Public Property DrawOrder As Integer
        Public Property InheritFromParent As Boolean = True
        Public Property Locked As Boolean

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The layers of one document, all in one keyed collection.</summary>
    <Serializable>
    Public Class ISHLayerManager
        Private ReadOnly m_Document As ISHGDocument
        Private ReadOnly m_Layers As New ISHKeyedCollection()

        <NonSerialized>
        Public Event CurrentLayerChangedEvent(layer As ISHLayer)

        Public Sub New(document As ISHGDocument)
            m_Document = document
        End Sub

        Public ReadOnly Property Layers As ISHKeyedCollection
            Get
                Return m_Layers
            End Get
        End Property

        Public ReadOnly Property AllLayers As ISHKeyedCollection
            Get
                Return m_Layers
            End Get
        End Property

        Public Property CurrentLayer As ISHLayer

        Public Function AddLayer(name As String, Optional parentName As String = Nothing) As ISHLayer
            Dim layer As New ISHLayer(name) With {.ParentName = parentName}
            m_Layers.Add(layer, name)
            Return layer
        End Function

        Public Function GetLayer(name As String) As ISHLayer
            Return CType(m_Layers(name), ISHLayer)
        End Function

        Public Sub SetCurrentLayer(name As String)
            CurrentLayer = GetLayer(name)
            RaiseEvent CurrentLayerChangedEvent(CurrentLayer)
        End Sub

        ''' <summary>Removes the layer and, when asked, the objects drawn on it.</summary>
        Public Sub RemoveLayer(name As String, withObjects As Boolean)
            m_Layers.Remove(name)
            If withObjects Then
                For Each obj As ISHGBase In m_Document.GraphObjects
                    If obj.LayerName = name Then m_Document.GraphObjects.Remove(obj.Name)
                Next
            End If
        End Sub
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHGraphObjects
    Public Enum GraphObjectType
        enuIshGraphObject
        enuIshGraphGroup
        enuIshGraphGroupInstance
    End Enum

    <Serializable>
    Public Class ISHGBase
        Inherits ISHPoint

        <NonSerialized>
        Private m_Document As ISHGDocument
        Private m_AttachedObjects As Object

        Public Property Name As String
        Public Property LayerName As String
        Public Property MarkupElementId As String = String.Empty
        Public Property IsReadonly As Boolean
        Public Property BlockName As String
        Public Property AcadHandle As String
        Public Property AcadLayer As String
        Public Property AcadBlockHandle As String
        Public Property AcadXRefPath As String
        Public Property AcadElementColorInt As Integer
        Public Property ColorInt As Integer
        Public Property RKVId As String
        Public Property HID As String
        Public Property GewerkID As Integer
        Public Property ConfigId As Integer

        Public Property Document As ISHGDocument
            Get
                Return m_Document
            End Get
            Set(value As ISHGDocument)
                m_Document = value
            End Set
        End Property

        ''' <summary>The element's graph node; attaching one points the node back at the element.</summary>
        Public Property AttachedObjects As Object
            Get
                Return m_AttachedObjects
            End Get
            Set(value As Object)
                m_AttachedObjects = value
                If TypeOf value Is ISH.XMLStructure.ISHGraphNode Then CType(value, ISH.XMLStructure.ISHGraphNode).GElement = Me
            End Set
        End Property

        Public Overridable ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.enuIshGraphObject
            End Get
        End Property

        Public Function GetKey() As String
            Return Name
        End Function

        Public Sub SuspendAE()
        End Sub

        Public Sub ResumeAE()
        End Sub

        Public Sub SelectMe(addToSelection As Boolean)
            If Not addToSelection Then Document.SelectedObjects.Clear()
            Document.SelectedObjects.Add(Me)
        End Sub
    End Class

    <Serializable>
    Public Class ISHGIcon
        Inherits ISHGBase
        Public Property Scale As Double = 1
    End Class

    <Serializable>
    Public Class ISHGScriptIcon
        Inherits ISHGIcon
    End Class

    <Serializable>
    Public Class ISHGText
        Inherits ISHGBase
        Public Property Text As String
    End Class

    <Serializable>
    Public Class ISHGCircle
        Inherits ISHGBase
    End Class

    <Serializable>
    Public Class ISHGPolyLine
        Inherits ISHGBase
        Public Property Area As Double
    End Class

    <Serializable>
    Public Class ISHGAttribute
        Inherits ISHGBase
        Public Property AcadTag As String
        Public Property ParentElementName As String
        Public Property Parent As ISHGBase
    End Class

    <Serializable>
    Public Class ISHGGroupInstance
        Inherits ISHGBase

        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property Attributes As New List(Of ISHGAttribute)

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.enuIshGraphGroupInstance
            End Get
        End Property

        ''' <summary>The engine redraws the attribute texts here; the stand-in has nothing to redraw.</summary>
        Public Sub RefreshAttributeValues()
        End Sub

        Public Sub Draw(g As Graphics)
        End Sub

        Public Sub DrawTextParts(renderer As ISH.ISH2DEngine.NativeTextRenderer)
        End Sub
    End Class

    <Serializable>
    Public Class ISHGGroupDefinition
        Public Property Name As String
        Public Property GraphObjects As New ISHKeyedCollection()
        Public Property Extents As ISHPoint() = {New ISHPoint(0, 0), New ISHPoint(1, 1)}

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A grip the user drags; Tag is the object the grip belongs to.</summary>
    Public Class ISHGGripPoint
        Inherits ISHPoint
        Public Property Tag As Object
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments
    Public Class CommandCommitAbortEventArgs
        Inherits EventArgs

        Public Sub New(commandText As String, realCommandText As String, commandObj As Object, commandArgs As Object)
            Me.CommandText = commandText
            Me.RealCommandText = realCommandText
            Me.CommandObj = commandObj
            Me.CommandArgs = commandArgs
        End Sub

        Public ReadOnly Property CommandText As String
        Public ReadOnly Property RealCommandText As String
        Public ReadOnly Property CommandObj As Object
        Public ReadOnly Property CommandArgs As Object
    End Class

    <Serializable>
    Public Class ISHViewPort
        Public Property Width As Double
        Public Property Heigth As Double
    End Class

    <Serializable>
    Public Class ISHGDocument
        Public Delegate Sub CommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)

        ''' <summary>The engine's command names.</summary>
        Public NotInheritable Class DrawCommands
            Public Const Commit As String = "Commit"
            Public Const Abort As String = "Abort"
            Public Const Copy As String = "Copy"
            Public Const Rotate As String = "Rotate"
            Public Const BeforeDelete As String = "BeforeDelete"
            Public Const GripPointMove As String = "GripPointMove"
            Public Const SymbolBlock As String = "SymbolBlock"
        End Class

        <NonSerialized>
        Private m_Handlers As New List(Of CommandCommitAbort)
        <NonSerialized>
        Private m_PendingCommand As Object()
        <NonSerialized>
        Private m_Graph As Graphics

        Public Sub New()
            LayerManager = New ISHLayerManager(Me)
        End Sub

        Public ReadOnly Property LayerManager As ISHLayerManager
        Public ReadOnly Property GraphObjects As New ISHKeyedCollection()
        Public ReadOnly Property GeomGroupDefinitions As New ISHKeyedCollection()
        Public ReadOnly Property SelectedObjects As New ArrayList()
        Public ReadOnly Property ViewPortCAD As New ISHViewPort()
        Public Property Rotation As Double

        Public Property Graph As Graphics
            Get
                Return m_Graph
            End Get
            Set(value As Graphics)
                m_Graph = value
            End Set
        End Property

        Public Sub SuspendAE()
        End Sub

        Public Sub ResumeAE()
        End Sub

        ''' <summary>Points every graph object back at this document after loading.</summary>
        Public Sub InitAfterDeserialize()
            ' Fields marked NonSerialized, including m_Handlers here and each object's m_Document,
            ' come back as Nothing after binary deserialization, so both are restored here before
            ' any handler is added.
            If m_Handlers Is Nothing Then m_Handlers = New List(Of CommandCommitAbort)
            For Each obj As ISHGBase In GraphObjects
                obj.Document = Me
            Next
        End Sub

        Public Sub InitBrushManager()
        End Sub

        Public Sub DestryBrushManager()
        End Sub

        Public Sub SetViewPortCAD(corner1 As ISHPoint, corner2 As ISHPoint)
            ' Abs makes the corner order irrelevant: (0,0),(4,3) and (4,3),(0,0) both give a width
            ' of 4 and a height of 3.
            ViewPortCAD.Width = System.Math.Abs(corner2.X - corner1.X)
            ViewPortCAD.Heigth = System.Math.Abs(corner2.Y - corner1.Y)
        End Sub

        Public Sub SetViewPortScreen(origin As Point, size As PointF)
        End Sub

        Public Sub AddGroupDefiniton(name As String, definition As ISHGGroupDefinition)
            GeomGroupDefinitions.Add(definition, name)
        End Sub

        ''' <summary>Keeps each handler once; every kept handler hears every command.</summary>
        Public Sub SetCommandCommitAbortEventHandler(handler As CommandCommitAbort)
            ' Delegate equality compares target and method, so registering the same method of the
            ' same object twice keeps one entry.
            If Not m_Handlers.Contains(handler) Then m_Handlers.Add(handler)
        End Sub

        ''' <summary>Starts an interactive command; it waits for the user (PlaceSymbol).</summary>
        Public Sub ExcecuteCmd(command As String, ParamArray args As Object())
            m_PendingCommand = New Object() {command, args}
        End Sub

        ''' <summary>The host's user finishing or aborting a command: raises one command event.</summary>
        Public Sub RaiseCommand(commandText As String, realCommandText As String, commandObj As Object, commandArgs As Object)
            Dim e As New CommandCommitAbortEventArgs(commandText, realCommandText, commandObj, commandArgs)
            ' Copying the handlers first lets a handler register another during the event without
            ' breaking this loop.
            For Each handler In m_Handlers.ToList()
                handler(Me, e)
            Next
        End Sub

        ''' <summary>
        ''' The user's click that ends a pending SymbolBlock command: the block's instance is added on
        ''' the current layer and committed with the command's arguments. Nothing when none is pending.
        ''' </summary>
        Public Function PlaceSymbol(x As Double, y As Double) As ISHGGroupInstance
            ' A pending command other than SymbolBlock stays pending; only a SymbolBlock command
            ' is consumed. For example, ExcecuteCmd("SymbolBlock", "Valve") followed by
            ' PlaceSymbol(10, 20) adds one "Valve_…" instance at (10, 20).
            If m_PendingCommand Is Nothing OrElse CStr(m_PendingCommand(0)) <> DrawCommands.SymbolBlock Then Return Nothing
            Dim args = CType(m_PendingCommand(1), Object())
            m_PendingCommand = Nothing
            Dim instance As New ISHGGroupInstance() With {
                .Name = CStr(args(0)) & "_" & Guid.NewGuid().ToString("N"),
                .BlockName = CStr(args(0)),
                .LayerName = LayerManager.CurrentLayer?.Name,
                .X = x,
                .Y = y,
                .Document = Me}
            GraphObjects.Add(instance, instance.Name)
            RaiseCommand(DrawCommands.SymbolBlock, DrawCommands.Commit, instance, args)
            Return instance
        End Function
    End Class
End Namespace
