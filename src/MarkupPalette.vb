' Loads symbol palettes from .dwf files under the symbols root, groups them by subfolder and
' renders a preview bitmap for each symbol. The constructor starts loading on the thread pool and
' returns before it finishes; loading and lookups both lock m_Paletts, so a lookup waits for a
' load in progress. DrawItem copies a chosen symbol's group definition, layer and theme into the
' current drawing and starts the engine's symbol command. It also sets the flag and callback that
' On2DEngineCommandExecute reads when the engine later reports commit or abort. The handler
' finishes the placed instance from the palette template and hands it to Markup.
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading.Tasks
Imports ISH.BLL
Imports ISH.ISH2DEngine.ISHDataBase
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISHCollections
Imports ISH.Rkvview
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

Public Class MarkupPalette

    ''' <summary>
    ''' Keyed by palette name, which is the subfolder path relative to the root, or "Allgemein" for
    ''' files directly in it. m_PalettsItems uses the same keys and is filled in the same pass, so
    ''' both dictionaries always hold the same names.
    ''' </summary>
    Private m_Paletts As New Dictionary(Of String, List(Of XMLDoc))
    Private m_PalettsItems As New Dictionary(Of String, List(Of PaletteItem))
    ''' <summary>
    ''' Set by DrawItem once it has started a command. The event handler acts only while this is
    ''' True and resets it on commit or abort, so engine commands started elsewhere are ignored.
    ''' </summary>
    Private m_CommandExecuted As Boolean

    ''' <summary>
    ''' Invoked at most once, with the placed instance, on commit. It is cleared on commit, on
    ''' abort, and when DrawItem finds no active markup.
    ''' </summary>
    Private m_CallBack As Action(Of ISHGBase)

    Public ReadOnly Property Paletts As Dictionary(Of String, List(Of XMLDoc))
        Get
            Return m_Paletts
        End Get
    End Property

    Public ReadOnly Property PalettsItems As Dictionary(Of String, List(Of PaletteItem))
        Get
            Return m_PalettsItems
        End Get
    End Property

    Public Shared ReadOnly Property SymbolsRootPath As String
        Get
            Return FMMarkup.SymbolsRootPath
        End Get
    End Property

    Public Sub New()
        ' Not awaited: LoadPaletts logs its own errors, and the palettes fill in later.
        LoadPaletts()
    End Sub

    Public Function LoadPalettsAsync() As Task(Of Boolean)
        Return Task.Run(Function()
                            ' Lookups wait while the palettes are cleared and filled.
                            SyncLock m_Paletts
                                m_Paletts.Clear()
                                m_PalettsItems.Clear()
                                ' A missing root leaves both dictionaries empty and still reports
                                ' success.
                                If Not Directory.Exists(SymbolsRootPath) Then Return True
                                Dim files() As String = Directory.GetFiles(SymbolsRootPath, "*.dwf", SearchOption.AllDirectories)
                                ' Sorting by full path gives a stable order of documents and items
                                ' within each palette.
                                Array.Sort(files)
                                For Each file As String In files
                                    Dim doc = XMLDoc.LoadFromXmlAsTemplate(file)
                                    Dim dwfFilename As String = Path.GetFileName(file)
                                    ' Cuts the text between the root and the file name. Example:
                                    ' root "C:\Sym" (6 chars), file "C:\Sym\Rohr\a.dwf" (17), name
                                    ' "a.dwf" (5) gives Substring(6, 5) = "\Rohr", trimmed to
                                    ' "Rohr". For "C:\Sym\a.dwf" the length is 0, so the result is
                                    ' empty.
                                    Dim name As String = file.Substring(SymbolsRootPath.Length, file.Length - dwfFilename.Length - SymbolsRootPath.Length - 1).TrimStart("\"c, "/"c)
                                    If name = String.Empty Then name = "Allgemein"
                                    If Not m_Paletts.ContainsKey(name) Then
                                        m_Paletts.Add(name, New List(Of XMLDoc))
                                        m_PalettsItems.Add(name, New List(Of PaletteItem))
                                    End If
                                    m_Paletts(name).Add(doc)

                                    LoadPaletteItems(doc, m_PalettsItems(name), name)
                                Next
                            End SyncLock
                            Return True
                        End Function)
    End Function

    ''' <summary>
    ''' Renders a 128×128 thumbnail for every group instance whose block definition exists in the
    ''' document and contains objects. Each thumbnail is added as a PaletteItem to the given list.
    ''' </summary>
    Private Sub LoadPaletteItems(ByVal doc As XMLDoc, ByVal items As List(Of PaletteItem), ByVal paletteName As String)
        Dim width = 128
        Dim height = 128

        ' Muss hier wahrscheinlich ausgeführt werden damit die Symbole beim Zeichnen
        doc.GraphDoc.InitAfterDeserialize()
        ' The brush manager exists only while thumbnails are drawn; the Finally block destroys it
        ' even after an error.
        doc.GraphDoc.InitBrushManager()

        Try
            For Each item In doc.GraphDoc.GraphObjects
                If Not TypeOf (item) Is ISHGGroupInstance Then Continue For

                Dim gInstance As ISHGGroupInstance = DirectCast(item, ISHGGroupInstance)
                If Not doc.GraphDoc.GeomGroupDefinitions.ContainsKey(gInstance.BlockName) Then Continue For

                Dim gDef As ISHGGroupDefinition = doc.GraphDoc.GeomGroupDefinitions.Item(item.BlockName)

                If gDef.GraphObjects.Count <= 0 Then Continue For
                ' Fits the CAD viewport to the definition's first two extent points, so the symbol
                ' fills the preview whatever its real size.
                doc.GraphDoc.SetViewPortCAD(gDef.Extents(0), gDef.Extents(1))

                ' die maximalen abmessungen ermitteln.
                Dim tmpW = width - 4
                ' Shrinks the shorter side to keep the aspect ratio. Example: a viewport 200 wide
                ' by 100 high gives tmpW = 124 and tmpH = 124 × 0.5 = 62. These stay whole numbers
                ' because the variables are inferred as Integer.
                Dim tmpH = height - 4
                ' Entzerren des Bilds
                If doc.GraphDoc.ViewPortCAD.Width > doc.GraphDoc.ViewPortCAD.Heigth Then
                    tmpH = tmpH * (doc.GraphDoc.ViewPortCAD.Heigth / doc.GraphDoc.ViewPortCAD.Width)
                Else
                    tmpW = tmpW * (doc.GraphDoc.ViewPortCAD.Width / doc.GraphDoc.ViewPortCAD.Heigth)
                End If

                'Den View setzten.
                doc.GraphDoc.SetViewPortScreen(New Drawing.Point(1, 1), New PointF(tmpW, tmpH))


                ' A drawing error inside the inner Try leaves this bitmap blank, but the item is
                ' still added.
                Dim bmp = New Bitmap(width, height)

                Dim oldScaleX = gInstance.ScaleX
                ' Scale is forced to 1 for drawing and restored afterwards, so the template keeps
                ' its own scale for later placement.
                Dim oldScaleY = gInstance.ScaleY

                Try
                    Using g = Graphics.FromImage(bmp)
                        ' The document draws into the bitmap's Graphics for this instance.
                        doc.GraphDoc.Graph = g

                        'Das Gruppeninstanz initialisieren.
                        gInstance.X = 0
                        gInstance.Y = 0
                        gInstance.ScaleX = 1
                        gInstance.ScaleY = 1
                        ' das Objekt in den kontext von Graphics zeichnen.
                        gInstance.Draw(g)
                        ' das sind bemaßungstexte, diese müssen extra gedruckt werden.
                        Using tr As New ISH.ISH2DEngine.NativeTextRenderer(g, False)
                            ' Dimension texts go through a separate text renderer, because Draw
                            ' does not output them.
                            gInstance.DrawTextParts(tr)
                        End Using
                    End Using
                Catch ex As Exception

                End Try
                gInstance.ScaleX = oldScaleX
                gInstance.ScaleY = oldScaleY
                items.Add(New PaletteItem(doc, gInstance, bmp, paletteName))

            Next
        Catch ex As Exception
            ' An error outside the per-item drawing ends the loop; items already added to the list
            ' remain.
            ISH.LogHandler.LogError(GetType(MarkupPalette), "Fehler beim laden der Markup Paletten.", ex)
        Finally
            doc.GraphDoc.DestryBrushManager()
        End Try
    End Sub

    Public Sub DrawItem(ByVal item As PaletteItem, ByVal callBack As Action(Of ISHGBase))
        ' The callback is stored before drawing, so the commit handler can report the placed
        ' instance.
        m_CallBack = callBack
        DrawItem(item)
    End Sub

    Public Sub DrawItem(ByVal item As PaletteItem)
        ' Placing a symbol needs an active markup session; otherwise only a warning is shown.
        If Markup.Instance.MarkupActive Then
            SetCommandEventHandler()
            Dim doc = XMLDoc.CurrentXMLDoc
            With doc.GraphDoc
                .SuspendAE()
                ' The palette's definition is deep-copied into the current document only when no
                ' definition with that block name exists. An existing definition is reused as it
                ' is.
                If Not .GeomGroupDefinitions.ContainsKey(item.Item.BlockName) Then
                    Dim gDef As ISHGGroupDefinition = CType(item.Item.Document.GeomGroupDefinitions.Item(item.Item.BlockName), ISHGGroupDefinition)
                    gDef = CType(CopyObject(gDef), ISHGGroupDefinition)
                    .AddGroupDefiniton(gDef.Name, gDef)
                End If

                ' Die Gruppe ist schon im Dictionary enthalten.
                Dim lastLayer As ISHLayer
                ' A missing layer is created red, with line width 4 and draw order 90; an existing
                ' layer is used unchanged. Making it current puts the placed symbol on that layer.
                If .LayerManager.GetLayer(item.Item.LayerName) Is Nothing Then
                    lastLayer = .LayerManager.AddLayer(item.Item.LayerName, "ISH")
                    lastLayer.InheritFromParent = False
                    lastLayer.Color = Drawing.Color.Red
                    lastLayer.LineWidth = 4
                    lastLayer.DrawOrder = 90
                Else
                    lastLayer = .LayerManager.GetLayer(item.Item.LayerName)
                End If
                .LayerManager.SetCurrentLayer(lastLayer.Name)

                ' Themen hinzufügen.
                If Not item.Item.AttachedObjects Is Nothing Then
                    ' Ensures the main document has the symbol's imported theme and fields before
                    ' placement.
                    AddTheme(CType(item.Item.AttachedObjects, ISHGraphNode))
                End If

                Dim cadPath As String = item.XMLDoc.XMLPath
                ' Turns the palette file path into a path relative to the root that uses the DWG
                ' file name. Example: "C:\Sym\Rohr\a.dwf" becomes "Rohr\a.dwf", then "Rohr\", then
                ' "Rohr\a.dwg".
                cadPath = cadPath.Replace(SymbolsRootPath, "").TrimStart("\"c, "/"c)
                cadPath = cadPath.Substring(0, cadPath.Length - Path.GetFileName(item.XMLDoc.XMLPath).Length)
                cadPath &= Path.GetFileName(item.XMLDoc.DWGPath)
                ' On commit the handler reads the path, the two ids and the palette item back from
                ' the command arguments at positions 1 to 4, so this order must be kept.
                .ExcecuteCmd(ISHGDocument.DrawCommands.SymbolBlock, item.Item.BlockName, cadPath, item.Item.GewerkID, item.Item.ConfigId, item)
                .ResumeAE()
                ' Arms the commit/abort handler for this placement only.
                m_CommandExecuted = True
            End With
        Else
            m_CallBack = Nothing
            ISH.LogHandler.ShowWarn(GetType(MarkupPalette), "Elemente kann nicht gezeichnet werden - kein aktiver Markupvorgang vorhanden.", New Exception())
        End If
    End Sub

    Private Sub AddTheme(ByVal gnode As ISHGraphNode)
        ' Does nothing when the node has no imported theme name or no imported values. Otherwise
        ' it creates the theme in the main document if missing and adds a VarChar field, named and
        ' displayed by its key, for each value key not yet present.
        If Not gnode.ImportedTheme = String.Empty AndAlso Not gnode.ImportedValues Is Nothing Then
            Dim theme As ISHTheme = Nothing
            If Not XMLDoc.MainXMLDoc.Themes.ContainsKey(gnode.ImportedTheme) Then
                theme = New ISHTheme(gnode.ImportedTheme)
                XMLDoc.MainXMLDoc.Themes.Add(theme, theme.ThemeName)
            Else
                theme = CType(XMLDoc.MainXMLDoc.Themes(gnode.ImportedTheme), ISHTheme)
            End If
            For Each field As String In gnode.ImportedValues.AllKeys
                Dim row As DataRow = theme.GetField(field)
                If row Is Nothing Then
                    row = theme.FieldTable.NewRow()
                    row(ISHTheme.ThemeFieldCols.Name) = field
                    row(ISHTheme.ThemeFieldCols.DisplayName) = field
                    row(ISHTheme.ThemeFieldCols.TypeInt) = ISHTheme.ThemeFieldDataTyp.VarChar
                    theme.AddField(row)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deep copy by binary round trip; the whole object graph must be serializable, and
    ''' MarkupSerializationBinder resolves the types.
    ''' </summary>
    Private Function CopyObject(ByVal obj As Object) As Object
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bf.Binder = New MarkupSerializationBinder()
        Dim stream As New System.IO.MemoryStream()
        bf.Serialize(stream, obj)
        ' Rewinds the stream so deserialization reads from the start of what was just written.
        stream.Position = 0
        CopyObject = bf.Deserialize(stream)
    End Function

    ''' <summary>
    ''' Registers the commit/abort handler on the current graph document; DrawItem calls this before
    ''' every placement. A failure is reported by message box, and the symbol command still starts.
    ''' </summary>
    Friend Sub SetCommandEventHandler()
        Try
            If Not XMLDoc.CurrentXMLDoc Is Nothing AndAlso Not XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing Then
                XMLDoc.CurrentXMLDoc.GraphDoc.SetCommandCommitAbortEventHandler(AddressOf On2DEngineCommandExecute)
            End If
        Catch ex As Exception
            MsgBox("Interner Fehler beim Setzten des Befehlsverwalters!", MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub On2DEngineCommandExecute(ByVal sender As Object, ByVal e As CommandCommitAbortEventArgs)
        Try 'Auflösung dieses Events über Command Enum mit Object Sendername
            ' Only a committed group-instance command started by DrawItem is finished here;
            ' anything else falls through to the abort check.
            If Not e.CommandObj Is Nothing AndAlso TypeOf (e.CommandObj) Is ISHGGroupInstance AndAlso m_CommandExecuted Then

                Select Case e.RealCommandText
                    Case ISHGDocument.DrawCommands.Commit '' Kommt vom ISHDocument
                        ' Index 4 is the palette item that DrawItem passed to the command.
                        Dim paletItem As PaletteItem = DirectCast(CType(e.CommandArgs, Object())(4), PaletteItem)
                        Dim paletteNode = CType(paletItem.Item.AttachedObjects, ISHGraphNode)

                        Dim item As ISHGGroupInstance = DirectCast(e.CommandObj, ISHGGroupInstance)
                        Dim newDef As ISHGGroupDefinition = DirectCast(item.Document.GeomGroupDefinitions(item.BlockName), ISHGGroupDefinition)

                        Dim newDoc = DirectCast(sender, ISHGDocument)
                        If newDoc.Rotation <> 0.0 Then
                            ' A rotated document gives the instance the negated document rotation,
                            ' converted from radians to degrees.
                            item.Rotation = ISH.ISH2DEngine.Math.Math.RadToDegree(-newDoc.Rotation)
                        End If

                        ' Hier wird die Konfig- und Gewerk-id an initialwerte angepasst.
                        item.ColorInt = paletItem.Item.ColorInt
                        item.AcadBlockHandle = paletItem.Item.AcadBlockHandle
                        item.AcadElementColorInt = paletItem.Item.AcadElementColorInt
                        item.AcadLayer = paletItem.Item.AcadLayer
                        item.AcadXRefPath = paletItem.Item.AcadXRefPath

                        ' Colour, CAD properties, scale and attributes come from the palette
                        ' template, but the two ids come from the command arguments.
                        item.GewerkID = CType(CType(e.CommandArgs, Object())(2), Integer)
                        item.ConfigId = CType(CType(e.CommandArgs, Object())(3), Integer)
                        item.ScaleX = CType(paletItem.Item, ISHGGroupInstance).ScaleX
                        item.ScaleY = CType(paletItem.Item, ISHGGroupInstance).ScaleY
                        item.Attributes = CType(paletItem.Item, ISHGGroupInstance).Attributes

                        ' A symbol without a theme node is placed without one.
                        If paletteNode IsNot Nothing Then
                            ' The theme is taken from the palette's own document, only if the main
                            ' document lacks it by name.
                            If Not XMLDoc.MainXMLDoc.Themes.ContainsKey(paletteNode.ImportedTheme) Then
                                XMLDoc.MainXMLDoc.Themes.Add(paletItem.XMLDoc.Themes(paletteNode.ImportedTheme), paletteNode.ImportedTheme)
                            End If

                            Dim newNode = New ISHGraphNode
                            newNode.ThemeStr = paletteNode.ImportedTheme
                            newNode.ImportedTheme = paletteNode.ImportedTheme
                            newNode.ImportedValues = paletteNode.ImportedValues
                            item.AttachedObjects = newNode
                        End If

                        ' Item auswählen.
                        item.SelectMe(False)

                        item.IsReadonly = False

                        ' The path comes from argument index 1. The theme is Nothing when no node
                        ' is attached.
                        Dim newItem = New MarkupNewItem(item, newDef, CType(CType(e.CommandArgs, Object())(1), String), CType(item.AttachedObjects, ISHGraphNode)?.Theme)
                        Markup.Instance.AddNewItem(newItem)
                        Markup.Instance.PublishChanges(newItem.GraphObject)
                        ' Later commits are ignored until the next DrawItem. The callback fires
                        ' once and is then cleared.
                        m_CommandExecuted = False
                        If Not m_CallBack Is Nothing Then
                            m_CallBack.Invoke(item)
                            m_CallBack = Nothing
                        End If
                End Select
            ElseIf e.RealCommandText = ISHGDocument.DrawCommands.Abort AndAlso m_CommandExecuted Then
                ' An aborted placement reports nothing to the callback.
                m_CommandExecuted = False
                m_CallBack = Nothing
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MarkupPalette), "Fehler beim erstellen des neuen Elements.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches block names case-insensitively. Exit For leaves only the inner loop, so a match in a
    ''' later palette replaces an earlier one. The result is the first match within the last
    ''' matching palette, in dictionary order, or Nothing if there is none.
    ''' </summary>
    Public Function GetPaletItemBySymbolName(ByVal symbolName As String) As PaletteItem
        Dim paletItem As PaletteItem = Nothing

        ' Waits for any load in progress, because loading holds the same lock.
        SyncLock m_Paletts
            If Not PalettsItems Is Nothing Then
                For Each itemList In PalettsItems
                    If Not itemList.Value Is Nothing AndAlso itemList.Value.Count > 0 Then
                        For Each item In itemList.Value
                            If Not item Is Nothing AndAlso Not item.Item Is Nothing AndAlso
                                item.Item.BlockName.ToLower = symbolName.ToLower Then
                                paletItem = item
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End SyncLock
        Return paletItem
    End Function

    ''' <summary>
    ''' Errors from loading reach the user as a shown error, not the caller.
    ''' </summary>
    Public Async Function LoadPaletts() As Task
        Try
            Await LoadPalettsAsync()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MarkupPalette), "Fehler beim laden der Paletten." & vbCrLf & ex.Message, ex)
        End Try

    End Function

End Class
