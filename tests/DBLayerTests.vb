Imports ISH
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure

''' <summary>
''' The row counts the tests expect (3 points, 4 layer rows, 2 cameras) assume each NewDataSource
''' starts without rows in the tables they read.
''' </summary>
Public Class DBLayerTests

    ''' <summary>
    ''' Most rows are filed under this drawing pair. Several lookups below pass other folders with
    ''' the same file names (D:\Export\EG.dwf, X:\EG.dwf) and still expect a match, while another
    ''' file name (OG) gives none.
    ''' </summary>
    Private Const Dwg As String = "C:\Plans\EG.dwg"
    Private Const Dwf As String = "C:\Plans\EG.dwf"

    ''' <summary>
    ''' The MarkupNewItem's ID is set to the same Guid as the row UID it is stored under, so
    ''' METADATA values like MARKUP_ELEMENTID:&lt;id&gt; line up with either.
    ''' </summary>
    Private Shared Function NewItemData(element As ISHGBase, id As Guid) As Byte()
        Return DBLayer.SerializeItemData(New MarkupNewItem(element, Nothing, Dwg, Nothing) With {.ID = id})
    End Function

    ''' <summary>
    ''' Header a gets a layer row on Dwg/Dwf and a changed description, and b gets neither. So only
    ''' a can meet the drawing-and-description lookup at the end.
    ''' </summary>
    <Fact>
    Public Sub InsertHeader_IsFoundByEverySelectHeader()
        Dim ds = NewDataSource()
        Dim a = Guid.NewGuid()
        Dim b = Guid.NewGuid()
        DBLayer.InsertHeader(ds, a, "Erdgeschoss", "Anna Muster", "amuster", 7, "OPEN")
        DBLayer.InsertHeader(ds, b, "Keller", "Bernd Beispiel", "bbeispiel", 8, "OPEN")
        DBLayer.UpdateHeaderDescription(ds, a, "Erdgeschoss Ost", 7)
        DBLayer.InsertUpdateLayer(ds, Guid.NewGuid(), a, Dwg, Dwf, "Markup_1", {1}, "OPEN", 7)

        ' Unfiltered, both headers come back, with a ahead of b.
        Assert.Equal({a.ToString(), b.ToString()}, Rows(DBLayer.SelectHeader(ds), "UID"))
        Dim row = DBLayer.SelectHeader(ds, b).Rows.Cast(Of DataRow)().Single()
        ' Read straight from the DataTable, UID is a Guid and CRDAT a DateTime, while the values
        ' from Rows are compared as strings.
        Assert.Equal(b, row("UID"))
        Assert.Equal("Keller", row("DESCRIPTION"))
        Assert.IsType(Of DateTime)(row("CRDAT"))
        ' The integer filters the headers: 8 was given only to b at insert.
        Assert.Equal({b.ToString()}, Rows(DBLayer.SelectHeader(ds, 8), "UID"))
        ' A match needs the DWF file name, the DWG and the description pattern together. The
        ' trailing % lets "Erdgeschoss%" match the updated "Erdgeschoss Ost". Changing either file
        ' name to OG loses the match, and "Keller" finds nothing because b has no layer row on
        ' these drawings.
        Assert.Equal({a.ToString()}, Rows(DBLayer.SelectHeader(ds, "D:\Export\EG.dwf", Dwg, "Erdgeschoss%"), "UID"))
        Assert.Empty(Rows(DBLayer.SelectHeader(ds, "D:\Export\OG.dwf", Dwg, "Erdgeschoss%"), "UID"))
        Assert.Empty(Rows(DBLayer.SelectHeader(ds, Dwf, "C:\Plans\OG.dwg", "Erdgeschoss%"), "UID"))
        Assert.Empty(Rows(DBLayer.SelectHeader(ds, Dwf, Dwg, "Keller"), "UID"))
    End Sub

    ''' <summary>
    ''' RELEASED only moves states, FIXED copies the live new items into the RKV item tables, and
    ''' REVIEW closes those copies again. The three calls must run in that order.
    ''' </summary>
    <Fact>
    Public Sub UpdateHeaderState_ReleasesThenFixesNewItemsThenUnfixes()
        Dim ds = NewDataSource()
        Dim h = Guid.NewGuid()
        DBLayer.InsertHeader(ds, h, "Kameras", "Anna Muster", "amuster", 7, "OPEN")
        DBLayer.InsertUpdateLayer(ds, Guid.NewGuid(), h, Dwg, Dwf, "Markup_1", {1}, "OPEN", 7)
        ' gone is stored as a new item like the others and then marked deleted by a change row.
        ' That keeps it out of the rows written on FIXED, which is why 4 of the 5 elements reach
        ' the item tables.
        Dim gone = Icon("gone", 9, 9)
        Dim elements As ISHGBase() = {Instance("inst", "TUER", 1, 2), Icon("icon", 3, 4),
                                      WithNode(New ISHGScriptIcon With {.Name = "script", .BlockName = "SKRIPT", .Scale = 2}),
                                      WithNode(New ISHGPolyLine With {.Name = "area", .Area = 12.5}, "NR", "R1"), gone}
        Dim ids As New Dictionary(Of String, Guid)
        For Each element In elements
            ids(element.Name) = Guid.NewGuid()
            DBLayer.InsertUpdateNewItem(ds, ids(element.Name), h, Dwg, Dwf, "Markup_1", NewItemData(element, ids(element.Name)), "OPEN", 7)
        Next
        DBLayer.InsertUpdateChange(ds, Guid.NewGuid(), h, Dwg, Dwf, "Markup_1", DBLayer.SerializeItemData(New MarkupChange(gone) With {.IsDeleted = True}), "OPEN", 7)

        ' The state change is written to output with the states' display names, OPEN as Offen and
        ' RELEASED as Freigegeben. The header and every layer row of h take the new state.
        Dim output = Captured(Sub() DBLayer.UpdateHeaderState(ds, h, "RELEASED", 7))
        Assert.Contains("MarkupHeader_" & h.ToString() & ": Offen -> Freigegeben", output)
        Assert.Equal({"RELEASED"}, Rows(DBLayer.SelectHeader(ds, h), "STATE"))
        Assert.All(Rows(DBLayer.SelectLayer(ds, h), "STATE"), Sub(s) Assert.Equal("RELEASED", s))

        DBLayer.UpdateHeaderState(ds, h, "FIXED", 7)
        ' Points come from inst, icon and script, and area goes to T_ITEMS_AREA. Sorted by BL_NAME
        ' they are ICON, SKRIPT, TUER, so SCALE_X reads 1, 2, 1, the 2 being the script icon's
        ' Scale.
        Dim points = ds.RunQuery("SELECT * FROM RKV.T_ITEMS_POINT ORDER BY BL_NAME")
        Assert.Equal({"ICON", "SKRIPT", "TUER"}, Rows(points, "BL_NAME"))
        Assert.Equal({"MARKUP_ELEMENTID:" & ids("icon").ToString(), "MARKUP_ELEMENTID:" & ids("script").ToString(), "MARKUP_ELEMENTID:" & ids("inst").ToString()}, Rows(points, "METADATA"))
        Assert.Equal({"1", "2", "1"}, Rows(points, "SCALE_X"))
        ' UPDATE_USER is the login given at InsertHeader ("amuster") in upper case. ATTRIBUTES
        ' holds one "name:value" entry per theme field, each ended by a line feed.
        Assert.Equal("AMUSTER", points.Rows(0)("UPDATE_USER"))
        Assert.Equal("NR:icon" & vbLf, points.Rows(0)("ATTRIBUTES"))
        Dim areas = ds.RunQuery("SELECT * FROM RKV.T_ITEMS_AREA")
        Assert.Equal({"12.5"}, Rows(areas, "AREA"))
        Assert.Equal({"MARKUP_ELEMENTID:" & ids("area").ToString()}, Rows(areas, "METADATA"))
        Assert.All(Rows(points, "END_DATE").Concat(Rows(areas, "END_DATE")), Sub(d) Assert.Equal("", d))

        ' Leaving FIXED stamps today as yyyyMMdd into END_DATE of all 4 copied rows (3 points plus
        ' 1 area) instead of deleting them.
        DBLayer.UpdateHeaderState(ds, h, "REVIEW", 7)
        Dim ended = ds.RunQuery("SELECT END_DATE FROM RKV.T_ITEMS_POINT UNION ALL SELECT END_DATE FROM RKV.T_ITEMS_AREA")
        Assert.Equal(Enumerable.Repeat(Now.ToString("yyyyMMdd"), 4), Rows(ended, "END_DATE"))
    End Sub

    ''' <summary>
    ''' Rows under one UID are upserted: a second call with the same UID replaces DATA rather than
    ''' adding a row. So h ends with 4 rows, one each for layer, c1, c2 and n1.
    ''' </summary>
    <Fact>
    Public Sub LayerRows_AreInsertedOnceUpdatedAfterwardsAndFoundBySelects()
        Dim ds = NewDataSource()
        Dim h = Guid.NewGuid()
        Dim h2 = Guid.NewGuid()
        Dim layer = Guid.NewGuid()
        Dim other = Guid.NewGuid()
        Dim c1 = Guid.NewGuid()
        Dim c2 = Guid.NewGuid()
        Dim n1 = Guid.NewGuid()
        DBLayer.InsertUpdateLayer(ds, other, h2, "C:\Plans\OG.dwg", "C:\Plans\OG.dwf", "Markup_2", {3}, "OPEN", 8, False, False, False, "Kommentar", 5)
        DBLayer.InsertUpdateLayer(ds, layer, h, Dwg, Dwf, "Markup_1", {1}, "OPEN", 7)
        DBLayer.InsertUpdateLayer(ds, layer, h, Dwg, Dwf, "Markup_1", {2}, "OPEN", 7)
        DBLayer.InsertUpdateChange(ds, c1, h, Dwg, Dwf, "Markup_1", {4}, "OPEN", 7)
        DBLayer.InsertUpdateChange(ds, c1, h, Dwg, Dwf, "Markup_1", {5}, "OPEN", 7)
        DBLayer.InsertUpdateChange(ds, c2, h, Dwg, Dwf, "Markup_1", {6}, "OPEN", 7)
        DBLayer.InsertUpdateNewItem(ds, n1, h, Dwg, Dwf, "Markup_1", {7}, "OPEN", 7)
        DBLayer.InsertUpdateNewItem(ds, n1, h, Dwg, Dwf, "Markup_1", {8}, "OPEN", 7)

        Dim all = DBLayer.SelectLayer(ds, h)
        Assert.Equal(4, all.Rows.Count)
        Dim byUid = all.Rows.Cast(Of DataRow)().ToDictionary(Function(r) CType(r("UID"), Guid))
        ' Each UID keeps the byte array of its last call: layer 2, c1 5, n1 8.
        Assert.Equal({"2", "5", "8"}, {layer, c1, n1}.Select(Function(g) CType(byUid(g)("DATA"), Byte()).Single().ToString()))
        ' SORT_NUMBER counts change and new item rows of h in first-insert order (c1 1, c2 2, n1
        ' 3). Updating c1 and n1 does not renumber them.
        Assert.Equal({"1", "2", "3"}, {c1, c2, n1}.Select(Function(g) byUid(g)("SORT_NUMBER").ToString()))
        Assert.Equal({"True", "False", "False"}, {c1, n1, layer}.Select(Function(g) byUid(g)("IS_CHANGE").ToString()))
        Assert.Equal("Kommentar", DBLayer.SelectLayerByLayerUid(ds, other).Rows(0)("COMMENT"))

        ' This select returns only plain layer rows, not the change or new item rows on the same
        ' drawings. An empty name is left out of the match, and the DWF matches by file name
        ' across folders.
        Assert.Equal({layer.ToString()}, Rows(DBLayer.SelectLayerByDwgOrDwfName(ds, "", "X:\EG.dwf"), "UID"))
        Assert.Equal({other.ToString()}, Rows(DBLayer.SelectLayerByDwgOrDwfName(ds, h2, "C:\Plans\OG.dwg", ""), "UID"))
        Assert.Empty(Rows(DBLayer.SelectLayerByDwgOrDwfName(ds, h2, Dwg, Dwf), "UID"))
        ' The state list filters the changes: both are OPEN, so asking for RELEASED or FIXED finds
        ' none.
        Assert.Equal({c1.ToString(), c2.ToString()}, Rows(DBLayer.SelectChangeByDwgOrDwfName(ds, Dwg, "", {"OPEN"}), "UID"))
        Assert.Empty(Rows(DBLayer.SelectChangeByDwgOrDwfName(ds, h, Dwg, Dwf, {"RELEASED", "FIXED"}), "UID"))
        Assert.Equal({c1.ToString(), c2.ToString()}, Rows(DBLayer.SelectChange(ds, h, Nothing), "UID"))
        Assert.Equal({n1.ToString()}, Rows(DBLayer.SelectNewItemByDwgOrDwfName(ds, "", "D:\EG.dwf"), "UID"))
        Assert.Equal({n1.ToString()}, Rows(DBLayer.SelectNewItemByDwgOrDwfName(ds, h, Dwg, ""), "UID"))
        Assert.Equal({n1.ToString()}, Rows(DBLayer.SelectNewItem(ds, h), "UID"))
        Assert.Equal(4, DBLayer.SelectAllDataByDwgOrDwfName(ds, Dwg, Dwf).Rows.Count)
        ' All 4 rows of h lie on Dwg, and this variant returns them without the DATA column. The
        ' integer overload finds the row inserted with 8.
        Dim withoutData = DBLayer.SelectLayerWithoutData(ds, Dwg)
        Assert.Equal(4, withoutData.Rows.Count)
        Assert.False(withoutData.Columns.Contains("DATA"))
        Assert.Equal({other.ToString()}, Rows(DBLayer.SelectLayerWithoutData(ds, 8, ""), "UID"))
        Assert.Equal(h.ToString(), DBLayer.SelectHeaderUidByLayerUid(ds, c1))

        ' These updates touch only the row or header named. c2 becomes RELEASED, which keeps it
        ' from the OPEN-only delete below.
        DBLayer.UpdateLayerState(ds, c2, "RELEASED", 7)
        DBLayer.UpdateLayerDwgName(ds, c2, "C:\Plans\EG2.dwg", 7)
        DBLayer.UpdateLayerStateByHeaderUid(ds, h2, "REVIEW", 8)
        Assert.Equal({"RELEASED", "C:\Plans\EG2.dwg"}, {DBLayer.SelectLayerByUid(ds, c2).Rows(0)("STATE"), DBLayer.SelectLayerByUid(ds, c2).Rows(0)("DWG_NAME")})
        Assert.Equal({"REVIEW"}, Rows(DBLayer.SelectLayer(ds, h2), "STATE"))

        Assert.True(DBLayer.LayerExists(ds, n1))
        DBLayer.DeleteMarkupItemLayer(ds, n1)
        Assert.False(DBLayer.LayerExists(ds, n1))
        ' Deleting by header and state removes the OPEN rows of h (layer and c1, n1 being gone
        ' already), leaves c2 and does not touch h2's row.
        DBLayer.DeleteMarkupItemLayer(ds, h, "OPEN")
        Assert.Equal({c2.ToString()}, Rows(DBLayer.SelectLayer(ds, h), "UID"))
        Assert.Equal({other.ToString()}, Rows(DBLayer.SelectLayer(ds, h2), "UID"))
    End Sub

    <Fact>
    Public Sub Serialization_RoundTripsLayerChangeAndNewItem()
        Dim doc As New ISHGDocument()
        Dim layer = doc.LayerManager.AddLayer("Markup_1", "ISH")
        layer.Color = Color.Red
        For Each element As ISHGBase In {Icon("S1", 1, 2, "Markup_1"), Instance("T1", "TUER", 5, 6), Icon("S2", 3, 4, "Markup_1")}
            doc.GraphObjects.Add(element, element.Name)
        Next
        ' The list starts with the layer itself, followed by only the objects on that layer in
        ' document order (S1, S2). T1 is not one of them. Each object's theme values travel along
        ' with it.
        Dim list = DBLayer.DeserialzeLayerData(DBLayer.SerializeLayerData(layer, doc))
        Assert.Equal(Color.Red, CType(list(0), ISHLayer).Color)
        Assert.Equal({"S1", "S2"}, list.Cast(Of Object)().Skip(1).Select(Function(o) CType(o, ISHGBase).Name))
        Assert.Equal("S1", CType(CType(list(1), ISHGBase).AttachedObjects, ISHGraphNode).ThemeFieldValColl("NR"))
        ' Without a document there is nothing to list, and the result is Nothing.
        Assert.Null(DBLayer.SerializeLayerData(layer))

        ' The round trip keeps the ID, the instance's block and attributes, and the new placement.
        ' NewPosition prints three components, the third 0 for a point built from x and y.
        Dim change As New MarkupChange(Instance("T1", "TUER", 5, 6), Nothing, Nothing, Nothing, New ISHPoint(5, 6), New ISHPoint(7, 8)) With {.ID = Guid.NewGuid(), .NewRotation = 90}
        Dim changeBack = CType(DBLayer.DeSerializeChangeData(DBLayer.SerializeItemData(change)), MarkupChange)
        Assert.Equal({change.ID.ToString(), "TUER", "7; 8; 0", "90"}, {changeBack.ID.ToString(), changeBack.GraphObject.BlockName, changeBack.NewPosition.ToString(), changeBack.NewRotation.ToString()})
        Assert.Equal("T1_A", CType(changeBack.GraphObject, ISHGGroupInstance).Attributes(0).Name)

        ' A new item also carries its block definition (here holding one object), its source DWG
        ' and its theme.
        Dim definition As New ISHGGroupDefinition("TUER")
        definition.GraphObjects.Add(Icon("D1", 0, 0), "D1")
        Dim item As New MarkupNewItem(Instance("T2", "TUER", 1, 1), definition, Dwg, New ISHTheme("Raum")) With {.ID = Guid.NewGuid()}
        Dim itemBack = CType(DBLayer.DeSerializeChangeData(DBLayer.SerializeItemData(item)), MarkupNewItem)
        Assert.Equal({item.ID.ToString(), "T2", "TUER", Dwg, "Raum"}, {itemBack.ID.ToString(), itemBack.GraphObject.Name, itemBack.Definition.Name, itemBack.SourceDWG, itemBack.Theme.ThemeName})
        Assert.Equal(1, itemBack.Definition.GraphObjects.Count)
    End Sub

    ''' <summary>
    ''' One row is kept per user, host and column name, holding the last value (150, not 120).
    ''' SelectView returns only the rows of the user and host asked for, in first-insert order.
    ''' </summary>
    <Fact>
    Public Sub InsertUpdateView_KeepsOneWidthPerColumn()
        Dim ds = NewDataSource()
        DBLayer.InsertUpdateView(ds, "amuster", "host", "colText", "Width", "120")
        DBLayer.InsertUpdateView(ds, "amuster", "host", "colText", "Width", "150")
        DBLayer.InsertUpdateView(ds, "amuster", "host", "colRemark", "Width", "80")
        DBLayer.InsertUpdateView(ds, "bbeispiel", "host", "colText", "Width", "60")
        Dim view = DBLayer.SelectView(ds, "amuster", "host")
        Assert.Equal({"colText=150", "colRemark=80"}, view.Rows.Cast(Of DataRow)().Select(Function(r) r("Spaltenname") & "=" & r("Value")))
    End Sub

    ''' <summary>
    ''' Project 4 maps to Dwf through fmsProjectWebPlan. The FIXED camera header holds cam1 (kept)
    ''' and cam2, which a change row marks deleted.
    ''' </summary>
    <Fact>
    Public Sub CleanCamPoints_DropsCamerasThatAreNoLongerNewItemsOfAFixedCameraMarkup()
        Dim ds = NewDataSource()
        ds.ExcecuteNonQuery("INSERT INTO fmsProjectWebPlan (PROJECT_ID, DWF_NAME) VALUES (@p, @dwf)", ds.GetNewParameter("@p", 4), ds.GetNewParameter("@dwf", Dwf))
        Dim h = Guid.NewGuid()
        DBLayer.InsertHeader(ds, h, "Baudokumentation_Kameras", "Anna Muster", "amuster", 7, "FIXED")
        Dim kept = Guid.NewGuid()
        Dim deleted = Guid.NewGuid()
        Dim cam2 = Icon("cam2", 2, 2)
        DBLayer.InsertUpdateNewItem(ds, kept, h, Dwg, Dwf, "Markup_1", NewItemData(Icon("cam1", 1, 1), kept), "FIXED", 7)
        DBLayer.InsertUpdateNewItem(ds, deleted, h, Dwg, Dwf, "Markup_1", NewItemData(cam2, deleted), "FIXED", 7)
        DBLayer.InsertUpdateChange(ds, Guid.NewGuid(), h, Dwg, Dwf, "Markup_1", DBLayer.SerializeItemData(New MarkupChange(cam2) With {.IsDeleted = True}), "FIXED", 7)
        Dim cams As New DataTable()
        cams.Columns.Add("MarkupID")
        For Each id In {kept.ToString(), deleted.ToString(), Guid.NewGuid().ToString(), ""}
            cams.Rows.Add(id)
        Next
        ' AcceptChanges sets every row to the Unchanged state before CleanCamPoints works on the
        ' table.
        cams.AcceptChanges()

        ' The expected result drops the deleted camera and the unknown Guid, and keeps the kept
        ' camera and the row with an empty MarkupID.
        DBLayer.CleanCamPoints(ds, 4, cams)
        Assert.Equal({kept.ToString(), ""}, Rows(cams, "MarkupID"))
        ' Project 5 has no web plan row, and the two rows remain.
        DBLayer.CleanCamPoints(ds, 5, cams)
        Assert.Equal(2, cams.Rows.Count)
    End Sub

    <Fact>
    Public Sub HostTableLookupsAndDebugRows()
        Dim ds = NewDataSource()
        ds.ExcecuteNonQuery("INSERT INTO RKV.T_CONFIG_UEBERNAHME_DEFINITION VALUES (5, 3, 'NR', 'HID')")
        ' K1 has two rows on GEWERK_ID 49. The one with END_DATE set is closed, so the lookup is
        ' expected to return the open row's DWG (C:\Kabel.dwg). K2 has no row and gives Nothing.
        ds.ExcecuteNonQuery("INSERT INTO RKV.T_ITEMS_AREA (RKV_ID, GEWERK_ID, DWG_NAME, END_DATE) VALUES ('K1', 49, 'C:\Alt.dwg', '20200101'), ('K1', 49, 'C:\Kabel.dwg', NULL), ('K1', 3, 'C:\Andere.dwg', NULL)")
        ' Argument order matters: (3, 5) matches the stored row (5, 3, 'NR', 'HID') and yields
        ' HID, while (5, 3) matches nothing.
        Assert.Equal({"HID"}, Rows(DBLayer.SelectRKVConfigIDVars(ds, 3, 5), "OBJECT_IDVAR_HID"))
        Assert.Empty(Rows(DBLayer.SelectRKVConfigIDVars(ds, 5, 3), "OBJECT_IDVAR"))
        Assert.Equal("C:\Kabel.dwg", DBLayer.SelectDwgNameFromItemsArea(ds, "K1", 49))
        Assert.Null(DBLayer.SelectDwgNameFromItemsArea(ds, "K2", 49))

        Dim layer = Guid.NewGuid()
        ' The old point is Nothing and is expected to read back as 0 in OLD_X. NEW_Y takes 4 from
        ' the new point (3, 4, 5).
        DBLayer.InsertDebugData(ds, layer, "S1", "1A", "ICON", "K1", "NR", "1", "2", 0, 90, True, Nothing, New ISHPoint(3, 4, 5), Now)
        Dim row = ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER_DEBUG").Rows(0)
        Assert.Equal({layer.ToString(), "S1", "90", "True", "0", "4"}, {row("LAYER_UID").ToString(), row("ELEMENT_NAME"), row("NEW_ROTATION").ToString(), row("IsDeleted").ToString(), row("OLD_X").ToString(), row("NEW_Y").ToString()})
    End Sub

End Class
