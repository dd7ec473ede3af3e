Imports System.Reflection
Imports System.Windows.Forms
Imports CloudServices
Imports ISH
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHGeometrics
Imports ISH.WinForms
Imports Secure.Interface

''' <summary>
''' xUnit builds a fresh instance for each test, so the constructor seeds the data source again
''' every time and Dispose closes that test's form and the tree docked in it.
''' </summary>
Public Class UcMarkupTreeTests
    Implements IDisposable

    ''' <summary>
    ''' Supplies the group level that BuildTree receives; the tests list both headers at level 100,
    ''' while at 101 the header of user 8 drops out.
    ''' </summary>
    Private Class Policy
        Implements ISecurityPolicy

        Public Sub New(level As Integer)
            GroupLevel = level
        End Sub

        Public ReadOnly Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel
    End Class

    Private Const EgDwg As String = "/plans/EG.dwg"
    Private Const EgDwf As String = "/plans/EG.dwf"
    ''' <summary>
    ''' Shared by the constructor's inserts and by every tree that Show builds, so the trees read
    ''' exactly the rows seeded above.
    ''' </summary>
    Private ReadOnly m_ds As ISHDataSource = NewDataSource()
    ''' <summary>
    ''' Show docks the tree in this form and shows it, so the grid gets a handle and laid-out cells
    ''' before GetCellDisplayRectangle and the mouse event are used.
    ''' </summary>
    Private ReadOnly m_Form As New Form With {.Width = 1100, .Height = 500}
    ''' <summary>
    ''' Keys of the three headers; later assertions and the cloud document look rows up by these
    ''' values.
    ''' </summary>
    Private ReadOnly m_Open As Guid = Guid.NewGuid()
    Private ReadOnly m_Released As Guid = Guid.NewGuid()
    Private ReadOnly m_Fixed As Guid = Guid.NewGuid()

    ''' <summary>An open markup of user 7 on two drawings, a released one of user 8 without layers, a fixed one of user 7.</summary>
    Public Sub New()
        ' The open header of user 7; its layer rows on two drawings give it the EG and OG drawing
        ' nodes.
        DBLayer.InsertHeader(m_ds, m_Open, "Umbau EG", "Anna Muster", "amuster", 7, "OPEN")
        Dim doc As New ISHGDocument()
        Dim layer = doc.LayerManager.AddLayer("Markup_1", "ISH")
        ' The expand test expects these three elements in this order, shown as "Fläche", "Text
        ' (Eingang)" and "Symbol".
        For Each element As ISHGBase In {New ISHGPolyLine With {.Name = "P1"}, New ISHGText With {.Name = "T1", .Text = "Eingang"}, Icon("S1", 1, 1)}
            element.LayerName = "Markup_1"
            doc.GraphObjects.Add(element, element.Name)
        Next
        DBLayer.InsertUpdateLayer(m_ds, Guid.NewGuid(), m_Open, EgDwg, EgDwf, "Markup_1", DBLayer.SerializeLayerData(layer, doc), "OPEN", 7)
        Dim door = Instance("D1", "TUER", 5, 5)
        ' Stored in the order the expand test reads them back: move, delete, value change,
        ' rotation. For example, the move from (1,2) to (3,4) is shown as "1; 2; 0" and "3; 4; 0".
        For Each change In {New MarkupChange(door, Nothing, Nothing, Nothing, New ISHPoint(1, 2), New ISHPoint(3, 4)),
                            New MarkupChange(Icon("S9", 0, 0)) With {.IsDeleted = True},
                            New MarkupChange(door, "NR", "1", "2", Nothing, Nothing),
                            New MarkupChange(door) With {.OldRotation = 0, .NewRotation = 90}}
            DBLayer.InsertUpdateChange(m_ds, Guid.NewGuid(), m_Open, EgDwg, EgDwf, "Markup_1", DBLayer.SerializeItemData(change), "OPEN", 7)
        Next
        ' The item's own ID is reused as the row key, so the stored row and the serialized item
        ' carry the same Guid.
        Dim newItem As New MarkupNewItem(Instance("N1", "FENSTER", 7, 7), Nothing, EgDwg, Nothing) With {.ID = Guid.NewGuid()}
        DBLayer.InsertUpdateNewItem(m_ds, newItem.ID, m_Open, EgDwg, EgDwf, "Markup_1", DBLayer.SerializeItemData(newItem), "OPEN", 7)
        ' The same layer on a second drawing lets this header pass the OG current-plan filter and
        ' gives it two drawing children.
        DBLayer.InsertUpdateLayer(m_ds, Guid.NewGuid(), m_Open, "/plans/OG.dwg", "/plans/OG.dwf", "Markup_1", DBLayer.SerializeLayerData(layer, doc), "OPEN", 7)
        ' This released header has no layer rows, so its node has no children.
        DBLayer.InsertHeader(m_ds, m_Released, "Keller", "Bernd Beispiel", "bbeispiel", 8, "RELEASED")
        DBLayer.InsertHeader(m_ds, m_Fixed, "Alt", "Anna Muster", "amuster", 7, "FIXED")
        ' The fixed header is hidden under the default state filter and only appears after
        ' mnuFilterFixed is toggled.
        DBLayer.InsertUpdateLayer(m_ds, Guid.NewGuid(), m_Fixed, EgDwg, EgDwf, "Markup_0", DBLayer.SerializeLayerData(layer, doc), "FIXED", 7)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Form.Dispose()
    End Sub

    ''' <summary>
    ''' The tree is added and the form shown before BuildTree runs; the default level of 100 lists
    ''' the headers of both users, and 7 is passed as the user number.
    ''' </summary>
    Private Function Show(Optional groupLevel As Integer = 100) As ucMarkupTree
        Dim tree As New ucMarkupTree With {.Dock = DockStyle.Fill, .ShowCloudSyncButton = True, .ShowFilterDwgCheck = True}
        m_Form.Controls.Add(tree)
        m_Form.Show()
        tree.BuildTree(m_ds, New Policy(groupLevel), 7)
        Return tree
    End Function

    ''' <summary>
    ''' Returns the descriptions in grid order; the tests expect "Keller" before "Umbau EG" even
    ''' though the headers were inserted the other way round.
    ''' </summary>
    Private Shared Function Descriptions(tree As ucMarkupTree) As String()
        Return tree.TreeView.Nodes.Cast(Of MarkupHeaderNode)().Select(Function(n) n.Description).ToArray()
    End Function

    ''' <summary>
    ''' Looks only at the tree's direct child controls; CType fails if the control found has another
    ''' type.
    ''' </summary>
    Private Shared Function Child(Of T As Control)(tree As ucMarkupTree, name As String) As T
        Return CType(tree.Controls(name), T)
    End Function

    ''' <summary>
    ''' Each click toggles the filter for one state, and the state-filter test shows that the list
    ''' is rebuilt at once.
    ''' </summary>
    Private Shared Sub ClickFilter(tree As ucMarkupTree, item As String)
        Child(Of SplitButton)(tree, "splFilter").SplitMenuStrip.Items(item).PerformClick()
    End Sub

    Private Shared Function Texts(nodes As TreeGridNodeCollection) As String()
        Return nodes.Cast(Of MarkupBaseNode)().Select(Function(n) n.Text).ToArray()
    End Function

    <Fact>
    Public Sub BuildTree_ListsHeadersWithDrawingAndSheetLevels()
        Dim tree = Show()
        Assert.Equal({"Keller", "Umbau EG"}, Descriptions(tree))
        Dim header = CType(tree.TreeView.Nodes(1), MarkupHeaderNode)
        Dim cells = header.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value).ToArray()
        Assert.IsAssignableFrom(Of Image)(cells(0))
        ' Cell 0 holds an image, and cells 1, 2 and 6 hold the type, the description and the name.
        Assert.Equal({"Markup", "Umbau EG", "Anna Muster"}, {cells(1), cells(2), cells(6)})
        Dim stored = DBLayer.SelectHeader(m_ds, m_Open).Rows(0)
        ' Both dates are formatted as dd.MM.yyyy HH:mm from the stored row, and the OPEN state is
        ' shown as "Offen".
        Assert.Equal({CDate(stored("CHDAT")).ToString("dd.MM.yyyy HH:mm"), CDate(stored("CRDAT")).ToString("dd.MM.yyyy HH:mm"), "Offen"}, {cells(7), cells(9), cells(10)})
        Assert.Equal({EgDwg, "/plans/OG.dwg"}, Texts(header.Nodes))
        ' For /plans/EG.dwg, cell 1 shows the short name "EG" and cell 11 keeps the full path.
        Assert.Equal({"EG", EgDwg}, {header.Nodes(0).Cells(1).Value, header.Nodes(0).Cells(11).Value})
        Assert.Equal({EgDwf}, Texts(header.Nodes(0).Nodes))
        ' Each sheet holds a dummy child until it is expanded, so its content is loaded lazily.
        Assert.IsType(Of MarkupDummyNode)(header.Nodes(0).Nodes(0).Nodes(0))
        Assert.False(tree.TreeView.Nodes(0).HasChildren)
        ' Reading the nodes above must leave the header list unchanged.
        Assert.Equal({"Keller", "Umbau EG"}, Descriptions(tree))

        tree.BuildTree(m_ds, New Policy(101), 7)
        Assert.Equal({"Umbau EG"}, Descriptions(tree))
    End Sub

    <Fact>
    Public Sub StateFilter_RebuildsAtOnce()
        Dim tree = Show()
        ' The first click on Fixed adds "Alt", Open then removes "Umbau EG", and a second click on
        ' Fixed removes "Alt" again.
        ClickFilter(tree, "mnuFilterFixed")
        Assert.Equal({"Alt", "Keller", "Umbau EG"}, Descriptions(tree))
        ClickFilter(tree, "mnuFilterOpen")
        Assert.Equal({"Alt", "Keller"}, Descriptions(tree))
        ClickFilter(tree, "mnuFilterFixed")
        Assert.Equal({"Keller"}, Descriptions(tree))
        ' With Released also off, "Keller" goes, leaving the list empty.
        For Each item In {"mnuFilterReleased", "mnuFilterReviewed", "mnuFilterCloudExport"}
            ClickFilter(tree, item)
        Next
        Assert.Empty(Descriptions(tree))
    End Sub

    <Fact>
    Public Sub CurrentPlanFilter_KeepsHeadersWithALayerOfThatDrawing_AndOffListsAllTheirDrawings()
        ' Setting the filter before any BuildTree leaves the tree empty instead of failing.
        Dim early As New ucMarkupTree With {.FilterDwgName = "/plans/OG.dwg"}
        Assert.Equal(0, early.TreeView.Nodes.Count)

        Dim tree = Show()
        tree.FilterDwgName = "/plans/OG.dwg"
        Assert.Equal({"Umbau EG"}, Descriptions(tree))
        Assert.Equal({"/plans/OG.dwg"}, Texts(tree.TreeView.Nodes(0).Nodes))
        ' Clearing the check box lists every header again, and each header shows all of its
        ' drawings.
        Child(Of CheckBox)(tree, "chkFilterCurrentPlan").Checked = False
        Assert.Equal({"Keller", "Umbau EG"}, Descriptions(tree))
        Assert.Equal({EgDwg, "/plans/OG.dwg"}, Texts(tree.TreeView.Nodes(1).Nodes))
    End Sub

    <Fact>
    Public Sub ExpandingASheet_LoadsItsElementsChangesAndNewItemsOnce()
        Dim tree = Show()
        Dim sheet = tree.TreeView.Nodes(1).Nodes(0).Nodes(0)
        ' Each Expand in the chain from header to drawing to sheet must return True.
        Assert.True(tree.TreeView.Nodes(1).Expand() AndAlso sheet.Parent.Expand() AndAlso sheet.Expand())
        Assert.Equal({"Markierungen", "Änderungen", "Neue Elemente"}, Texts(sheet.Nodes))
        Assert.Equal({"Fläche", "Text (Eingang)", "Symbol"}, Texts(sheet.Nodes(0).Nodes))
        Assert.Equal({"Verschoben", "Löschen", "Werteänderung", "Rotation"}, Texts(sheet.Nodes(1).Nodes))
        ' Cells 3, 4 and 5 hold the element name, the old value and the new value; the deleted
        ' icon shows its class name with both values blank.
        Dim values = sheet.Nodes(1).Nodes.Cast(Of TreeGridNode)().Select(Function(n) String.Join("|", n.Cells(3).Value, n.Cells(4).Value, n.Cells(5).Value))
        Assert.Equal({"TUER|1; 2; 0|3; 4; 0", "ISHGIcon||", "NR|1|2", "TUER|0|90"}, values)
        Assert.Equal({"Neues Element: FENSTER"}, Texts(sheet.Nodes(2).Nodes))
        Assert.True(sheet.Nodes(0).Visible)

        ' Collapsing only hides the children, and expanding again must not load them a second
        ' time: the counts stay at 3 groups and 4 changes.
        sheet.Collapse()
        Assert.False(sheet.Nodes(0).Visible)
        Assert.True(sheet.Expand())
        Assert.Equal(3, sheet.Nodes.Count)
        Assert.Equal(4, sheet.Nodes(1).Nodes.Count)
    End Sub

    <Fact>
    Public Sub ExpandingASheet_WhoseDataCannotBeReadStaysCollapsed()
        ' The payload of this change row cannot be deserialized.
        DBLayer.InsertUpdateChange(m_ds, Guid.NewGuid(), m_Open, "/plans/KG.dwg", "/plans/KG.dwf", "Markup_1", {1, 2, 3}, "OPEN", 7)
        Dim tree = Show()
        Dim header = tree.TreeView.Nodes(1)
        Dim sheet = header.Nodes.Cast(Of MarkupBaseNode)().Single(Function(n) n.Text = "/plans/KG.dwg").Nodes(0)
        Assert.True(header.Expand() AndAlso sheet.Parent.Expand())
        ' The dialog helper answers the error message with OK; sheet.Expand then fails and the
        ' dummy stays the sheet's only child.
        Dim message = AnswerDialog(DialogResult.OK)
        Assert.False(sheet.Expand())
        Assert.NotNull(message())
        Assert.IsType(Of MarkupDummyNode)(sheet.Nodes.Cast(Of Object)().Single())
    End Sub

    <Fact>
    Public Sub RefreshRightClickViewsAndCloudSync()
        Dim tree = Show()
        DBLayer.UpdateHeaderDescription(m_ds, m_Released, "Keller Nord", 8)
        ' Refresh reads the headers again, so the renamed description appears.
        Child(Of Button)(tree, "cmdRefresh").PerformClick()
        Assert.Equal({"Keller Nord", "Umbau EG"}, Descriptions(tree))

        Dim grid = tree.TreeView
        Dim cell = grid.GetCellDisplayRectangle(2, 1, False)
        ' A right mouse-down inside cell (2,1) is sent through the protected OnMouseDown, which
        ' selects exactly that cell and makes the second header the selected node.
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(grid, {New MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0)})
        Assert.Equal(1, grid.SelectedCells.Count)
        Assert.Same(grid.Nodes(1), tree.SelectedTreeNode)

        ' A width change is saved at once under the current user and process name.
        grid.Columns("colRemark").Width = 140
        Dim saved = DBLayer.SelectView(m_ds, Utilites.Info.UserName, Process.GetCurrentProcess().ProcessName)
        Assert.Equal("140", saved.Select("Spaltenname = 'colRemark'").Single()("Value").ToString())
        tree.SaveView("amuster", "host")
        grid.Columns("colRemark").Width = 60
        tree.LoadView("amuster", "host")
        Assert.Equal(140, grid.Columns("colRemark").Width)
        ' The view is stored as one row per column.
        Assert.Equal(grid.Columns.Count, DBLayer.SelectView(m_ds, "amuster", "host").Rows.Count)

        ' A closed cloud document whose Aktenzeichnung equals the open header's key is what the
        ' sync works on.
        Dialogs.ClosedDocuments.Add(New CloudDocument With {.Aktenzeichnung = m_Open.ToString()})
        Try
            CloudServices.CloudServices.CurrentUser = Nothing
            ' Without a signed-in user, the sync only shows a dialog and the layer states stay
            ' OPEN.
            Dim question = AnswerDialog(DialogResult.OK)
            Child(Of Button)(tree, "bCloudSync").PerformClick()
            Assert.NotNull(question())
            Assert.Equal({"OPEN"}, Rows(DBLayer.SelectLayer(m_ds, m_Open), "STATE").Distinct())

            CloudServices.CloudServices.CurrentUser = New CloudUser With {.URL = "http://localhost/cloud", .UserName = "amuster", .Password = "geheim"}
            ' With a user set, both the header and the layer rows become REVIEW, and the state
            ' cell reads "Eingearbeitet".
            Child(Of Button)(tree, "bCloudSync").PerformClick()
            Assert.Equal({"REVIEW"}, Rows(DBLayer.SelectHeader(m_ds, m_Open), "STATE"))
            Assert.Equal({"REVIEW"}, Rows(DBLayer.SelectLayer(m_ds, m_Open), "STATE").Distinct())
            Assert.Equal("Eingearbeitet", tree.TreeView.Nodes.Cast(Of MarkupHeaderNode)().Single(Function(n) n.Description = "Umbau EG").Cells(10).Value)
        Finally
            ' The document list and the current user are shared state, so they are reset even if
            ' an assertion fails.
            Dialogs.ClosedDocuments.Clear()
            CloudServices.CloudServices.CurrentUser = Nothing
        End Try
    End Sub

End Class
