Imports System.Windows.Forms
Imports ISH
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.Utilites
Imports ISH.XMLStructure
Imports ISH.XMLStructure.ISHTypeDescriptor
Imports ISH.XMLStructure.XMLDocument

''' <summary>Markup.Instance driven as the host drives it, on drawings made by OpenDrawing.</summary>
Public Class MarkupSessionTests
    Implements IDisposable

    Private Class RecordingProvider
        Implements IElementsDataProvider

        Public ReadOnly Published As New List(Of Object)

        Public Sub PublishData(elements As List(Of ISHGBase)) Implements IElementsDataProvider.PublishData
            Published.AddRange(elements)
        End Sub

        Public Sub PublishAll(document As XMLDoc) Implements IElementsDataProvider.PublishAll
            Published.Add(document)
        End Sub
    End Class

    ''' <summary>
    ''' HostDataSource creates the project only once, so every test shares one database. Earlier
    ''' tests' rows stay in it, which is why every query here filters by a header GUID.
    ''' </summary>
    Private ReadOnly m_ds As ISHDataSource = HostDataSource

    ''' <summary>
    ''' Clears what a test may have left on singletons: an open session, registered reports and
    ''' providers, and the auto-export flag that the XMLDocChanged test switches on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Markup.Instance.MarkupActive = False
        PlugInManager.Instance.ThemeReports.Clear()
        PlugInManager.Instance.ElementsDataProviders.Clear()
        SessionService.Set("DrawingExport_AutoExport", False)
    End Sub

    Private Shared Function Element(Of T As ISHGBase)(doc As XMLDoc, name As String) As T
        Return CType(doc.GraphDoc.GraphObjects(name), T)
    End Function

    ''' <summary>
    ''' Assumes the element carries an ISHGraphNode. Any other attached object makes the cast fail.
    ''' </summary>
    Private Shared Function Field(element As ISHGBase, name As String) As String
        Return CType(element.AttachedObjects, ISHGraphNode).ThemeFieldValColl(name)
    End Function

    ''' <summary>The user drags the element's grip (or its attribute's) to a new place.</summary>
    Private Shared Sub GripMove(doc As XMLDoc, element As ISHGBase, x As Double, y As Double, Optional grip As ISHGBase = Nothing)
        ' With no grip given, the element's own grip is moved. When an attribute is passed, the
        ' change is recorded on the attribute: G1_A goes from (11, 11) to (20, 21).
        grip = If(grip, element)
        Dim args = New Object() {New ISHGGripPoint With {.Tag = grip}}
        ' The same args array is raised before and after the coordinates change. The recorded
        ' change then holds the position before and after the move, e.g. S1 from "0; 0; 0" to "3;
        ' 4; 0".
        doc.GraphDoc.RaiseCommand("Abort", "GripPointMove", element, args)
        grip.X = x
        grip.Y = y
        doc.GraphDoc.RaiseCommand("GripPointMove", "Commit", element, args)
    End Sub

    ''' <summary>The user draws a polyline on the markup layer, which ends in a non-commit command.</summary>
    Private Shared Function Draw(doc As XMLDoc, name As String) As ISHGPolyLine
        Dim line = WithNode(New ISHGPolyLine With {.Name = name, .LayerName = Markup.Instance.CurrentLayer.Name, .Document = doc.GraphDoc})
        doc.GraphDoc.GraphObjects.Add(line, name)
        doc.GraphDoc.RaiseCommand("Polyline", "Polyline", line, Nothing)
        Return line
    End Function

    Private Shared Function Copy(doc As XMLDoc, source As ISHGBase, name As String) As ISHGBase
        ' The copy is placed one unit right and up from its source. The "Copy"/"Commit" command
        ' records it as a new item (IS_NEW), not as a change.
        Dim element = Icon(name, source.X + 1, source.Y + 1)
        element.Document = doc.GraphDoc
        doc.GraphDoc.GraphObjects.Add(element, name)
        doc.GraphDoc.RaiseCommand("Copy", "Commit", New ArrayList From {element}, Nothing)
        Return element
    End Function

    ''' <summary>
    ''' Returns the header's layer-table rows whose given flag column (IS_CHANGE or IS_NEW) is true,
    ''' ordered by SORT_NUMBER and deserialized back into markup objects.
    ''' </summary>
    Private Function Stored(headerUid As Guid, flag As String) As List(Of Object)
        Return DBLayer.SelectLayer(m_ds, headerUid).Rows.Cast(Of DataRow)().Where(Function(r) CBool(r(flag))).
            OrderBy(Function(r) r("SORT_NUMBER")).Select(Function(r) DBLayer.DeSerializeChangeData(r("DATA"))).ToList()
    End Function

    ''' <summary>
    ''' Lists the distinct STATE values of the header row followed by its layer rows, in the order
    ''' each first appears.
    ''' </summary>
    Private Function States(headerUid As Guid) As String()
        Return Rows(DBLayer.SelectHeader(m_ds, headerUid), "STATE").Concat(Rows(DBLayer.SelectLayer(m_ds, headerUid), "STATE")).Distinct().ToArray()
    End Function

    <Fact>
    Public Sub CreateMarkup_OpensALayerAHeaderAndEditableElements()
        Dim doc = OpenDrawing()
        Dim report As New ThemeReport()
        PlugInManager.Instance.ThemeReports.Add(report)
        For Each element As ISHGBase In doc.GraphDoc.GraphObjects
            ' Every element starts read-only, so the check that follows shows which ones
            ' CreateMarkup makes editable.
            element.IsReadonly = True
        Next
        Markup.Instance.CreateMarkup(doc, "Begehung")

        Dim layer = doc.GraphDoc.LayerManager.CurrentLayer
        Assert.StartsWith("Markup_", layer.Name)
        Assert.Equal("ISH", layer.ParentName)
        Assert.Same(layer, Markup.Instance.CurrentLayer)
        Dim header = DBLayer.SelectHeader(m_ds, Markup.Instance.MarkupGUID).Rows(0)
        ' The header row records state OPEN, the description, and the current user's name and ID 7
        ' as set in TestHost.
        Assert.Equal({"OPEN", "Begehung", "Anna Muster", "7"}, {header("STATE"), header("DESCRIPTION"), header("USERNAME"), header("CRUID").ToString()})
        ' S1, G1 and S2 become editable, while the polyline P1 stays read-only.
        Assert.Equal({False, False, False, True}, {"S1", "G1", "S2", "P1"}.Select(Function(n) Element(Of ISHGBase)(doc, n).IsReadonly))
        Assert.False(report.IsReadOnly)
        Assert.True(ISHPropertyGrid.Instance("Eigenschaften").IsMarkupActive)
    End Sub

    <Fact>
    Public Sub Recording_StoresEachKindOfChangeUnderTheHeader()
        Dim doc = OpenDrawing()
        Dim sender As New ThemeReport()
        Dim other As New ThemeReport()
        PlugInManager.Instance.ThemeReports.Add(sender)
        PlugInManager.Instance.ThemeReports.Add(other)
        Markup.Instance.CreateMarkup(doc, "Aufnahme")
        Dim h = Markup.Instance.MarkupGUID
        Dim s1 = Element(Of ISHGIcon)(doc, "S1")
        Dim s2 = Element(Of ISHGIcon)(doc, "S2")
        Dim g1 = Element(Of ISHGGroupInstance)(doc, "G1")
        Dim grid = ISHPropertyGrid.Instance("Eigenschaften")

        ' The six actions below each record one change, stored in this order: a position, an
        ' attribute position, a rotation, a grid edit, a direct node edit and a report edit.
        GripMove(doc, s1, 3, 4)
        GripMove(doc, g1, 20, 21, g1.Attributes(0))
        ' Rotation is set to 90 before the commit passes 30. The stored old rotation is 60, i.e.
        ' 90 − 30, so the old value is derived from the current value minus the committed angle.
        s2.Rotation = 90
        doc.GraphDoc.RaiseCommand("Rotate", "Commit", s2, New Object() {30.0})
        s2.SelectMe(False)
        Assert.True(grid.ChangeValue("NR", "S2", "S2a"))
        ' A node field written directly is recorded too. Its old value is "" because P1 was built
        ' without an NR field.
        CType(Element(Of ISHGBase)(doc, "P1").AttachedObjects, ISHGraphNode).ThemeFieldValues("NR") = "P1a"
        Dim table As New DataTable()
        table.Columns.Add("op_elementname")
        table.Columns.Add("NR")
        ' The row names the element "t1", and the change is recorded on T1.
        Dim fromReport As New ThemeReportValueChangedEventArgs("NR", {table.Rows.Add("t1", "Tür 7")})
        ' The change is passed on to the other report but not back to the sender. The other report
        ' also receives two properties-changed events.
        sender.ChangeValue(fromReport)

        Dim changes = Stored(h, "IS_CHANGE").Cast(Of MarkupChange)().ToList()
        Assert.Equal({"S1", "G1_A", "S2", "S2", "P1", "T1"}, changes.Select(Function(c) c.GraphObject.Name))
        Assert.Equal({"0; 0; 0", "3; 4; 0"}, {changes(0).OldPosition.ToString(), changes(0).NewPosition.ToString()})
        Assert.IsType(Of ISHGAttribute)(changes(1).GraphObject)
        Assert.Equal({"11; 11; 0", "20; 21; 0"}, {changes(1).OldPosition.ToString(), changes(1).NewPosition.ToString()})
        Assert.Equal({60.0, 90.0}, {changes(2).OldRotation, changes(2).NewRotation})
        Assert.Equal({"NR", "S2", "S2a", "", "P1a", "", "Tür 7"}, {changes(3).PropertyName, changes(3).OldValue, changes(3).NewValue, changes(4).OldValue, changes(4).NewValue, changes(5).OldValue, changes(5).NewValue})
        Assert.Equal({"S2a", "Tür 7"}, {Field(s2, "NR"), Field(Element(Of ISHGBase)(doc, "T1"), "NR")})
        Assert.Contains(fromReport, other.Received)
        Assert.DoesNotContain(fromReport, sender.Received)
        Assert.Equal(2, other.Received.OfType(Of ThemeReportPropertiesValueChangedEventArgs)().Count())

        Dim copied = Copy(doc, s1, "S1_Kopie")
        Dim newItems = Stored(h, "IS_NEW").Cast(Of MarkupNewItem)().ToList()
        Assert.Equal(copied.MarkupElementId, newItems.Single().ID.ToString())
        copied.SelectMe(False)
        ' Editing a copy updates its stored new item in place, to NR "K1", and adds no change row:
        ' the count stays 6.
        grid.ChangeValue("NR", "S1", "K1")
        Assert.Equal("K1", Field(Stored(h, "IS_NEW").Cast(Of MarkupNewItem)().Single().GraphObject, "NR"))
        Assert.Equal(6, Stored(h, "IS_CHANGE").Count)

        ' Deleting S2 and the copy together removes the copy's new-item row entirely and records
        ' S2's deletion as a change.
        doc.GraphDoc.RaiseCommand("BeforeDelete", "Commit", New ArrayList From {s2, copied}, Nothing)
        Assert.Empty(Stored(h, "IS_NEW"))
        Dim door = Instance("G1_Kopie", "TUER", 12, 12)
        ' The door is never added to GraphObjects, but the Copy commit still records it as a new
        ' item.
        doc.GraphDoc.RaiseCommand("Copy", "Commit", New ArrayList From {door}, Nothing)
        ' Deleting only the door's attribute leaves the door's new item in place, and a deletion
        ' change is still stored.
        doc.GraphDoc.RaiseCommand("BeforeDelete", "Commit", New ArrayList From {door.Attributes(0)}, Nothing)
        Assert.Same(door, Markup.Instance.NewItems.Single().GraphObject)
        Assert.Single(Stored(h, "IS_NEW"))
        Assert.True(Stored(h, "IS_CHANGE").Cast(Of MarkupChange)().Last().IsDeleted)
        Assert.False(doc.GraphDoc.GraphObjects.ContainsKey("S2"))

        Draw(doc, "M1")
        ' Drawn markup is looked up by header and DWG path. Its data deserializes to the markup
        ' layer first and then the drawn elements.
        Dim layerRow = DBLayer.SelectLayerByDwgOrDwfName(m_ds, h, doc.DWGPath, "").Rows(0)
        Dim drawn = DBLayer.DeserialzeLayerData(CType(layerRow("DATA"), Byte()))
        Assert.Equal({Markup.Instance.CurrentLayer.Name, "M1"}, {CType(drawn(0), ISH.ISH2DEngine.ISHLayers.ISHLayer).Name, CType(drawn(1), ISHGBase).Name})
    End Sub

    <Fact>
    Public Sub CloseMarkup_ReleasesWhatWasRecorded()
        Dim doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Freigabe")
        Dim h = Markup.Instance.MarkupGUID
        Dim layer = Markup.Instance.CurrentLayer
        GripMove(doc, Element(Of ISHGBase)(doc, "S1"), 1, 1)
        Draw(doc, "M1")
        Copy(doc, Element(Of ISHGBase)(doc, "S2"), "S2_Kopie")

        ' Closing writes the transition "Offen -> Freigegeben" to standard output and sets every
        ' header and layer row to RELEASED.
        Dim output = Captured(Sub() Markup.Instance.CloseMarkup())
        Assert.Contains("Offen -> Freigegeben", output)
        Assert.Equal({"RELEASED"}, States(h))
        ' The three recorded actions (move, drawing, copy) leave three layer rows.
        Assert.Equal(3, DBLayer.SelectLayer(m_ds, h).Rows.Count)
        Assert.True(layer.Locked)
        Assert.Equal("ISH", doc.GraphDoc.LayerManager.CurrentLayer.Name)
        ' After closing, the markup layer is locked, "ISH" is current again, elements are
        ' read-only and no session is active.
        Assert.True(Element(Of ISHGBase)(doc, "S1").IsReadonly)
        Assert.False(Markup.Instance.MarkupActive)
    End Sub

    <Fact>
    Public Sub CloseMarkup_WithNothingRecordedAsksWhetherToAbort()
        Dim doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Leer")
        Dim layer = Markup.Instance.CurrentLayer
        ' The answer must be set up before CloseMarkup, because its MsgBox blocks. The timer
        ' answers it, and question() stops the timer and gives the caption.
        Dim question = AnswerDialog(DialogResult.Yes)
        Markup.Instance.CloseMarkup()
        Assert.Equal("Markup abbrechen...", question())
        ' Answering Yes marks the empty session ABORTED and locks its layer.
        Assert.Equal({"ABORTED"}, States(Markup.Instance.MarkupGUID))
        Assert.True(layer.Locked)
        Assert.Equal("ISH", doc.GraphDoc.LayerManager.CurrentLayer.Name)

        doc = OpenDrawing()
        Dim report As New ThemeReport()
        PlugInManager.Instance.ThemeReports.Add(report)
        Markup.Instance.CreateMarkup(doc, "Leer")
        layer = Markup.Instance.CurrentLayer
        ' Answering No keeps the header OPEN and the layer current and unlocked, and the session
        ' goes on.
        question = AnswerDialog(DialogResult.No)
        Markup.Instance.CloseMarkup()
        Assert.Equal("Markup abbrechen...", question())
        Assert.Equal({"OPEN"}, States(Markup.Instance.MarkupGUID))
        Assert.False(layer.Locked)
        Assert.Same(layer, doc.GraphDoc.LayerManager.CurrentLayer)
        Assert.True(Markup.Instance.MarkupActive)
        Assert.False(report.IsReadOnly)
    End Sub

    ''' <summary>
    ''' A session moves S1 to (3, 4), draws M1 and copies S2, and is closed; then the drawing is opened
    ''' again, the header reopened and S2 rotated. Gives the drawing and the header.
    ''' </summary>
    Private Shared Function ReleaseAndReopen() As Tuple(Of XMLDoc, Guid)
        Dim doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Runde")
        Dim h = Markup.Instance.MarkupGUID
        GripMove(doc, Element(Of ISHGBase)(doc, "S1"), 3, 4)
        Draw(doc, "M1")
        Copy(doc, Element(Of ISHGBase)(doc, "S2"), "S2_Kopie")
        Captured(Sub() Markup.Instance.CloseMarkup())
        ' Reopening with the same DWG path lets XMLDocChanged replay the markup just released for
        ' that drawing.
        doc = OpenDrawing(doc.DWGPath)
        Markup.Instance.ReOpenMarkup(h, New List(Of String))
        Dim s2 = Element(Of ISHGBase)(doc, "S2")
        s2.Rotation = 45
        ' This rotation happens inside the reopened session, so it belongs only to that session.
        doc.GraphDoc.RaiseCommand("Rotate", "Commit", s2, New Object() {45.0})
        Return Tuple.Create(doc, h)
    End Function

    <Fact>
    Public Sub ReOpenMarkup_BringsTheHeaderBackIntoASession()
        Dim reopened = ReleaseAndReopen()
        Dim doc = reopened.Item1
        Assert.True(Markup.Instance.MarkupActive)
        Assert.Equal(reopened.Item2, Markup.Instance.MarkupGUID)
        Assert.Same(doc.GraphDoc.LayerManager.GetLayer(Element(Of ISHGBase)(doc, "M1").LayerName), Markup.Instance.CurrentLayer)
        Assert.Same(Markup.Instance.CurrentLayer, doc.GraphDoc.LayerManager.CurrentLayer)
        ' The reopened session again holds the copy from the released round as a new item, and its
        ' changes list holds S1's move and the new S2 rotation.
        Assert.Equal({"S2_Kopie"}, Markup.Instance.NewItems.Select(Function(i) i.GraphObject.Name))
        Assert.Equal({"S1", "S2"}, Markup.Instance.Changes.Select(Function(c) c.GraphObject.Name))
        ' Y = 4 comes from replaying the released move of S1 to (3, 4).
        Assert.Equal(4.0, Element(Of ISHGBase)(doc, "S1").Y)
        Assert.False(Element(Of ISHGBase)(doc, "S1").IsReadonly)
        Assert.Equal({"S1", "S2"}, Stored(reopened.Item2, "IS_CHANGE").Cast(Of MarkupChange)().Select(Function(c) c.GraphObject.Name))
        ' Released rows keep their state while the reopened header is OPEN again.
        Assert.Equal({"RELEASED", "OPEN"}, States(reopened.Item2))
    End Sub

    <Fact>
    Public Sub CancelMarkup_RemovesTheSessionAndKeepsWhatWasReleased()
        Dim reopened = ReleaseAndReopen()
        Dim doc = reopened.Item1
        Dim h = reopened.Item2
        Copy(doc, Element(Of ISHGBase)(doc, "S2"), "S2_Kopie2")

        ' Cancelling a reopened session removes the copy made after reopening and S2's new
        ' rotation. Everything released earlier stays, read-only, and the state goes back to
        ' RELEASED.
        Markup.Instance.CancelMarkup(h, New List(Of String))
        Assert.False(Markup.Instance.MarkupActive)
        Assert.False(doc.GraphDoc.GraphObjects.ContainsKey("S2_Kopie2"))
        Assert.True(Element(Of ISHGBase)(doc, "S2_Kopie").IsReadonly AndAlso Element(Of ISHGBase)(doc, "M1").IsReadonly)
        Assert.Equal("ISH", doc.GraphDoc.LayerManager.CurrentLayer.Name)
        Assert.Equal({"RELEASED"}, States(h))
        Assert.Equal({"S1"}, Stored(h, "IS_CHANGE").Cast(Of MarkupChange)().Select(Function(c) c.GraphObject.Name))
        Assert.Equal(4.0, Element(Of ISHGBase)(doc, "S1").Y)

        doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Nur Neues")
        h = Markup.Instance.MarkupGUID
        Draw(doc, "M2")
        Copy(doc, Element(Of ISHGBase)(doc, "S2"), "S2_Kopie3")
        ' Cancelling a fresh session removes its drawn and copied elements and leaves no layer
        ' rows.
        Markup.Instance.CancelMarkup(h, New List(Of String))
        Assert.False(doc.GraphDoc.GraphObjects.ContainsKey("M2") OrElse doc.GraphDoc.GraphObjects.ContainsKey("S2_Kopie3"))
        Assert.Empty(DBLayer.SelectLayer(m_ds, h).Rows)
    End Sub

    <Fact>
    Public Sub UpdateDescription_WritesOnlyDuringASession()
        Dim doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Alt")
        Markup.Instance.UpdateDescription("Neu")
        Markup.Instance.MarkupActive = False
        ' With the session off this call writes nothing, so the header keeps "Neu".
        Markup.Instance.UpdateDescription("Später")
        Assert.Equal({"Neu"}, Rows(DBLayer.SelectHeader(m_ds, Markup.Instance.MarkupGUID), "DESCRIPTION"))
    End Sub

    <Fact>
    Public Sub XMLDocChanged_LoadsReleasedMarkupsAndCarriesASessionOver()
        Dim doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Plan")
        Dim h = Markup.Instance.MarkupGUID
        GripMove(doc, Element(Of ISHGBase)(doc, "S1"), 3, 4)
        Dim s2 = Element(Of ISHGBase)(doc, "S2")
        s2.Rotation = 90
        doc.GraphDoc.RaiseCommand("Rotate", "Commit", s2, New Object() {90.0})
        CType(Element(Of ISHGBase)(doc, "G1").AttachedObjects, ISHGraphNode).ThemeFieldValues("NR") = "G1b"
        doc.GraphDoc.RaiseCommand("BeforeDelete", "Commit", New ArrayList From {Element(Of ISHGBase)(doc, "P1")}, Nothing)
        Draw(doc, "M1")
        Copy(doc, Element(Of ISHGBase)(doc, "S1"), "S1_Kopie")
        Captured(Sub() Markup.Instance.CloseMarkup())
        ' A released change for "GONE", an element the drawing does not have, is added to check
        ' how a missing element is reported on reopening.
        Dim missing As New MarkupChange(Icon("GONE", 0, 0)) With {.IsDeleted = False, .NewRotation = 1}
        DBLayer.InsertUpdateChange(m_ds, Guid.NewGuid(), h, doc.DWGPath, "", "Markup_0", DBLayer.SerializeItemData(missing), "RELEASED", 7)

        SessionService.Set("DrawingExport_AutoExport", True)
        Dim log = Captured(Sub() doc = OpenDrawing(doc.DWGPath), True)
        Assert.Contains("LOG WARN", log)
        Assert.Contains("Elementname: GONE", log)
        ' Reopening replays the released move, rotation, field value and deletion, and shows the
        ' drawn element and the copy read-only on a locked layer.
        Assert.Equal(4.0, Element(Of ISHGBase)(doc, "S1").Y)
        Assert.Equal(90.0, Element(Of ISHGBase)(doc, "S2").Rotation)
        Assert.Equal("G1b", Field(Element(Of ISHGBase)(doc, "G1"), "NR"))
        Assert.False(doc.GraphDoc.GraphObjects.ContainsKey("P1"))
        Dim m1 = Element(Of ISHGBase)(doc, "M1")
        Assert.True(m1.IsReadonly AndAlso doc.GraphDoc.LayerManager.GetLayer(m1.LayerName).Locked)
        Dim copied = Element(Of ISHGBase)(doc, "S1_Kopie")
        Assert.True(copied.IsReadonly)
        ' The copy gets back its markup element ID from the UID of its stored new-item row.
        Assert.Equal(Rows(DBLayer.SelectNewItem(m_ds, h), "UID").Single(), copied.MarkupElementId)

        SessionService.Set("DrawingExport_AutoExport", False)
        Assert.Contains("SHOW WARN", Captured(Sub() OpenDrawing(doc.DWGPath), True))

        ' A session opened on the current document stays active when another drawing is opened.
        ' There the markup layer becomes current, and changes are stored under the same header
        ' with the new drawing's DWG name.
        Markup.Instance.CreateMarkup(XMLDoc.CurrentXMLDoc, "Weiter")
        h = Markup.Instance.MarkupGUID
        Dim other = OpenDrawing()
        Assert.True(Markup.Instance.MarkupActive)
        Assert.StartsWith("Markup_", other.GraphDoc.LayerManager.CurrentLayer.Name)
        GripMove(other, Element(Of ISHGBase)(other, "S2"), 8, 8)
        Assert.Equal({other.DWGPath}, Rows(DBLayer.SelectChange(m_ds, h, Nothing), "DWG_NAME"))
    End Sub

    <Fact>
    Public Sub XMLDocChanged_FindsElementsByKeyThenByHandleAndSkipsOpenMarkups()
        Dim doc = OpenDrawing()
        Dim h = Guid.NewGuid()
        DBLayer.InsertHeader(m_ds, h, "Handles", "Anna Muster", "amuster", 7, "RELEASED")
        Dim renamed = Icon("ALT", 0, 0)
        renamed.AcadHandle = "1F"
        ' ALT is not in the drawing, but its handle 1F matches both S1 and S2. The change goes to
        ' S2, moving it to Y 8, and not to S1, which has a markup element ID of its own.
        For Each change In {Tuple.Create(New MarkupChange(renamed, Nothing, Nothing, Nothing, Nothing, New ISHGeometrics.ISHPoint(7, 8)), "RELEASED"),
                            Tuple.Create(New MarkupChange(Icon("T1", 0, 0), Nothing, Nothing, Nothing, Nothing, New ISHGeometrics.ISHPoint(9, 9)), "OPEN"),
                            Tuple.Create(New MarkupChange(Icon("WEG", 0, 0)) With {.IsDeleted = True}, "REVIEW")}
            DBLayer.InsertUpdateChange(m_ds, Guid.NewGuid(), h, doc.DWGPath, "", "Markup_0", DBLayer.SerializeItemData(change.Item1), change.Item2, 7)
        Next
        Dim s1 = Element(Of ISHGBase)(doc, "S1")
        Dim s2 = Element(Of ISHGBase)(doc, "S2")
        s1.AcadHandle = "1F"
        s1.MarkupElementId = Guid.NewGuid().ToString()
        s2.AcadHandle = "1F"

        Dim log = Captured(Sub() Markup.Instance.XMLDocChanged(doc), True)
        Assert.Equal({0.0, 8.0, 0.0}, {s1.Y, s2.Y, Element(Of ISHGBase)(doc, "T1").Y})
        Assert.DoesNotContain("WARN", log)
    End Sub

    <Fact>
    Public Sub PublishChanges_HandsOnToTheRegisteredProvider()
        Dim doc = OpenDrawing()
        Dim s1 = Element(Of ISHGBase)(doc, "S1")
        ' With no provider registered under "BaseObjectData", this call reaches nothing. After
        ' registering, an element call goes to PublishData and a call without arguments goes to
        ' PublishAll with the current document.
        Markup.Instance.PublishChanges(s1)
        Dim provider As New RecordingProvider()
        PlugInManager.Instance.ElementsDataProviders.Add("BaseObjectData", provider)
        Markup.Instance.PublishChanges(s1)
        Markup.Instance.PublishChanges()
        Assert.Equal(New Object() {s1, doc}, provider.Published)
    End Sub

End Class
