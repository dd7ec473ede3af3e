' Shows markup headers in a tree grid, grouped by drawing name and then DWF name, with markup,
' change and new-item nodes loaded only when a DWF node is expanded. LazyBuildTree reads header
' and layer rows through DBLayer and filters them by the user's group level, the current drawing
' and the checked status menu items. It copies each DWF's element rows into that node's Tag and
' puts a dummy child beneath it. tgvMarkup_NodeExpanding later replaces the dummy with folder
' nodes built from those rows. The data source, security policy and user id stored by the first
' build are reused by the refresh, filter, checkbox and cloud sync handlers, so BuildTree must run
' before any of them. Column widths are saved and restored per user and process through DBLayer.
Imports System.Data
Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports Secure.Interface
Imports System.Windows.Forms
Imports ISH.WinForms

Public Class ucMarkupTree

#Region "Events"

    ''' <summary>
    ''' Raised for every selection change in tgvMarkup, passing the grid as sender; use
    ''' SelectedTreeNode to read the selected node.
    ''' </summary>
    Public Event SelectionChanged As EventHandler

#End Region

#Region "Properties"

    ''' <summary>
    ''' Menus are assigned to nodes while the tree is built, so a menu set later reaches existing
    ''' nodes only after the next rebuild.
    ''' </summary>
    Private m_HeaderNodeContextMenu As ContextMenuStrip
    Private m_LayerNodeContextMenu As ContextMenuStrip
    Private m_ElementNodeContextMenu As ContextMenuStrip
    Private m_ElementChangeNodeContextMenu As ContextMenuStrip
    Private m_ElementNewItemNodeContextMenu As ContextMenuStrip
    Private m_FolderNodeContextMenu As ContextMenuStrip
    Private m_FolderChangeNodeContextMenu As ContextMenuStrip
    Private m_FolderNewItemContextMenu As ContextMenuStrip

    Public Property HeaderNodeContextMenu As ContextMenuStrip
        Get
            Return m_HeaderNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_HeaderNodeContextMenu = value
        End Set
    End Property

    Public Property LayerNodeContextMenu As ContextMenuStrip
        Get
            Return m_LayerNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_LayerNodeContextMenu = value
        End Set
    End Property

    Public Property ElementNodeContextMenu As ContextMenuStrip
        Get
            Return m_ElementNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_ElementNodeContextMenu = value
        End Set
    End Property

    Public Property ElementChangeNodeContextMenu As ContextMenuStrip
        Get
            Return m_ElementChangeNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_ElementChangeNodeContextMenu = value
        End Set
    End Property

    Public Property ElementNewItemNodeContextMenu As ContextMenuStrip
        Get
            Return m_ElementNewItemNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_ElementNewItemNodeContextMenu = value
        End Set
    End Property

    Public Property FolderNodeContextMenu As ContextMenuStrip
        Get
            Return m_FolderNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_FolderNodeContextMenu = value
        End Set
    End Property

    Public Property FolderChangeNodeContextMenu As ContextMenuStrip
        Get
            Return m_FolderChangeNodeContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_FolderChangeNodeContextMenu = value
        End Set
    End Property

    Public Property FolderNewItemContextMenu As ContextMenuStrip
        Get
            Return m_FolderNewItemContextMenu
        End Get
        Set(value As ContextMenuStrip)
            m_FolderNewItemContextMenu = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the button's Visible flag directly; WinForms reports Visible as False while
    ''' the control's parent is hidden, even if it was set to True.
    ''' </summary>
    Public Property ShowCloudSyncButton As Boolean
        Get
            Return bCloudSync.Visible
        End Get
        Set(value As Boolean)
            bCloudSync.Visible = value
        End Set
    End Property
    ''' <summary>
    ''' Hides or shows the checkbox only; its checked state still decides whether FilterDwgName is
    ''' applied in LazyBuildTree.
    ''' </summary>
    Public Property ShowFilterDwgCheck As Boolean
        Get
            Return chkFilterCurrentPlan.Visible
        End Get
        Set(value As Boolean)
            chkFilterCurrentPlan.Visible = value
        End Set
    End Property

    Public ReadOnly Property TreeView As TreeGridView
        Get
            Return tgvMarkup
        End Get
    End Property

    ''' <summary>
    ''' Uses the first selected cell's row, which is the row a right-click selects in
    ''' tgvMarkup_MouseDown; Nothing when no cell is selected.
    ''' </summary>
    Public ReadOnly Property SelectedTreeNode As MarkupBaseNode
        Get
            If tgvMarkup.SelectedCells.Count > 0 Then
                ' CType requires the row to be a MarkupBaseNode; every node this control adds to
                ' tgvMarkup derives from one of the Markup node types.
                Return CType(tgvMarkup.SelectedCells(0).OwningRow, MarkupBaseNode)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the SelectedRows collection of dgNodes, typed as Object, so callers must cast it
    ''' themselves.
    ''' </summary>
    Public ReadOnly Property SelectedGridRows As Object
        Get
            Return dgNodes.SelectedRows
        End Get
    End Property

    Public Event NodeSelect As EventHandler(Of TreeViewEventArgs)
    Public Event NodeDoubleClick As EventHandler(Of TreeNodeMouseClickEventArgs)

    ''' <summary>
    ''' Stored by LazyBuildTree and reused by every rebuild, by the view saving methods and by cloud
    ''' sync.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_secPol As ISecurityPolicy
    Private m_UserId As Integer

    Private m_FilterDwgName As String

    Public Property FilterDwgName As String
        Get
            Return m_FilterDwgName
        End Get
        Set(value As String)
            ' A rebuild happens only when the name really changes and a tree has already been
            ' built, because m_secPol is set only by LazyBuildTree.
            Dim rebuild As Boolean = m_FilterDwgName <> value
            m_FilterDwgName = value
            If rebuild = True AndAlso m_secPol IsNot Nothing Then
                ' Rebuilds even when chkFilterCurrentPlan is unchecked; in that case the new name
                ' has no effect on the result.
                BuildTree(m_ds, m_secPol, m_UserId, True)
            End If
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()

        InitializeComponent()
        ' The sorter applies to trvMarkup; tgvMarkup nodes keep the order in which LazyBuildTree
        ' adds them.
        Me.trvMarkup.TreeViewNodeSorter = New MarkupTreeSorter
        ' With auto generation off, FillGrid's DataTable fills only the columns defined in the
        ' designer.
        dgNodes.AutoGenerateColumns = False
    End Sub

#End Region

#Region "Methods"

    Public Sub BuildTree(ds As ISHDataSource,
                         secPol As ISecurityPolicy,
                         userId As Integer,
                         Optional rebuild As Boolean = False)

        ' Every public rebuild goes through LazyBuildTree, so the optional rebuild flag is passed
        ' on unchanged.
        LazyBuildTree(ds, secPol, userId, rebuild)

    End Sub

    Public Sub LazyBuildTree(ds As ISHDataSource,
                             secPol As ISecurityPolicy,
                             userId As Integer,
                             Optional rebuild As Boolean = False)
        ' These three values let later handlers rebuild the tree without the caller passing them
        ' again.
        m_ds = ds
        m_secPol = secPol
        m_UserId = userId


        '#################################################################
        'Neu einlesen
        '#################################################################
        rebuild = True
        '#################################################################

        If rebuild = True Then
            ' Each top-level node is disposed depth-first by ClearTree before the grid's node
            ' collection is emptied.
            For Each node As TreeGridNode In tgvMarkup.Nodes
                ClearTree(node)
            Next
            tgvMarkup.Nodes.Clear()
        End If

        'Status der Kopfdaten zurücksetzen
        Dim dtHeader As DataTable = Nothing
        Dim dtLayer As DataTable = Nothing
        ' An empty filter means every drawing is included; the current drawing name is used only
        ' while the checkbox is checked.
        Dim dwgFilter As String = If(chkFilterCurrentPlan.Checked, FilterDwgName, String.Empty)

        Dim markupStatus As String

        'Header und Layer selektieren
        If secPol.GroupLevel <= 100 Then
            ' A group level of 100 or less reads all headers and layers; higher levels read only
            ' those tied to userId.
            dtHeader = DBLayer.SelectHeader(ds)
            dtLayer = DBLayer.SelectLayerWithoutData(ds, dwgFilter)
        Else
            dtHeader = DBLayer.SelectHeader(ds, userId)
            dtLayer = DBLayer.SelectLayerWithoutData(ds, userId, dwgFilter)
        End If

        ' With a drawing filter, headers that own no matching layer are removed. Example: layers
        ' on drawing A exist only for header H1, so header H2 is deleted even if it has layers on
        ' other drawings.
        If dwgFilter <> String.Empty Then
            Dim headerUids As New HashSet(Of Guid)
            For Each row In dtLayer.Rows
                Dim headerUid As Guid = row("HEADER_UID")
                If Not headerUids.Contains(headerUid) Then
                    headerUids.Add(headerUid)
                End If
            Next
            For Each header In dtHeader.Rows
                Dim headerUid As Guid = header("UID")

                If Not headerUids.Contains(headerUid) Then
                    ' Delete marks the row inside the loop; AcceptChanges below then drops marked
                    ' rows so the grouping query never reads a deleted row.
                    header.Delete()
                End If
            Next
            dtHeader.AcceptChanges()
        End If

        'Anzeige filtern
        markupStatus = ""
        ' Builds a semicolon-terminated list of wanted states. Example: only Open and Closed
        ' checked gives "OPEN;CLOSED;". A header with state CLOSED passes because "CLOSED;" is
        ' found in that list.
        If mnuFilterOpen.Checked Then markupStatus &= "OPEN;"
        If mnuFilterReleased.Checked Then markupStatus &= "RELEASED;"
        If mnuFilterReviewed.Checked Then markupStatus &= "REVIEW;"
        If mnuFilterClosed.Checked Then markupStatus &= "CLOSED;"
        If mnuFilterInvalid.Checked Then markupStatus &= "INVALID;"
        If mnuFilterAborted.Checked Then markupStatus &= "ABORTED;"
        If mnuFilterFixed.Checked Then markupStatus &= "FIXED;"
        If mnuFilterCloudExport.Checked Then markupStatus &= "CLOUDEXPORT;"

        'Gruppieren
        Dim dwgGroupings = From header As DataRow In dtHeader.Rows
                           Group Join layer As DataRow In dtLayer.Rows
                           On header("UID").ToString() Equals layer("HEADER_UID").ToString()
                           Into g = Group
                           Select header, dwgs = (From layer In g
                                                  Group By dwgName = layer("DWG_NAME").ToString()
                                                  Into dwgs = Group
                                                  Select dwgName, dwfs = (From layer In dwgs
                                                                          Group By dwfName = layer("DWF_NAME").ToString()
                                                                          Into elements = Group
                                                                          Select dwfName, elements)
                                                 )
                           Where markupStatus.Contains(header("STATE").ToString + ";")

        'Treeview aufbauen
        For Each group In dwgGroupings

            'Header erstellen
            Dim headerNode = New MarkupHeaderNode(group.header)
            ' The header node is added to the grid before SetValue fills its cells, the same order
            ' used for every node below.
            Me.tgvMarkup.Nodes.Add(headerNode)
            headerNode.SetValue()
            headerNode.ContextMenuStrip = Me.HeaderNodeContextMenu

            For Each dwg In group.dwgs

                '[R]echtsklick erstellen
                Dim dwgNode = New MarkupFolderNode(dwg.dwgName, "dwg")
                dwgNode.ContextMenuStrip = Me.LayerNodeContextMenu

                headerNode.Nodes.Add(dwgNode)
                dwgNode.SetValue()

                For Each dwf In dwg.dwfs

                    '[D]wf erstellen
                    Dim dwfNode = New MarkupFolderNode(dwf.dwfName, "dwf")
                    dwgNode.Nodes.Add(dwfNode)
                    dwfNode.SetValue()

                    'Elemente erstellen
                    Dim elements As DataTable = Nothing
                    ' Clone copies only the schema, and ImportRow copies each row into it. The Tag
                    ' therefore stays filled after dtLayer is cleared and disposed below.
                    For Each element In dwf.elements
                        If elements Is Nothing Then
                            elements = element.Table.Clone()
                        End If
                        elements.ImportRow(element)
                    Next
                    dwfNode.Tag = elements

                    ' The dummy child gives the DWF node an expand glyph; tgvMarkup_NodeExpanding
                    ' treats it as the sign that the node has not been loaded yet.
                    Dim subNode = New MarkupDummyNode
                    dwfNode.Nodes.Add(subNode)

                Next
            Next
        Next

        'Rückgabetabelle aufräumen und freigeben
        If dtHeader IsNot Nothing Then
            dtHeader.Clear()
            dtHeader.Dispose()
            dtHeader = Nothing
        End If

        'Rückgabetabelle aufräumen und freigeben

        If dtLayer IsNot Nothing Then
            dtLayer.Clear()
            dtLayer.Dispose()
            dtLayer = Nothing
        End If

        ' Forces a full garbage collection and waits for finalizers after each build, so every
        ' rebuild pays this cost on the UI thread.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' For each layer row of the header, builds a layer node and adds a "Redlining" folder when
    ''' GetElementNodes returns an array.
    ''' </summary>
    Private Function GetLayerNodes(ds As ISHDataSource, headerGuid As Guid) As MarkupLayerNode()
        Dim dt As DataTable = DBLayer.SelectLayer(ds, headerGuid)

        Dim nodes As New List(Of MarkupLayerNode)

        For Each row As DataRow In dt.Rows
            Dim newNode = New MarkupLayerNode(row, m_LayerNodeContextMenu)
            ' Reads the layer's serialized data once per row through GetElementNodes.
            Dim elementNodes As MarkupElementNode() = GetElementNodes(newNode.Uid, row)

            If elementNodes IsNot Nothing Then
                Dim newFolder = New MarkupFolderNode("Redlining")
                newNode.Nodes.Add(newFolder)
            End If

            nodes.Add(newNode)
        Next

        Return nodes.ToArray

    End Function

    ''' <summary>
    ''' Loads the layer's DATA blob by UID, deserializes it into a list of graphic objects and wraps
    ''' each one in an element node that shares the layer row and context menu.
    ''' </summary>
    Private Function GetElementNodes(layerGuid As Guid, row As DataRow) As MarkupElementNode()

        Dim dt As DataTable = DBLayer.SelectLayerByLayerUid(m_ds, layerGuid)

        ' Stays Nothing when no layer row is found; that value is still passed to
        ' DeserialzeLayerData.
        Dim data As Byte() = Nothing
        If dt.Rows.Count > 0 Then
            data = dt.Rows(0)("DATA")
        End If

        Dim dataSet As ArrayList = DBLayer.DeserialzeLayerData(data)
        Dim nodes As New List(Of MarkupElementNode)

        If dataSet IsNot Nothing AndAlso dataSet.Count > 0 Then
            ' Item 0 is skipped, so a list holding one item yields an empty array. An empty or
            ' Nothing list also yields an empty array, never Nothing.
            For idx As Integer = 1 To dataSet.Count - 1
                nodes.Add(New MarkupElementNode(layerGuid, DirectCast(dataSet.Item(idx), ISHGBase), row, Me.ElementNodeContextMenu))
            Next
        End If

        Return nodes.ToArray
        'start mit 1 (wegen Dummy bei layer ein)
    End Function

    ''' <summary>
    ''' Reads the header's changes in Released state and deserializes each row's DATA into a change
    ''' node with the change context menu.
    ''' </summary>
    Private Function GetChangeNodes(ds As ISHDataSource, headerGuid As Guid) As MarkupElementChangeNode()

        Dim dt As DataTable = DBLayer.SelectChange(ds, headerGuid, New String() {MarkupStates.Released})

        Dim nodes As New List(Of MarkupElementChangeNode)

        'Einzelne Änderungen
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                Dim changeData As MarkupChange = DBLayer.DeSerializeChangeData(row("DATA"))
                Dim newNode = New MarkupElementChangeNode(headerGuid, changeData, row, Me.ElementChangeNodeContextMenu)
                nodes.Add(newNode)
            Next
        End If

        Return nodes.ToArray
    End Function

    ''' <summary>
    ''' Builds one change node from an already loaded DATA blob; tgvMarkup_NodeExpanding uses it for
    ''' rows flagged IS_CHANGE.
    ''' </summary>
    Private Function GetChangeNode(headerGuid As Guid, data As Byte(), row As DataRow) As MarkupElementChangeNode

        Dim changeData As MarkupChange = DBLayer.DeSerializeChangeData(data)
        Dim newNode = New MarkupElementChangeNode(headerGuid, changeData, row, Me.ElementChangeNodeContextMenu)

        Return newNode
    End Function

    ''' <summary>
    ''' Like GetChangeNodes, but filters to rows with STATE 'RELEASED' through a DataView instead of
    ''' the query.
    ''' </summary>
    Private Function GetNewItemNodes(ds As ISHDataSource, headerGuid As Guid) As MarkupElementNewItemNode()

        Dim dt As DataTable = DBLayer.SelectNewItem(ds, headerGuid)

        Dim nodes As New List(Of MarkupElementNewItemNode)

        'Einzeln Neuanlagen
        If dt IsNot Nothing Then
            Dim view As New DataView(dt, "STATE='RELEASED'", "", DataViewRowState.CurrentRows)

            For Each rowView As DataRowView In view
                ' DeSerializeChangeData is also used for new items; its result is assigned to a
                ' MarkupNewItem.
                Dim newItemData As MarkupNewItem = DBLayer.DeSerializeChangeData(rowView("DATA"))
                Dim newNode = New MarkupElementNewItemNode(headerGuid, newItemData, rowView.Row, Me.ElementNewItemNodeContextMenu)
                nodes.Add(newNode)
            Next
        End If

        Return nodes.ToArray
    End Function

    ''' <summary>
    ''' Builds one new-item node from a loaded DATA blob; tgvMarkup_NodeExpanding uses it for rows
    ''' flagged IS_NEW.
    ''' </summary>
    Private Function GetNewItemNode(headerGuid As Guid, data As Byte(), row As DataRow) As MarkupElementNewItemNode

        Dim newItemData As MarkupNewItem = DBLayer.DeSerializeChangeData(data)
        Dim newNode = New MarkupElementNewItemNode(headerGuid, newItemData, row, Me.ElementNewItemNodeContextMenu)

        Return newNode
    End Function


    ''' <summary>
    ''' Disposes children before their parent, depth-first, so every node of the subtree is
    ''' disposed.
    ''' </summary>
    Private Sub ClearTree(node As TreeGridNode)
        If node.HasChildren Then
            For Each child As TreeGridNode In node.Nodes
                ClearTree(child)
            Next
        End If
        node.Dispose()
        node = Nothing
    End Sub

    ''' <summary>
    ''' Shows in dgNodes every element and change node beneath a header or folder node; any other
    ''' node type leaves the grid unchanged.
    ''' </summary>
    Private Sub FillGrid(parentNode As MarkupBaseNode)

        'Lambda zur berechnung rekursiven ermittlung der Childnodes
        Dim GetChildren = Function(node As MarkupBaseNode)
                              Dim children As New List(Of MarkupBaseNode)
                              For Each n As MarkupBaseNode In node.Nodes
                                  children.Add(n)
                              Next
                              Return children
                          End Function


        'Nodes gemäß der Selektion filtern
        Select Case parentNode.GetType().ToString()
            ' The match uses the exact runtime type name, so subclasses of these node types are
            ' not handled.
            Case GetType(MarkupHeaderNode).ToString, GetType(MarkupFolderNode).ToString

                ' IterH lists children before their parent. Example: folder F holding element E
                ' yields E, then F, and the Where keeps only E.
                Dim nodesToDisplay = From node In Me.IterH(Of MarkupBaseNode)(parentNode.Nodes, GetChildren)
                                     Select node
                                     Where TypeOf node Is MarkupElementNode OrElse TypeOf node Is MarkupElementChangeNode

                Me.dgNodes.DataSource = NodesToTable(nodesToDisplay)

        End Select
    End Sub

    ''' <summary>
    ''' Each row keeps the tree node itself in the NODE column next to its icon and text, so grid
    ''' rows can lead back to their nodes.
    ''' </summary>
    Private Function NodesToTable(nodes As IEnumerable(Of TreeNode)) As DataTable
        Dim dt As New DataTable

        dt.Columns.Add("ART_ICON", GetType(Image))
        dt.Columns.Add("BEMERKUNG")
        dt.Columns.Add("NODE", GetType(TreeNode))

        For Each node In nodes
            Dim row = dt.NewRow
            ' Looks the icon up in imgTree by the node's ImageKey; a key missing from the list
            ' leaves the cell Nothing.
            row("ART_ICON") = imgTree.Images.Item(node.ImageKey)
            row("BEMERKUNG") = node.Text
            row("NODE") = node
            dt.Rows.Add(row)
        Next

        ' Marks every row as unchanged before the table becomes the grid's data source.
        dt.AcceptChanges()

        Return dt

    End Function

    Private Sub trvMarkup_AfterSelect(sender As Object,
                                      e As TreeViewEventArgs) Handles trvMarkup.AfterSelect

        ' Forwards the tree view's event with the tree view as sender.
        RaiseEvent NodeSelect(sender, e)
    End Sub

    Private Sub trvMarkup_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles trvMarkup.NodeMouseDoubleClick
        RaiseEvent NodeDoubleClick(sender, e)
    End Sub

    Private Sub trvMarkup_MouseDown(sender As Object, e As MouseEventArgs) Handles trvMarkup.MouseDown
        ' A right-click first selects the node under the pointer, so a context menu opened by that
        ' click acts on that node.
        If (e.Button = MouseButtons.Right) Then
            Dim hti As TreeViewHitTestInfo = trvMarkup.HitTest(e.Location)
            If ((hti IsNot Nothing) AndAlso (hti.Node IsNot Nothing)) Then
                trvMarkup.SelectedNode = hti.Node
            End If

        End If
    End Sub

    ''' <summary>
    ''' Recursive, post-order flattening. Each item's descendants are added before the item itself,
    ''' and a selector result of Nothing stops the descent at that item.
    ''' </summary>
    Private Function IterH(Of T)(ByVal source As IEnumerable, ByVal selector As Func(Of T, IEnumerable(Of T))) As IEnumerable(Of T)
        Dim returnValue As New List(Of T)
        For Each item As T In source
            Dim children As IEnumerable(Of T) = selector.Invoke(item)
            If children IsNot Nothing Then
                returnValue.AddRange(IterH(children, selector))
            End If
            returnValue.Add(item)
        Next
        Return returnValue
    End Function


#End Region

#Region "Events"

#Region "Designer"

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        ' Rebuilds with the values stored by the last build, so every filter menu state is read
        ' anew.
        BuildTree(m_ds, m_secPol, m_UserId)
    End Sub

    ''' <summary>
    ''' One handler for all status filter items; the rebuild reads every item's Checked state, not
    ''' only the one that was clicked.
    ''' </summary>
    Private Sub mnuFilter_Click(sender As Object, e As EventArgs) Handles mnuFilterClosed.Click, mnuFilterCloudExport.Click, mnuFilterFixed.Click, mnuFilterReviewed.Click, mnuFilterReleased.Click, mnuFilterInvalid.Click, mnuFilterOpen.Click, mnuFilterAborted.Click
        BuildTree(m_ds, m_secPol, m_UserId)
    End Sub


#End Region

#Region "FormLayoutSaver"

    ''' <summary>
    ''' Writes one Width record per tgvMarkup column, keyed by user, process and column name; m_ds
    ''' must already be set by a build.
    ''' </summary>
    Public Sub SaveView(UserName As String,
                        ProcessName As String)

        'Columns speichern
        For Each column As DataGridViewColumn In tgvMarkup.Columns
            DBLayer.InsertUpdateView(m_ds, UserName, ProcessName, column.Name, "Width", column.Width)
        Next

    End Sub

    Public Sub LoadView(UserName As String,
                        ProcessName As String)

        'Columns laden
        Dim dt As DataTable = DBLayer.SelectView(m_ds, UserName, ProcessName)

        For Each row In dt.Rows
            ' Columns are looked up by the stored name. Setting Width raises ColumnWidthChanged,
            ' which writes the same value back through DBLayer.
            tgvMarkup.Columns(row("Spaltenname").ToString).Width = CInt(row("Value"))
        Next

    End Sub

    Public Sub SaveView()
        ' Uses the current process name, so each executable hosting this control keeps its own
        ' widths.
        SaveView(Utilites.Info.UserName, Process.GetCurrentProcess.ProcessName)
    End Sub

    Public Sub LoadView()
        LoadView(Utilites.Info.UserName, Process.GetCurrentProcess.ProcessName)
    End Sub

    ''' <summary>
    ''' Saves the resized column once a data source is set; the designer sets widths before that,
    ''' and the first BuildTree sizes the tree column before LoadView reads the saved widths.
    ''' </summary>
    Private Sub tgvMarkup_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles tgvMarkup.ColumnWidthChanged
        If m_ds IsNot Nothing Then
            ' Saves on every width change, including changes made by LoadView.
            DBLayer.InsertUpdateView(m_ds, Utilites.Info.UserName, Process.GetCurrentProcess.ProcessName, e.Column.Name, "Width", e.Column.Width)
        End If
    End Sub

    Private Sub tgvMarkup_MouseDown(sender As Object, e As MouseEventArgs) Handles tgvMarkup.MouseDown
        Try
            ' A right-click on a cell clears the selection and selects that cell, so
            ' SelectedTreeNode and SelectionChanged refer to the clicked row. Clicks on headers,
            ' which have index -1, are ignored.
            If e.Button = MouseButtons.Right Then
                Dim hittestInfo As DataGridView.HitTestInfo = tgvMarkup.HitTest(e.X, e.Y)
                If hittestInfo IsNot Nothing AndAlso hittestInfo.RowIndex > -1 AndAlso hittestInfo.ColumnIndex > -1 Then
                    tgvMarkup.ClearSelection()
                    Dim node As TreeGridNode = tgvMarkup.GetNodeForRow(hittestInfo.RowIndex)
                    If node IsNot Nothing Then
                        node.Cells(hittestInfo.ColumnIndex).Selected = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are shown through LogHandler instead of being raised to the caller.
            LogHandler.ShowError(GetType(ucMarkupTree), "Fehler beim wählen der Zeile." & vbNewLine & ex.Message, ex)
        End Try
    End Sub


#End Region

#Region "Grid"

    Private Sub tgvMarkup_SelectionChanged(sender As Object, e As EventArgs) Handles tgvMarkup.SelectionChanged
        RaiseEvent SelectionChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Loads a DWF node's content the first time it is expanded. The dummy child marks an unloaded
    ''' node and is removed first, so later expansions skip this block.
    ''' </summary>
    Private Sub tgvMarkup_NodeExpanding(sender As Object, e As ExpandingEventArgs) Handles tgvMarkup.NodeExpanding

        Try

            'Knoten erweitern
            'Tag vom Node (ein Element) seinen Kindern mitgeben

            If e.Node.Nodes.Count > 0 AndAlso e.Node.Nodes(0).GetType Is GetType(MarkupDummyNode) Then

                'Dummy löschen
                e.Node.Nodes(0).Remove()

                ' Only the node's image key picks the case, so only nodes drawn with the "dwf"
                ' image are loaded here.
                Dim imageKey As String = imgTree.Images.Keys(e.Node.ImageIndex).ToLower

                Select Case imageKey
                    Case "dwf"

                        '[E]lemente einlesen
                        If e.Node.Tag Is Nothing Then
                        ElseIf TypeOf e.Node.Tag Is DataTable Then

                            ' Four folders are created first: markups, changes, copies and new
                            ' elements, each with a different image. Empty ones are removed after
                            ' the rows are sorted in.
                            Dim nodeMarkups As New MarkupFolderNode("Markierungen", "RevisionCloud")
                            e.Node.Nodes.Add(nodeMarkups)
                            nodeMarkups.SetValue()

                            Dim nodeChanges As New MarkupFolderNode("Änderungen", "Tools")
                            e.Node.Nodes.Add(nodeChanges)
                            nodeChanges.SetValue()

                            Dim nodeCopiedMarkups As New MarkupFolderNode("Kopierte", "Folder")
                            e.Node.Nodes.Add(nodeCopiedMarkups)
                            nodeCopiedMarkups.SetValue()

                            Dim nodeNewItems As New MarkupFolderNode("Neue Elemente", "Folder")
                            e.Node.Nodes.Add(nodeNewItems)
                            nodeNewItems.SetValue()

                            nodeMarkups.ContextMenuStrip = Me.FolderNodeContextMenu
                            nodeChanges.ContextMenuStrip = Me.FolderChangeNodeContextMenu
                            nodeNewItems.ContextMenuStrip = Me.FolderNewItemContextMenu

                            ' Each element row lands in exactly one folder, checked in order:
                            ' plain layer, then IS_CHANGE, IS_COPY and IS_NEW. Copied rows add no
                            ' node.
                            For Each element In DirectCast(e.Node.Tag, DataTable).Rows

                                'Entweder ist es ein Change/NewItem ODER Element
                                If element("IS_CHANGE") = False AndAlso element("IS_COPY") = False AndAlso element("IS_NEW") = False Then
                                    ' A plain layer row can yield several markup nodes, one for
                                    ' each graphic object in its data after the first.
                                    Dim childNodes = GetElementNodes(element("UID"), element)
                                    For Each child In childNodes
                                        nodeMarkups.Nodes.Add(child)
                                        child.SetValue()
                                    Next

                                ElseIf element("IS_CHANGE") = True Then
                                    ' Change and new-item rows need a second query for their DATA
                                    ' by UID; Rows(0) throws when nothing is found, which leads to
                                    ' the Catch below.
                                    Dim changedItem = GetChangeNode(element("HEADER_UID"),
                                                                     DBLayer.SelectLayerByUid(m_ds, element("UID")).Rows(0)("DATA"),
                                                                     element)

                                    nodeChanges.Nodes.Add(changedItem)
                                    changedItem.SetValue()

                                ElseIf element("IS_COPY") = True Then
                                    Debug.Print("")
                                ElseIf element("IS_NEW") = True Then

                                    Dim newItem = GetNewItemNode(element("HEADER_UID"),
                                                                 DBLayer.SelectLayerByUid(m_ds, element("UID")).Rows(0)("DATA"),
                                                                 element)

                                    nodeNewItems.Nodes.Add(newItem)
                                    newItem.SetValue()

                                Else
                                    Debug.Print("")
                                End If

                            Next

                            'leere Verzeichnisse löschen
                            If nodeMarkups.Nodes.Count = 0 Then nodeMarkups.Remove()
                            ' The new-items folder is not checked here, so it remains visible even
                            ' when it is empty.
                            If nodeChanges.Nodes.Count = 0 Then nodeChanges.Remove()
                            If nodeCopiedMarkups.Nodes.Count = 0 Then nodeCopiedMarkups.Remove()

                            'Daten aufräumen
                            DirectCast(e.Node.Tag, DataTable).Dispose()
                            e.Node.Tag = Nothing

                        End If

                End Select

            End If

        Catch ex As Exception
            ' On any error, the partly built children are dropped, a dummy is put back and the
            ' expansion is cancelled. The Tag is still set, so the next expansion tries again.
            e.Node.Nodes.Clear()
            e.Node.Nodes.Add(New MarkupDummyNode)
            MsgBox("Fehler beim Auslesen der Daten!" & vbNewLine & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
            e.Cancel = True
        End Try

    End Sub

#End Region

#Region "CloudSync"

    Private Sub bCloudSync_Click(sender As Object, e As EventArgs) Handles bCloudSync.Click
        Try
            ' Needs a stored cloud user; otherwise only a message is shown and nothing changes.
            If CloudServices.CloudServices.CurrentUser IsNot Nothing Then
                Dim err As String = Nothing
                Dim cloud = New CloudServices.CloudServices(CloudServices.CloudServices.CurrentUser.URL)
                cloud.Login(CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, "")
                ' err is filled by the call on failure; a non-Nothing value is rethrown below and
                ' shown by the Catch.
                Dim closedDocuments = CloudServices.Dialogs.GetMarkupClosedDocuments(cloud, CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, 4224, 14, err, Nothing)

                If err Is Nothing Then
                    If closedDocuments IsNot Nothing Then
                        For Each doc In closedDocuments
                            If doc IsNot Nothing Then
                                If doc.Aktenzeichnung IsNot Nothing AndAlso doc.Aktenzeichnung IsNot String.Empty Then
                                    If doc.Aktenzeichnung <> "" Then
                                        ' Aktenzeichnung must hold a Guid string. Any other text
                                        ' throws here, which ends the loop, but states already
                                        ' updated for earlier documents stay changed.
                                        Dim headerUID As New Guid(doc.Aktenzeichnung)
                                        ' Sets both the header and all of its layers to Review on
                                        ' behalf of m_UserId.
                                        DBLayer.UpdateHeaderState(Me.m_ds, headerUID, MarkupStates.Review, m_UserId)
                                        DBLayer.UpdateLayerStateByHeaderUid(Me.m_ds, headerUID, MarkupStates.Review, m_UserId)
                                    End If
                                End If
                            End If
                        Next
                        ' Rebuilds through the refresh button only when a document list came back,
                        ' even if it held no usable entries.
                        Me.cmdRefresh.PerformClick()
                    End If
                Else
                    Throw New Exception(err)
                End If
            Else
                MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Sncronisieren aufgetreten." & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation)
        End Try
    End Sub

#End Region

    Private Sub mnuFilterFixed_Click(sender As Object, e As EventArgs) Handles mnuFilterFixed.Click

    End Sub

    Private Sub chkFilterCurrentPlan_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterCurrentPlan.CheckedChanged
        ' Rebuilds only after a first build has stored the security policy, so toggling the box
        ' before that does nothing.
        If m_secPol IsNot Nothing Then
            BuildTree(m_ds, m_secPol, m_UserId, True)
        End If
    End Sub

#End Region

End Class
