' Runs a markup session over the current drawing. User edits to graph objects are recorded as
' MarkupChange or MarkupNewItem entries, and free drawings go on a red session layer. All of it is
' stored through DBLayer under a header GUID with state Open. CreateMarkup or ReOpenMarkup starts
' a session, and engine commands, property-grid edits and theme-field events then feed AddChange
' and AddNewItem while MarkupActive is True. CloseMarkup releases or aborts the header, and
' CancelMarkup discards the Open rows. XMLDocChanged must run for each drawing before closing or
' cancelling, because it sets m_GraphDoc, hooks engine commands and replays released, review and
' fixed markups as locked, read-only content.
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISH2DEngine.ISHDocuments
Imports System.IO
Imports ISH.XMLStructure.XMLDocument
Imports System.Drawing
Imports ISH.XMLStructure
Imports ISH.XMLStructure.ISHTypeDescriptor
Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.ISHGeometrics
Imports ISH.Utilites

Public Class Markup

    ''' <summary>
    ''' Data source handed to every DBLayer call; set once by the constructor.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_MarkupActive As Boolean
    ''' <summary>
    ''' UID of the header row that all layer, change and new-item rows of the running session are
    ''' stored under.
    ''' </summary>
    Private m_MarkupGUID As Guid
    ''' <summary>
    ''' UID of the session layer's row; SaveLayer inserts or updates that row under this key.
    ''' </summary>
    Private m_CurrentLayerGUID As Guid
    Private m_CurrentLayer As ISHLayer
    ''' <summary>
    ''' Changes recorded in this session; SaveMarkupChanges writes only the entries whose ID is
    ''' still Guid.Empty.
    ''' </summary>
    Private m_Changes As List(Of MarkupChange)
    ''' <summary>
    ''' New items of this session, matched to graph objects by reference in IsNewItem and
    ''' GetNewItem; every entry is rewritten on each SaveMarkupNewItems.
    ''' </summary>
    Private m_NewItems As List(Of MarkupNewItem)
    Private m_GraphDoc As ISHGDocument
    Private m_Eigenschaften As ISHPropertyGrid
    Private m_AEDate As String
    Private m_AEUser As String
    Private m_Paletts As MarkupPalette
    Private m_GewerkIdFilter As String
    ''' <summary>
    ''' Position stored when a grip-point move starts and used as the old position when that move is
    ''' committed; it carries only X and Y.
    ''' </summary>
    Private m_OldPos As ISHPoint = Nothing
    ''' <summary>
    ''' True while ITR_ThemeReportValueChanged writes report values into objects, so the resulting
    ''' change events are not sent back to the reports.
    ''' </summary>
    Private m_ITR_ValueChanging As Boolean = False

    Public Property MarkupActive As Boolean
        Get
            Return m_MarkupActive
        End Get
        Set(value As Boolean)
            m_MarkupActive = value
        End Set
    End Property

    Public Property MarkupGUID As Guid
        Get
            Return m_MarkupGUID
        End Get
        Set(value As Guid)
            m_MarkupGUID = value
        End Set
    End Property

    Public Property CurrentLayerGUID As Guid
        Get
            Return m_CurrentLayerGUID
        End Get
        Set(value As Guid)
            m_CurrentLayerGUID = value
        End Set
    End Property

    Public Property CurrentLayer As ISHLayer
        Get
            Return m_CurrentLayer
        End Get
        Set(value As ISHLayer)
            m_CurrentLayer = value
        End Set
    End Property


    ReadOnly Property Changes As List(Of MarkupChange)
        Get
            Return m_Changes
        End Get
    End Property

    ReadOnly Property NewItems As List(Of MarkupNewItem)
        Get
            Return m_NewItems
        End Get
    End Property

    Property GraphDoc As ISHGDocument
        Get
            Return m_GraphDoc
        End Get
        Set(value As ISHGDocument)
            m_GraphDoc = value
        End Set
    End Property

    Public Property PropertyGrid As ISHPropertyGrid
        Get
            Return m_Eigenschaften
        End Get
        Set(value As ISHPropertyGrid)
            m_Eigenschaften = value
        End Set
    End Property

    ReadOnly Property AEUser As String
        Get
            Return m_AEUser
        End Get
    End Property

    ReadOnly Property AEDate As String
        Get
            Return m_AEDate
        End Get
    End Property

    ReadOnly Property GewerkIdFilter As String
        Get
            Return m_GewerkIdFilter
        End Get
    End Property

    ReadOnly Property Paletts As MarkupPalette
        Get
            Return m_Paletts
        End Get
    End Property

    Private Shared m_Instance As Markup

    ''' <summary>
    ''' Created lazily on first access from the active project's default data source and the
    ''' property grid registered as "Eigenschaften"; later accesses return the same object.
    ''' </summary>
    Public Shared ReadOnly Property Instance As Markup
        Get
            If m_Instance Is Nothing Then
                Dim ds = XMLProject.ActiveProject.DefaultDataSource
                Dim eigenschaften = ISHPropertyGrid.Instance("Eigenschaften")
                m_Instance = New Markup(ds, eigenschaften)
            End If
            Return m_Instance
        End Get
    End Property

    ''' <summary>
    ''' Subscribes to property-grid edits, global theme-field changes and changes to the
    ''' theme-report collection. The grid handler is attached only to the grid passed here, so
    ''' replacing PropertyGrid later changes only which grid receives IsMarkupActive.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, eigenschaften As ISHPropertyGrid)
        m_ds = ds
        m_Eigenschaften = eigenschaften
        m_Paletts = New MarkupPalette()
        If m_Eigenschaften IsNot Nothing Then
            AddHandler m_Eigenschaften.PropertyValueChangedExternal, AddressOf ISHPropertyGrid_PropertyValueChanged
        End If
        AddHandler ISHGraphNode.GlobalThemeFieldValueChanged, AddressOf GlobalThemeFieldValueChanged
        AddHandler PlugInManager.Instance.ThemeReports.CollectionChanged, AddressOf ITR_ThemeReportsChanged
    End Sub

    Friend Shared ReadOnly Property UserName As String
        Get
            Return PlugInManager.Instance.SecurityProvider.CurrentUser.Name
        End Get
    End Property
    ''' <summary>
    ''' Returned as a string and converted with CInt or CShort at each DBLayer call, so a
    ''' non-numeric ID raises an InvalidCastException there.
    ''' </summary>
    Friend Shared ReadOnly Property UserID As String
        Get
            Return PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        End Get
    End Property

    ''' <summary>
    ''' Starts a new session. The session layer is created and made current before the lists are
    ''' reset, and the header is inserted as Open with fresh GUIDs. m_CurrentLayerGUID gets no row
    ''' until SaveLayer first writes drawings. CloseMarkup later works on m_GraphDoc, which comes
    ''' from XMLDocChanged and not from the document passed here.
    ''' </summary>
    Public Sub CreateMarkup(document As XMLDoc, description As String, Optional gewerkIdFilter As String = Nothing)
        Dim graphDoc As ISHGDocument = document.GraphDoc
        m_CurrentLayer = CreateLayer(graphDoc)
        graphDoc.LayerManager.SetCurrentLayer(m_CurrentLayer.Name)
        m_Changes = New List(Of MarkupChange)()
        m_NewItems = New List(Of MarkupNewItem)()
        m_MarkupActive = True
        If m_Eigenschaften IsNot Nothing Then
            m_Eigenschaften.IsMarkupActive = True
        End If
        m_MarkupGUID = Guid.NewGuid()
        m_CurrentLayerGUID = Guid.NewGuid()
        m_GewerkIdFilter = gewerkIdFilter
        DBLayer.InsertHeader(m_ds, m_MarkupGUID, description, UserName, Info.UserName, CInt(UserID), MarkupStates.Open, gewerkIdFilter)
        SetElementReadOnlyState(False)
        '** Interaktionsreportgenerator **
        'Alle Themen sichtbar und editierbar machen
        ITR_MarkupActive(True)
    End Sub

    ''' <summary>
    ''' Ends the session. VB's Or evaluates all three save calls, so the layer, changes and new
    ''' items are all written even after an earlier one returns True. With nothing saved, the user
    ''' is asked; result stays Ignore when changes exist.
    ''' </summary>
    Public Sub CloseMarkup()
        m_MarkupActive = False
        '** Interaktionsreportgenerator **
        ITR_MarkupActive(False)
        Dim changesExists = SaveLayer() Or SaveMarkupChanges() Or SaveMarkupNewItems()
        Dim result As MsgBoxResult = MsgBoxResult.Ignore
        If Not changesExists Then
            result = MsgBox("Es sind keine Markierungen oder Änderungen vorhanden." & vbNewLine & "Wollen Sie den Markupvorgang abbrechen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Markup abbrechen...")
        End If
        ' No keeps the session running.
        If result = MsgBoxResult.No Then
            m_MarkupActive = True
            ITR_MarkupActive(True)
        End If

        ' Yes on the prompt, or any saved change, locks the session layer, makes icons and group
        ' instances read-only again and switches back to the "ISH" layer; after a No answer the
        ' session stays open and editable.
        If result = MsgBoxResult.Yes Or changesExists Then
            If m_Eigenschaften IsNot Nothing Then
                m_Eigenschaften.IsMarkupActive = False
            End If
            m_GraphDoc.LayerManager.SetCurrentLayer("ISH")
            m_CurrentLayer.Locked = True
            SetElementReadOnlyState(True)
        End If

        ' Saved content moves both the header and its layers to Released; an empty session
        ' confirmed with Yes only marks the header Aborted and leaves its layer rows alone.
        If changesExists Then
            DBLayer.UpdateHeaderState(m_ds, m_MarkupGUID, MarkupStates.Released, CInt(UserID))
            DBLayer.UpdateLayerStateByHeaderUid(m_ds, m_MarkupGUID, MarkupStates.Released, CInt(UserID))
        End If
        If Not changesExists AndAlso result = MsgBoxResult.Yes Then
            DBLayer.UpdateHeaderState(m_ds, m_MarkupGUID, MarkupStates.Aborted, CInt(UserID))
        End If
    End Sub

    ''' <summary>
    ''' Nothing is removed or reloaded unless changes, new items or drawings on the session layer
    ''' were recorded. Objects whose MarkupElementId matches any layer UID of this header are
    ''' removed. Then the session layer is dropped, the released state of the header is
    ''' reapplied, and its OPEN rows are deleted.
    ''' </summary>
    Public Sub CancelMarkup(headerUid As Guid, listNotFound As List(Of String))
        'Alle Changes des current Layers stornieren und aus Doc entfernen
        If m_Changes.Count > 0 OrElse m_NewItems.Count > 0 OrElse DBLayer.SerializeLayerData(m_CurrentLayer, m_GraphDoc) IsNot Nothing Then
            ' The objects are removed from the current XMLDoc's graph document, while the layer is
            ' removed through m_GraphDoc; both are expected to be the same document set by
            ' XMLDocChanged.
            Dim graphdoc = XMLDoc.CurrentXMLDoc.GraphDoc
            Dim dt = DBLayer.SelectLayer(m_ds, headerUid)
            If dt?.Rows.Count > 0 Then
                Dim UidList = New List(Of String)()
                For Each row In dt.Rows
                    UidList.Add(row("UID").ToString())
                Next

                ' Collects every object tagged with one of the header's layer UIDs, including
                ' content that LoadReleasedLayers tagged earlier, so the reload below can add it
                ' again without duplicates.
                Dim listBase = XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of Object)().Select(Function(tBase) CType(tBase, ISHGBase)).Where(Function(tBase) UidList.Contains(tBase.MarkupElementId)).ToList()
                If listBase?.Count > 0 Then
                    For Each tBase In listBase
                        graphdoc.GraphObjects.Remove(tBase.Name)
                    Next
                End If
            End If
            ' Drops the session layer, passing True as the second argument, before the released
            ' state of the same header is rebuilt from the database.
            m_GraphDoc.LayerManager.RemoveLayer(m_CurrentLayer.Name, True)

            'Alle releasten Layer und Changes wieder aus der DB laden
            LoadReleasedLayers(headerUid)
            LoadReleasedNewItems(headerUid)
            LoadReleasedChanges(headerUid, listNotFound)
            'Alle OPEN-Changes in DB löschen
            DBLayer.DeleteMarkupItemLayer(m_ds, headerUid, MarkupStates.Open)
        End If

        'Markup deaktivieren
        m_MarkupActive = False
        If m_Eigenschaften IsNot Nothing Then
            m_Eigenschaften.IsMarkupActive = False
        End If
        m_GraphDoc.LayerManager.SetCurrentLayer("ISH")
        m_CurrentLayer.Locked = True
        SetElementReadOnlyState(True)

        PublishChanges()
    End Sub

    ''' <summary>
    ''' Writes the description only while a session is active; otherwise the call does nothing.
    ''' </summary>
    Public Sub UpdateDescription(description As String)
        If m_MarkupActive Then
            DBLayer.UpdateHeaderDescription(m_ds, m_MarkupGUID, description, CInt(UserID))
        End If
    End Sub

    ''' <summary>
    ''' Reopens an existing header for the current drawing. The Gewerk filter comes from the
    ''' header's FILTER_GEWERK_ID column; TryCast turns a DBNull value into Nothing, the same as a
    ''' missing row.
    ''' </summary>
    Public Sub ReOpenMarkup(headerUid As Guid, listNotFound As List(Of String))
        m_MarkupActive = True
        If m_Eigenschaften IsNot Nothing Then
            m_Eigenschaften.IsMarkupActive = True
        End If
        m_MarkupGUID = headerUid
        Dim dt = DBLayer.SelectHeader(m_ds, headerUid)
        m_GewerkIdFilter = If(dt.Rows.Count > 0, TryCast(dt.Rows(0)("FILTER_GEWERK_ID"), String), Nothing)
        ReloadOrCreateMarkupForCurrentDrawing(headerUid, listNotFound)

        SetElementReadOnlyState(False)
        PublishChanges()
    End Sub

    ''' <summary>
    ''' Restores the session's own content for the current drawing. The first matching layer row is
    ''' deserialized into a list whose element 0 is the layer and whose remaining elements are graph
    ''' objects; other rows are ignored. Without a row, a new layer with a new UID is created
    ''' instead.
    ''' </summary>
    Private Sub ReloadOrCreateMarkupForCurrentDrawing(headerUid As Guid, listNotFound As List(Of String))
        Dim graphDoc As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
        Dim dwgName As String = XMLDoc.CurrentXMLDoc.DWGPath
        Dim dwfName As String = DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath)
        Dim dt = DBLayer.SelectLayerByDwgOrDwfName(m_ds, headerUid, dwgName, dwfName)
        If dt?.Rows.Count > 0 Then
            Dim list = DBLayer.DeserialzeLayerData(CType(dt.Rows(0)("DATA"), Byte()))
            m_CurrentLayer = CType(list(0), ISHLayer)
            m_CurrentLayerGUID = CType(dt.Rows(0)("UID"), Guid)
            graphDoc.LayerManager.Layers.Add(list(0), m_CurrentLayer.Name)
            graphDoc.LayerManager.SetCurrentLayer(m_CurrentLayer.Name)
            For i = 1 To list.Count - 1
                Dim tBase As ISHGBase = CType(list(i), ISHGBase)
                ' Notification is suspended while each object is attached to the document and
                ' resumed before it is added to the collection.
                tBase.SuspendAE()
                tBase.Document = graphDoc
                tBase.ResumeAE()
                graphDoc.GraphObjects.Add(tBase, tBase.Name)
            Next
        Else
            m_CurrentLayerGUID = Guid.NewGuid()
            m_CurrentLayer = CreateLayer(graphDoc)
            graphDoc.LayerManager.SetCurrentLayer(m_CurrentLayer.Name)
        End If
        ' Lists are reset after the layer is restored; UpdateNewItems below refills m_NewItems
        ' because the list is no longer Nothing.
        m_Changes = New List(Of MarkupChange)()
        m_NewItems = New List(Of MarkupNewItem)()

        Dim dt2 = DBLayer.SelectNewItemByDwgOrDwfName(m_ds, headerUid, dwgName, dwfName)
        If dt2?.Rows.Count > 0 Then
            UpdateNewItems(dt2, graphDoc)
        End If

        ' Stored changes are reapplied to the drawing and kept in m_Changes. SaveMarkupChanges
        ' writes only changes with an empty ID and assigns that ID before serializing, so reloaded
        ' entries are not inserted as new rows.
        Dim dtChange = DBLayer.SelectChangeByDwgOrDwfName(m_ds, headerUid, dwgName, dwfName, Nothing)
        If dtChange?.Rows.Count > 0 Then
            For Each row In dtChange.Rows
                Dim c As MarkupChange = DBLayer.DeSerializeChangeData(CType(row("DATA"), Byte()))
                UpdateChange(graphDoc, c, listNotFound)
                m_Changes.Add(c)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Switches only icons and group instances of the current drawing; the list is materialized
    ''' with ToList before the objects are changed.
    ''' </summary>
    Private Sub SetElementReadOnlyState([readOnly] As Boolean)
        Dim listBase = XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of Object).Select(Function(tBase) CType(tBase, ISHGBase)).Where(Function(tBase) TypeOf tBase Is ISHGIcon OrElse TypeOf tBase Is ISHGGroupInstance)
        For Each base In listBase.ToList()
            base.IsReadonly = [readOnly]
        Next
    End Sub

    ''' <summary>
    ''' The layer name is "Markup_" plus the local time down to the second, for example
    ''' Markup_20240105_143012 at 14:30:12. The layer is red with draw order 70 and does not inherit
    ''' from its parent.
    ''' </summary>
    Private Function CreateLayer(doc As ISHGDocument) As ISHLayer
        Dim layer As ISHLayer = doc.LayerManager.AddLayer("Markup_" & Now.ToString("yyyyMMdd_HHmmss"), "ISH")
        layer.Color = Color.Red
        layer.DrawOrder = 70
        layer.InheritFromParent = False
        Return layer
    End Function

    ''' <summary>
    ''' Writes the session layer only when its serialized data is longer than one byte; the return
    ''' value tells CloseMarkup whether drawings exist.
    ''' </summary>
    Private Function SaveLayer() As Boolean
        Dim dat = DBLayer.SerializeLayerData(m_CurrentLayer, m_GraphDoc)
        If dat IsNot Nothing AndAlso dat.Length > 1 Then
            DBLayer.InsertUpdateLayer(m_ds, m_CurrentLayerGUID, m_MarkupGUID, GetDWGName(), DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath), m_CurrentLayer.Name, dat, MarkupStates.Open, CShort(UserID))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies the change to the current drawing first, with no not-found list so a missing target
    ''' is not reported, then stores it; only changes without an ID reach the database.
    ''' </summary>
    Public Sub AddChange(Change As MarkupChange)
        UpdateChange(XMLDoc.CurrentXMLDoc.GraphDoc, Change, Nothing)
        If m_Changes Is Nothing Then
            m_Changes = New List(Of MarkupChange)()
        End If
        m_Changes.Add(Change)
        SaveMarkupChanges()
    End Sub

    ''' <summary>
    ''' An item without an ID gets one here, and its graph object is tagged with the same ID as
    ''' MarkupElementId, which keeps it out of UpdateChange's handle fallback.
    ''' </summary>
    Public Sub AddNewItem(newItem As MarkupNewItem)
        If m_NewItems Is Nothing Then
            m_NewItems = New List(Of MarkupNewItem)()
        End If
        If newItem.ID = Guid.Empty Then
            newItem.ID = Guid.NewGuid()
            If newItem.GraphObject IsNot Nothing Then
                newItem.GraphObject.MarkupElementId = newItem.ID.ToString()
            End If
        End If
        m_NewItems.Add(newItem)
        SaveMarkupNewItems()
    End Sub

    ''' <summary>
    ''' Finds the object a change refers to and applies it. An attribute is looked up among the
    ''' attributes of its parent group instance by AcadTag, and the last match wins. Any other
    ''' object is looked up by key first, then by AcadHandle among objects that carry no
    ''' MarkupElementId.
    ''' </summary>
    Private Sub UpdateChange(Doc As ISHGDocument, Change As MarkupChange, listNotFound As List(Of String))
        Dim target As ISHGBase = Nothing
        If TypeOf Change.GraphObject Is ISHGAttribute Then
            Dim attribute = CType(Change.GraphObject, ISHGAttribute)
            Dim parentBase = DirectCast(Doc.GraphObjects(attribute.ParentElementName), ISHGGroupInstance)
            If parentBase IsNot Nothing Then
                For Each at In parentBase.Attributes
                    If at.AcadTag = attribute.AcadTag Then
                        target = at
                    End If
                Next
            End If
        Else
            target = DirectCast(Doc.GraphObjects(Change.GraphObject.GetKey()), ISHGBase)
            If target Is Nothing AndAlso Change.GraphObject.AcadHandle IsNot Nothing Then 'versuche 2.Plan, 1.Block
                For Each tBase As ISHGBase In Doc.GraphObjects
                    If Change.GraphObject.AcadHandle = tBase.AcadHandle AndAlso tBase.MarkupElementId = String.Empty Then
                        target = tBase
                        Exit For
                    End If
                Next
            End If
            ' Missing targets are reported only when a list is passed and the change is not a
            ' deletion; groups are never reported.
            If Not Change.IsDeleted AndAlso target Is Nothing AndAlso listNotFound IsNot Nothing Then
                If Change.GraphObject?.GraphObjectType = GraphObjectType.enuIshGraphGroup Then
                Else
                    listNotFound.Add($"Element wurde nicht in Plan gefunden - Handle: {Change.GraphObject.AcadHandle}, LayerName: {Change.GraphObject.AcadLayer}, BlockName: {Change.GraphObject.BlockName}, Elementname: {Change.GraphObject.Name}, ID: {Change.ID}")
                End If
            End If
        End If

        If target IsNot Nothing Then
            target.SuspendAE()
            ' Only the first matching branch runs. A Nothing PropertyName compares equal to
            ' String.Empty in VB, so a rotate change built with MarkupChange(item) skips the
            ' theme-field branch. A grip move has NewPosition set, so it takes the position
            ' branch, which also sets rotation.
            If Change.PropertyName <> String.Empty Then
                Dim themefields As ThemeFieldValCollection = CType(target.AttachedObjects, ISHGraphNode).ThemeFieldValColl
                themefields(Change.PropertyName) = CStr(Change.NewValue)
            ElseIf Change.NewPosition IsNot Nothing Then
                target.X = Change.NewPosition.X
                target.Y = Change.NewPosition.Y
                target.Z = Change.NewPosition.Z
                target.Rotation = Change.NewRotation
            ElseIf Change.OldRotation <> Change.NewRotation Then
                target.Rotation = Change.NewRotation
            ElseIf Change.IsDeleted Then
                Doc.GraphObjects.Remove(target.Name)
            ElseIf Change.GraphObject IsNot Nothing Then
                If Change.GraphObject.RKVId <> target.RKVId Then
                    '=== Ändere RKVID
                    target.RKVId = Change.GraphObject.RKVId
                End If
            End If
            ' Group instances redraw their attribute texts and the DWF view is refreshed after
            ' every applied change.
            If TypeOf target Is ISHGGroupInstance Then
                CType(target, ISHGGroupInstance).RefreshAttributeValues()
                PlugInManager.Instance.RefreshDWFView()
            End If
            target.ResumeAE()
        End If
    End Sub

    ''' <summary>
    ''' Returns True whenever the list has entries, even if every entry was written earlier, which
    ''' is how CloseMarkup tells that changes exist.
    ''' </summary>
    Private Function SaveMarkupChanges() As Boolean
        If m_Changes IsNot Nothing AndAlso m_Changes.Count > 0 Then
            For Each Change In m_Changes
                If Change.ID = Guid.Empty Then
                    Change.ID = Guid.NewGuid()
                    Dim dat = DBLayer.SerializeItemData(Change)
                    DBLayer.InsertUpdateChange(m_ds, Change.ID, m_MarkupGUID, GetDWGName(), DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath), m_CurrentLayer.Name, dat, MarkupStates.Open, CShort(UserID))
                End If
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unlike changes, every new item is serialized and written again on each call, so later
    ''' theme-field edits to a new item reach its row.
    ''' </summary>
    Private Function SaveMarkupNewItems() As Boolean
        If m_NewItems IsNot Nothing AndAlso m_NewItems.Count > 0 Then
            For Each newItem In m_NewItems
                If newItem.ID = Guid.Empty Then
                    newItem.ID = Guid.NewGuid()
                End If
                Dim dat = DBLayer.SerializeItemData(newItem)
                DBLayer.InsertUpdateNewItem(m_ds, newItem.ID, m_MarkupGUID, GetDWGName(), DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath), m_CurrentLayer.Name, dat, MarkupStates.Open, CShort(UserID))
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' When the XMLDoc has no DWG path, the DWG name is looked up through the first object whose
    ''' GewerkID is 49, using its RKVId. If there is no such object, the empty path is returned.
    ''' </summary>
    Private Function GetDWGName() As String
        Dim dwgName As String = XMLDoc.CurrentXMLDoc.DWGPath
        If dwgName = String.Empty Then
            Dim listBase = XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of Object).Select(Function(base) CType(base, ISHGBase)).Where(Function(base) base.GewerkID = 49).Take(1)
            If listBase IsNot Nothing AndAlso listBase.Count > 0 Then
                dwgName = DBLayer.SelectDwgNameFromItemsArea(m_ds, listBase(0).RKVId, listBase(0).GewerkID)
            End If
        End If
        Return dwgName
    End Function

    ''' <summary>
    ''' Without a header UID, layers of all headers for this drawing are read; with one, only that
    ''' header's layers are. Only rows in state RELEASED, REVIEW or FIXED are shown.
    ''' </summary>
    Private Sub LoadReleasedLayers(Optional headerUID As Guid? = Nothing)
        Dim dwgName As String = XMLDoc.CurrentXMLDoc.DWGPath
        Dim dwfName As String = DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath)
        Dim dt = If(headerUID.HasValue, DBLayer.SelectLayerByDwgOrDwfName(m_ds, headerUID.Value, dwgName, dwfName), DBLayer.SelectLayerByDwgOrDwfName(m_ds, dwgName, dwfName))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim dtView = New DataView(dt, "STATE='RELEASED' OR STATE='REVIEW' OR STATE='FIXED'", "", DataViewRowState.CurrentRows)
            Dim g As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
            g.SuspendAE()
            For Each row In dtView

                Dim data As ArrayList = DBLayer.DeserialzeLayerData(CType(row("DATA"), Byte()))
                ' Element 0 of the deserialized list is the layer; it is drawn at order 90 and
                ' locked. Every further element is a graph object tagged with the row UID and made
                ' read-only.
                g.LayerManager.Layers.Add(data(0), CType(data(0), ISHLayer).Name)
                Dim layer As ISHLayer = DirectCast(g.LayerManager.Layers(CType(data(0), ISHLayer).Name), ISHLayer)
                layer.DrawOrder = 90
                CType(data(0), ISHLayer).Locked = True
                For i = 1 To data.Count - 1
                    Dim tBase As ISHGBase
                    tBase = CType(data(i), ISHGBase)
                    tBase.MarkupElementId = row("UID").ToString()
                    tBase.IsReadonly = True
                    tBase.SuspendAE()
                    tBase.Document = g
                    tBase.ResumeAE()
                    g.GraphObjects.Add(tBase, tBase.Name)
                Next
            Next
            g.ResumeAE()
        End If
    End Sub

    ''' <summary>
    ''' Replays released, review and fixed changes onto the drawing without adding them to
    ''' m_Changes, so they are never saved again as part of the running session.
    ''' </summary>
    Private Sub LoadReleasedChanges(headerUID As Guid?, listNotFound As List(Of String))
        Dim dwgName As String = XMLDoc.CurrentXMLDoc.DWGPath
        Dim dwfName As String = DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath)
        Dim state() As String = {MarkupStates.Released, MarkupStates.Review, MarkupStates.Fixed}
        Dim dt As DataTable
        If headerUID.HasValue Then
            dt = DBLayer.SelectChangeByDwgOrDwfName(m_ds, headerUID.Value, dwgName, dwfName, state)
        Else
            dt = DBLayer.SelectChangeByDwgOrDwfName(m_ds, dwgName, dwfName, state)
        End If
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim g As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
            For Each row In dt.Rows
                Dim c As MarkupChange = DBLayer.DeSerializeChangeData(CType(row("DATA"), Byte()))
                UpdateChange(g, c, listNotFound)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Filters new-item rows to the same three states as LoadReleasedLayers, with document
    ''' notification suspended while they are added.
    ''' </summary>
    Private Sub LoadReleasedNewItems(Optional headerUID As Guid? = Nothing)
        Dim dwgName As String = XMLDoc.CurrentXMLDoc.DWGPath
        Dim dwfName As String = DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath)
        Dim dt As DataTable
        If headerUID.HasValue Then
            dt = DBLayer.SelectNewItemByDwgOrDwfName(m_ds, headerUID.Value, dwgName, dwfName)
        Else
            dt = DBLayer.SelectNewItemByDwgOrDwfName(m_ds, dwgName, dwfName)
        End If
        If dt?.Rows.Count > 0 Then
            Dim dtView = New DataView(dt, "STATE='RELEASED' OR STATE='REVIEW' OR STATE='FIXED'", "", DataViewRowState.CurrentRows)
            Dim doc As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
            doc.SuspendAE()
            UpdateNewItems(dtView.ToTable(), doc)
            doc.ResumeAE()
        End If
    End Sub

    ''' <summary>
    ''' Each row is deserialized into a MarkupNewItem. A missing block definition, layer (created
    ''' with draw order 98) or theme is registered first, then the object is tagged with the row
    ''' UID, made read-only and added. The item joins m_NewItems only when that list exists.
    ''' </summary>
    Private Sub UpdateNewItems(dtNewItems As DataTable, doc As ISHGDocument)
        If dtNewItems?.Rows.Count > 0 Then
            For Each row In dtNewItems.Rows
                Dim item As MarkupNewItem = DBLayer.DeSerializeChangeData(CType(row("DATA"), Byte()))
                item.GraphObject.SuspendAE()
                If item.Definition IsNot Nothing AndAlso Not doc.GeomGroupDefinitions.ContainsKey(item.Definition.Name) Then
                    doc.GeomGroupDefinitions.Add(item.Definition, item.Definition.Name)
                End If
                If Not doc.LayerManager.AllLayers.ContainsKey(item.GraphObject.LayerName) Then
                    Dim layer = doc.LayerManager.AddLayer(item.GraphObject.LayerName)
                    layer.InheritFromParent = False
                    layer.DrawOrder = 98
                End If
                If item.Theme IsNot Nothing Then
                    If Not XMLDoc.MainXMLDoc.Themes.ContainsKey(item.Theme.ThemeName) Then
                        XMLDoc.MainXMLDoc.Themes.Add(item.Theme, item.Theme.ThemeName)
                    End If
                End If
                item.GraphObject.MarkupElementId = row("UID").ToString()
                item.GraphObject.Document = doc
                item.GraphObject.IsReadonly = True
                doc.GraphObjects.Add(item.GraphObject, item.GraphObject.Name)
                item.GraphObject.ResumeAE()
                item.GraphObject = CType(doc.GraphObjects(item.GraphObject.Name), ISHGBase) 'Objektvariablen mit dem GraphObj aus der DocCollection auffüllen, damit ThemeFieldValueChanged gefeuert wird (bei Eigenschaften ändern)
                If m_NewItems IsNot Nothing Then m_NewItems.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Called when the current XMLDoc changes. It stores the change date and user, binds m_GraphDoc
    ''' and the engine command handler, and replays all released markup for the drawing. If a
    ''' session is active, it then restores that session's own layer and items.
    ''' </summary>
    Public Sub XMLDocChanged(CurrXMLDoc As XMLDoc)
        m_AEDate = CurrXMLDoc.AEDateTime
        m_AEUser = CurrXMLDoc.AEUser
        m_GraphDoc = XMLDoc.CurrentXMLDoc.GraphDoc
        Dim f As New ISHGDocument.CommandCommitAbort(AddressOf OnEngineCommandExecuted)
        m_GraphDoc.SetCommandCommitAbortEventHandler(f)
        AddHandler m_GraphDoc.LayerManager.CurrentLayerChangedEvent, AddressOf OnCurrentLayerChanged
        Dim listNotFound As New List(Of String)()
        LoadReleasedLayers()
        LoadReleasedNewItems()
        LoadReleasedChanges(Nothing, listNotFound)
        ' Targets that were not found are logged only when the session flag
        ' DrawingExport_AutoExport is set; otherwise the user sees a warning listing them.
        If listNotFound.Count > 0 Then
            Dim autoExport = SessionService.Get("DrawingExport_AutoExport", False)
            Dim msg As String = "Einige Markupänderungen konnten im aktuellen Plan nicht gefunden werden." & vbNewLine & String.Join(vbNewLine, listNotFound.ToArray())
            If CBool(autoExport) Then
                LogHandler.LogWarn(GetType(Markup), msg)
            Else
                LogHandler.ShowWarn(GetType(Markup), msg, "Markup...", Nothing)
            End If
        End If
        If m_MarkupActive Then
            ReloadOrCreateMarkupForCurrentDrawing(m_MarkupGUID, Nothing)
            SetElementReadOnlyState(False)
        End If
    End Sub

    ''' <summary>
    ''' Turns committed engine commands into markup records while a session is active. ElseIf stops
    ''' at the first matching branch, so the order below decides which record is made.
    ''' </summary>
    Private Sub OnEngineCommandExecuted(sender As Object, e As CommandCommitAbortEventArgs)
        If m_MarkupActive Then
            ' Committed copies become new items. A copied group instance carries its block
            ' definition when the document has one, so UpdateNewItems can register it again on
            ' reload.
            If e.CommandText = ISHGDocument.DrawCommands.Copy AndAlso e.RealCommandText = ISHGDocument.DrawCommands.Commit Then
                If TypeOf e.CommandObj Is ArrayList Then
                    Dim lst = CType(e.CommandObj, ArrayList)
                    For Each item As ISHGBase In lst
                        Dim theme As ISHTheme = Nothing
                        Dim dwgName = XMLDoc.CurrentXMLDoc.DWGPath
                        If item.AttachedObjects IsNot Nothing AndAlso TypeOf item.AttachedObjects Is ISHGraphNode Then
                            theme = CType(item.AttachedObjects, ISHGraphNode).Theme
                        End If

                        If item.GraphObjectType = GraphObjectType.enuIshGraphGroupInstance Then
                            Dim inst = CType(item, ISHGGroupInstance)
                            Dim def As ISHGGroupDefinition = Nothing
                            If inst.Document IsNot Nothing AndAlso inst.Document.GeomGroupDefinitions.ContainsKey(inst.BlockName) Then
                                def = CType(inst.Document.GeomGroupDefinitions(inst.BlockName), ISHGGroupDefinition)
                            End If
                            Dim newItem = New MarkupNewItem(inst, def, dwgName, theme)
                            Instance.AddNewItem(newItem)
                            Instance.PublishChanges(newItem.GraphObject)
                        Else
                            Dim newItem = New MarkupNewItem(item, Nothing, dwgName, theme)
                            Instance.AddNewItem(newItem)
                            Instance.PublishChanges(newItem.GraphObject)
                        End If

                    Next
                End If
            ElseIf e.CommandObj IsNot Nothing AndAlso TypeOf e.CommandObj Is ISHGBase AndAlso IsNewItem(CType(e.CommandObj, ISHGBase)) Then
            ElseIf TypeOf e.CommandObj Is ISHGBase AndAlso Not AllowGewerkIdChange(CStr(CType(e.CommandObj, ISHGBase).GewerkID)) Then
            ElseIf e.CommandText = ISHGDocument.DrawCommands.GripPointMove AndAlso e.RealCommandText = ISHGDocument.DrawCommands.Commit Then
                If TypeOf e.CommandObj Is ISHGIcon OrElse TypeOf e.CommandObj Is ISHGGroupInstance Then
                    Dim item As ISHGBase = CType(e.CommandObj, ISHGBase)
                    If TypeOf e.CommandObj Is ISHGGroupInstance AndAlso TypeOf CType(CType(e.CommandArgs, Object())(0), ISHGGripPoint).Tag Is ISHGAttribute Then
                        item = CType(CType(CType(e.CommandArgs, Object())(0), ISHGGripPoint).Tag, ISHGBase)
                    End If
                    Dim newPos As New ISHPoint(item.X, item.Y, item.Z, item.Rotation)
                    Dim c = New MarkupChange(item, Nothing, Nothing, Nothing, m_OldPos, newPos)
                    c.OldRotation = item.Rotation
                    c.NewRotation = item.Rotation
                    AddChange(c)
                End If
            ElseIf e.CommandText = ISHGDocument.DrawCommands.Abort AndAlso e.RealCommandText = ISHGDocument.DrawCommands.GripPointMove Then
                Dim item As ISHGBase = CType(e.CommandObj, ISHGBase)
                If CType(e.CommandArgs, Object()) IsNot Nothing AndAlso CType(e.CommandArgs, Object()).Length > 0 AndAlso TypeOf CType(CType(e.CommandArgs, Object())(0), ISHGGripPoint).Tag Is ISHGAttribute Then
                    Dim att As ISHGAttribute = CType(CType(CType(e.CommandArgs, Object())(0), ISHGGripPoint).Tag, ISHGAttribute)
                    m_OldPos = New ISHPoint(att.X, att.Y)
                Else
                    m_OldPos = New ISHPoint(item.X, item.Y)
                End If
            ElseIf e.RealCommandText = ISHGDocument.DrawCommands.Commit AndAlso e.CommandText = ISHGDocument.DrawCommands.Rotate Then
                Dim item As ISHGBase = CType(e.CommandObj, ISHGBase)
                Dim change = New MarkupChange(item)
                change.NewRotation = item.Rotation
                change.OldRotation = item.Rotation - CDbl(CType(e.CommandArgs, Object())(0))
                AddChange(change)
            ElseIf e.RealCommandText = ISHGDocument.DrawCommands.Commit AndAlso e.CommandText = ISHGDocument.DrawCommands.BeforeDelete Then
                Dim lst = CType(e.CommandObj, ArrayList)
                For Each item In lst
                    If IsNewItem(CType(item, ISHGBase)) Then
                        Dim newItem = GetNewItem(CType(item, ISHGBase))
                        ' Only items that already got an ID have a database row to delete.
                        ' Items without an ID stay in m_NewItems. An attribute of a new item
                        ' finds no item here, and its item stays.
                        If newItem IsNot Nothing AndAlso newItem.ID <> Guid.Empty Then
                            DBLayer.DeleteMarkupItemLayer(m_ds, newItem.ID)
                            m_NewItems.Remove(newItem)
                        End If
                    Else
                        Dim change As New MarkupChange(CType(item, ISHGBase))
                        change.IsDeleted = True
                        AddChange(change)
                    End If
                Next
            ElseIf e.RealCommandText <> ISHGDocument.DrawCommands.Commit Then
                SaveLayer()
            End If
        End If
    End Sub

    Private Function AllowGewerkIdChange(gewerkId As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' An attribute counts as new when its parent is a new item. Objects are compared by reference,
    ''' and any exception, such as iterating m_NewItems while it is Nothing, yields False.
    ''' </summary>
    Private Function IsNewItem(base As ISHGBase) As Boolean
        Try
            Dim tmp As ISHGBase = base
            If TypeOf base Is ISHGAttribute Then
                tmp = CType(base, ISHGAttribute).Parent
            End If
            For Each newItem In m_NewItems
                If newItem.GraphObject Is tmp Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

    Private Function GetNewItem(base As ISHGBase) As MarkupNewItem
        Try
            For Each newItem In m_NewItems
                If newItem.GraphObject Is base Then
                    Return newItem
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Private Sub OnCurrentLayerChanged(layer As ISHLayer)
    End Sub

    ''' <summary>
    ''' Reacts to edits made in the property grid, applying them to every selected object except
    ''' groups. It refreshes RKVId and HID first. For new items it writes the value into the theme
    ''' field and rewrites all items; for other objects it records and publishes a change.
    ''' </summary>
    Private Sub ISHPropertyGrid_PropertyValueChanged(sender As Object, e As ISHPropertyGrid.ISHPropertyValueChangedEventArgs)
        If m_MarkupActive AndAlso e.OldValue <> e.NewValue Then
            If XMLDoc.CurrentXMLDoc IsNot Nothing Then
                If Not XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count < 1 Then
                    For Each item As ISHGBase In XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects
                        If item.GraphObjectType <> GraphObjectType.enuIshGraphGroup Then
                            SetRkvIdOrHIDBaseProperties(item)

                            If Not IsNewItem(item) Then
                                Dim change = New MarkupChange(item, e.PropertyName, e.OldValue, e.NewValue, Nothing, Nothing)
                                AddChange(change)
                                PublishChanges(item)
                            Else
                                CType(item.AttachedObjects, ISHGraphNode).ThemeFieldValColl.Item(e.PropertyName) = CStr(e.NewValue)
                                SaveMarkupNewItems()
                            End If
                            If Not m_ITR_ValueChanging Then ITR_PropertyValueChanged(item.Name, e.PropertyName, e.NewValue)
                            If TypeOf item Is ISHGGroupInstance Then
                                CType(item, ISHGGroupInstance).RefreshAttributeValues()
                                PlugInManager.Instance.RefreshDWFView()
                            End If
                        End If
                    Next
                End If
            End If
            ' Marked handled whenever a session is active and the values differ, even when no
            ' document is open.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sender is the changed property, and its CallerClass is the graph node that leads to the
    ''' graph object. A change is recorded when the old value's text differs from the new value or
    ''' the new value is Nothing. A null old value counts as empty text.
    ''' </summary>
    Private Sub GlobalThemeFieldValueChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Try
            If m_MarkupActive AndAlso XMLDoc.CurrentXMLDoc IsNot Nothing Then
                Dim pr As cISHProperty = CType(sender, cISHProperty)
                Dim b As ISHGBase = CType(pr.CallerClass, ISHGraphNode).GElement
                Dim newVal = CType(b.AttachedObjects, ISHGraphNode).ThemeFieldValues(e.PropertyName)
                SetRkvIdOrHIDBaseProperties(b)

                If Not IsNewItem(b) Then
                    Dim oldVal = pr.OldValue
                    Dim strOldVal As String = String.Empty
                    If oldVal IsNot Nothing Then
                        strOldVal = oldVal.ToString()
                    End If
                    If strOldVal <> newVal OrElse newVal Is Nothing Then
                        Dim change = New MarkupChange(b, e.PropertyName, strOldVal, newVal, Nothing, Nothing)
                        AddChange(change)
                        PublishChanges(b)
                    End If
                Else
                    CType(b.AttachedObjects, ISHGraphNode).ThemeFieldValColl.Item(e.PropertyName) = CType(newVal, String)
                    SaveMarkupNewItems()
                End If
                If Not m_ITR_ValueChanging Then ITR_PropertyValueChanged(b.Name, e.PropertyName, newVal)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(Markup), "Fehler beim behandeln einer Eigenschaftsänderung: " & e.PropertyName, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the configuration row for the object's GewerkID and ConfigId. OBJECT_IDVAR and
    ''' OBJECT_IDVAR_HID name the theme fields holding the RKVId and the HID. For example, with
    ''' OBJECT_IDVAR "X" and theme field X holding "123", RKVId becomes "123". Empty or absent names
    ''' leave the value unchanged.
    ''' </summary>
    Private Sub SetRkvIdOrHIDBaseProperties(base As ISHGBase)
        Dim dt As DataTable = DBLayer.SelectRKVConfigIDVars(m_ds, base.GewerkID, base.ConfigId)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim graphNode = CType(base.AttachedObjects, ISHGraphNode)
            If graphNode IsNot Nothing Then
                Dim idVar As String = dt.Rows(0)("OBJECT_IDVAR").ToString()
                Dim idVar_HID As String = dt.Rows(0)("OBJECT_IDVAR_HID").ToString()
                If idVar <> String.Empty AndAlso graphNode.ThemeFieldValColl.AllKeys.Contains(idVar) Then
                    base.RKVId = graphNode.ThemeFieldValColl(idVar)
                End If
                If idVar_HID <> String.Empty AndAlso graphNode.ThemeFieldValColl.AllKeys.Contains(idVar_HID) Then
                    base.HID = graphNode.ThemeFieldValColl(idVar_HID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless a "BaseObjectData" provider is registered. Otherwise it publishes the
    ''' single object, then sends the two information notifications "Eigenschaftenfärbung" and
    ''' "Beschriften" from "Markup".
    ''' </summary>
    Public Sub PublishChanges(base As ISHGBase)
        If PlugInManager.Instance.ElementsDataProviders.ContainsKey("BaseObjectData") Then
            Dim blc As IElementsDataProvider = PlugInManager.Instance.ElementsDataProviders("BaseObjectData")
            Dim baseList As New List(Of ISHGBase) From {
                base
            }
            blc.PublishData(baseList)
            PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "Markup", Nothing, Nothing)
            PlugInManager.Instance.PublishInformation("Beschriften", "Markup", Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Same as the overload above but publishes the whole current XMLDoc.
    ''' </summary>
    Public Sub PublishChanges()
        'Publish Changes for all OpenLayer
        If PlugInManager.Instance.ElementsDataProviders.ContainsKey("BaseObjectData") Then
            Dim blc As IElementsDataProvider = PlugInManager.Instance.ElementsDataProviders("BaseObjectData")
            blc.PublishAll(XMLDoc.CurrentXMLDoc)
            PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "Markup", Nothing, Nothing)
            PlugInManager.Instance.PublishInformation("Beschriften", "Markup", Nothing, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Strips two extensions and appends ".dwf" in the same folder. "plans\a.dwf.xml" becomes
    ''' "a.dwf", then "a", and gives "plans\a.dwf"; a single extension, as in "plans\a.xml", gives
    ''' "plans\a.dwf" as well.
    ''' </summary>
    Public Shared Function DwfFileNameFromPath(filePath As String) As String
        Return Path.Combine(Path.GetDirectoryName(filePath), Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(filePath)) & ".dwf")
    End Function

#Region "Interaktionsreportgenerator"
    ''' <summary>
    ''' Reapplies the current read-only state and handler to the report collection whenever reports
    ''' are added or removed.
    ''' </summary>
    Private Sub ITR_ThemeReportsChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        ITR_MarkupActive(MarkupActive)
    End Sub

    ''' <summary>
    ''' Reports are editable only while a session is active. The handler is removed before it is
    ''' added, so repeated calls leave each report with one subscription.
    ''' </summary>
    Private Sub ITR_MarkupActive(isActive As Boolean)
        For Each itr In PlugInManager.Instance.ThemeReports
            itr.IsReadOnly = Not isActive
            RemoveHandler itr.ThemeReportValueChanged, AddressOf ITR_ThemeReportValueChanged
            AddHandler itr.ThemeReportValueChanged, AddressOf ITR_ThemeReportValueChanged
        Next
    End Sub

    ''' <summary>
    ''' Copies a report edit into the graph objects. Each row's op_elementname is matched to an
    ''' object name without regard to case, and the column named e.Name is written. The flag keeps
    ''' the resulting change events from echoing back. The event is then forwarded to every other
    ''' report, even when it had no rows.
    ''' </summary>
    Private Sub ITR_ThemeReportValueChanged(sender As Object, e As ThemeReportValueChangedEventArgs)
        If e.Rows IsNot Nothing AndAlso e.Rows.Count > 0 Then
            m_ITR_ValueChanging = True
            For Each row As DataRow In e.Rows
                If row.Table.Columns.Contains("op_elementname") Then
                    Dim name = row("op_elementname").ToString()
                    Dim base = From tBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of Object).Select(Function(b) CType(b, ISHGBase)).Where(Function(b) b.Name.ToLower = name.ToLower)
                    If base.Count > 0 Then
                        Dim graphNode As ISHGraphNode = CType(base(0).AttachedObjects, ISHGraphNode)
                        graphNode.ThemeFieldValues(e.Name) = row.Item(e.Name)
                    End If
                End If
            Next
            m_ITR_ValueChanging = False
        End If
        For Each itr In PlugInManager.Instance.ThemeReports
            If Not itr.Equals(sender) Then
                itr.OnThemeReportValueChanged(sender, e)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Broadcasts an object property change to all theme reports, with this Markup instance as
    ''' sender.
    ''' </summary>
    Private Sub ITR_PropertyValueChanged(elementId As String, name As String, value As Object)
        Dim e As New ThemeReportPropertiesValueChangedEventArgs(elementId, name, value)
        For Each itr In PlugInManager.Instance.ThemeReports
            itr.OnPropertiesValueChanged(Me, e)
        Next
    End Sub
#End Region
End Class
