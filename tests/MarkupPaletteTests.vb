Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

''' <summary>The palette of Markup.Instance on symbol templates saved with the document stand-in.</summary>
Public Class MarkupPaletteTests
    Implements IDisposable

    ''' <summary>
    ''' Each test-class instance gets its own folder, named with a GUID in "N" format (32 hex
    ''' digits, no hyphens). Dispose deletes it recursively, so templates from one test never reach
    ''' the next palette load.
    ''' </summary>
    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "markup-symbols-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Palette As MarkupPalette

    ''' <summary>Templates: Basis.dwf in the root (DOSE, LAMPE and two unusable instances), Elektro/b.dwf, Sanitaer/c.dwf.</summary>
    Public Sub New()
        Assert.NotNull(HostDataSource)
        ' Basis.dwf lies directly in the root. The load test expects its items under the palette
        ' "Allgemein", so a template in the root goes there, while one in a subfolder gets that
        ' folder's name.
        SaveTemplate("Basis.dwf", "DOSE", "LAMPE")
        SaveTemplate("Elektro/b.dwf", "SCHALTER")
        SaveTemplate("Sanitaer/c.dwf", "WC")
        FMMarkup.SymbolsRootPath = m_Root
        ' The palette belongs to the Markup.Instance singleton, so every test works on the same
        ' object. The constructor's load is waited on through Result and must report True before
        ' any test runs.
        m_Palette = Markup.Instance.Paletts
        Assert.True(m_Palette.LoadPalettsAsync().Result)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ending the session here keeps a session opened by a DrawItem test from carrying over
        ' into the next test through the singleton.
        Markup.Instance.MarkupActive = False
        Directory.Delete(m_Root, True)
    End Sub

    ''' <summary>
    ''' Each requested block is saved with two more: "FEHLT" gets an instance but no group
    ''' definition, and "LEER" gets a definition with no graph objects. Basis.dwf with DOSE and
    ''' LAMPE holds I_DOSE, I_LAMPE, I_FEHLT and I_LEER, yet the palette lists only DOSE and LAMPE,
    ''' so instances whose definition is missing or empty are left out.
    ''' </summary>
    Private Sub SaveTemplate(relativePath As String, ParamArray blocks As String())
        ' "Elektro/b.dwf" gives the DWGPath "/cad/b.dwg". The DrawItem test expects the stored
        ' SourceDWG "Elektro/b.dwg", which comes from the template's relative path and not from
        ' this DWGPath.
        Dim doc As New XMLDoc With {.DWGPath = "/cad/" & Path.GetFileNameWithoutExtension(relativePath) & ".dwg"}
        Dim theme As New ISHTheme("Elektro")
        doc.Themes.Add(theme, theme.ThemeName)
        For Each block In blocks.Concat({"FEHLT", "LEER"})
            If block <> "FEHLT" Then
                Dim definition As New ISHGGroupDefinition(block)
                If block <> "LEER" Then definition.GraphObjects.Add(Icon(block & "_Teil", 0, 0), block & "_Teil")
                doc.GraphDoc.GeomGroupDefinitions.Add(definition, block)
            End If
            Dim symbol = Instance("I_" & block, block, 0, 0)
            symbol.LayerName = "Symbole"
            symbol.GewerkID = 12
            symbol.ConfigId = 34
            symbol.ColorInt = 255
            symbol.AcadLayer = "E-SYM"
            symbol.AcadBlockHandle = "2F"
            symbol.ScaleX = 2
            Dim node = CType(symbol.AttachedObjects, ISHGraphNode)
            node.ImportedTheme = theme.ThemeName
            node.ImportedValues = New ThemeFieldValCollection From {{"Typ", block}}
            doc.GraphDoc.GraphObjects.Add(symbol, symbol.Name)
        Next
        Dim file = Path.Combine(m_Root, relativePath)
        ' Creates the Elektro and Sanitaer subfolders. For a file in the root the folder already
        ' exists and the call does nothing.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        doc.SaveAsTemplate(file)
    End Sub

    <Fact>
    Public Sub LoadPalettsAsync_MakesOnePalettePerFolder()
        ' This is a second load after the constructor's. The exact key list that follows shows a
        ' reload replaces the palettes instead of adding duplicates.
        Assert.True(m_Palette.LoadPalettsAsync().Result)
        Assert.Equal({"Allgemein", "Elektro", "Sanitaer"}, m_Palette.PalettsItems.Keys)
        Assert.Equal({"DOSE", "LAMPE"}, m_Palette.PalettsItems("Allgemein").Select(Function(i) i.BlockName))
        Assert.Equal({"Allgemein", "Allgemein"}, m_Palette.PalettsItems("Allgemein").Select(Function(i) i.PaletteName))
        Assert.Equal({"SCHALTER"}, m_Palette.PalettsItems("Elektro").Select(Function(i) i.BlockName))
        ' Thumbnails are made at 128 by 128 pixels.
        Assert.Equal(New Size(128, 128), m_Palette.PalettsItems("Sanitaer").Single().Thumbnail.Size)
        Assert.Single(m_Palette.Paletts("Elektro"))

        ' A root that does not exist still reports success, but it leaves no palettes at all.
        FMMarkup.SymbolsRootPath = Path.Combine(m_Root, "fehlt")
        Assert.True(m_Palette.LoadPalettsAsync().Result)
        Assert.Empty(m_Palette.PalettsItems)
    End Sub

    <Fact>
    Public Sub DrawItem_PlacesTheSymbolAsANewItemOnTheUsersClick()
        Dim doc = OpenDrawing()
        Markup.Instance.CreateMarkup(doc, "Symbole")
        Dim placed As New List(Of ISHGBase)
        Dim item = m_Palette.PalettsItems("Elektro").Single()
        m_Palette.DrawItem(item, AddressOf placed.Add)
        doc.GraphDoc.Rotation = Math.PI / 2
        Dim symbol = doc.GraphDoc.PlaceSymbol(40, 50)

        Assert.Equal({symbol}, placed)
        Dim definition = CType(doc.GraphDoc.GeomGroupDefinitions("SCHALTER"), ISHGGroupDefinition)
        Assert.NotSame(item.Item.Document.GeomGroupDefinitions("SCHALTER"), definition)
        Assert.Equal(1, definition.GraphObjects.Count)
        Dim layer = doc.GraphDoc.LayerManager.CurrentLayer
        Assert.Equal({"Symbole", "ISH", "Red"}, {layer.Name, layer.ParentName, layer.Color.Name})
        Assert.Equal({"Symbole", "12", "34", "255", "E-SYM", "2F", "2"}, {symbol.LayerName, symbol.GewerkID.ToString(), symbol.ConfigId.ToString(), symbol.ColorInt.ToString(), symbol.AcadLayer, symbol.AcadBlockHandle, symbol.ScaleX.ToString()})
        Assert.Same(CType(item.Item, ISHGGroupInstance).Attributes, symbol.Attributes)
        Assert.Equal(-90.0, symbol.Rotation)
        Dim node = CType(symbol.AttachedObjects, ISHGraphNode)
        Assert.NotSame(item.Item.AttachedObjects, node)
        Assert.Equal({"Elektro", "Elektro", "SCHALTER"}, {node.ThemeStr, node.ImportedTheme, node.ImportedValues("Typ")})
        Assert.NotNull(CType(XMLDoc.MainXMLDoc.Themes("Elektro"), ISHTheme).GetField("Typ"))
        Assert.Equal({symbol}, doc.GraphDoc.SelectedObjects.Cast(Of Object)())
        Assert.False(symbol.IsReadonly)
        ' Placement is recorded at once as a new item under the session header. Its ID equals the
        ' symbol's MarkupElementId, and it holds the template's relative DWG path and definition
        ' name.
        Dim stored = CType(DBLayer.DeSerializeChangeData(DBLayer.SelectNewItem(HostDataSource, Markup.Instance.MarkupGUID).Rows(0)("DATA")), MarkupNewItem)
        Assert.Equal({symbol.MarkupElementId, "Elektro/b.dwg", "SCHALTER"}, {stored.ID.ToString(), stored.SourceDWG, stored.Definition.Name})

        ' A later grip move on the placed symbol neither calls the callback again nor adds a
        ' second new item.
        doc.GraphDoc.RaiseCommand("GripPointMove", "Commit", symbol, Nothing)
        Assert.Single(placed)
        Assert.Single(Markup.Instance.NewItems)
        m_Palette.DrawItem(item)
        ' The second placement is aborted, yet the definition under "SCHALTER" is still the same
        ' object. A definition already in the drawing is therefore not replaced.
        doc.GraphDoc.RaiseCommand("SymbolBlock", "Abort", Nothing, Nothing)
        Assert.Same(definition, doc.GraphDoc.GeomGroupDefinitions("SCHALTER"))

        Dim withoutNode = m_Palette.PalettsItems("Allgemein")(0)
        ' This changes a shared palette item. Each test gets a fresh instance and a reloaded
        ' palette from the constructor, so the change does not reach other tests.
        withoutNode.Item.AttachedObjects = Nothing
        m_Palette.DrawItem(withoutNode)
        Assert.Same(doc.GraphDoc.PlaceSymbol(1, 1), Markup.Instance.NewItems.Last().GraphObject)
    End Sub

    <Fact>
    Public Sub DrawItem_WithoutASessionWarnsAndPlacesNothing()
        Dim doc = OpenDrawing()
        ' The warning goes to standard error, so it is captured with the second argument True.
        ' Afterwards nothing can be placed and no definition has been copied.
        Dim log = Captured(Sub() m_Palette.DrawItem(m_Palette.PalettsItems("Allgemein")(0)), True)
        Assert.Contains("SHOW WARN MarkupPalette", log)
        Assert.Null(doc.GraphDoc.PlaceSymbol(1, 1))
        Assert.False(doc.GraphDoc.GeomGroupDefinitions.ContainsKey("DOSE"))
    End Sub

    <Fact>
    Public Sub GetPaletItemBySymbolName_IgnoresCase()
        ' "wC" finds the item for block WC, so the name lookup ignores case. An unknown name gives
        ' Nothing.
        Assert.Same(m_Palette.PalettsItems("Sanitaer").Single(), m_Palette.GetPaletItemBySymbolName("wC"))
        Assert.Null(m_Palette.GetPaletItemBySymbolName("BADEWANNE"))
    End Sub

End Class
