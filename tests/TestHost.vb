Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests set up as the host would: a new database file, the user, drawing elements.</summary>
Friend Module TestHost

    Friend Function NewDataSource() As ISHDataSource
        Dim folder = Path.Combine(Path.GetTempPath(), "markup-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        PlugInManager.Instance.SecurityProvider.CurrentUser = New SecurityUser With {.Name = "Anna Muster", .ID = 7, .User = "amuster"}
        Return New ISHDataSource(Path.Combine(folder, "markup.db"))
    End Function

    Friend Function WithNode(Of T As ISHGBase)(element As T, ParamArray fields As String()) As T
        Dim node As New ISHGraphNode With {.ThemeStr = "Raum"}
        For i = 0 To fields.Length - 1 Step 2
            node.ThemeFieldValColl(fields(i)) = fields(i + 1)
        Next
        element.AttachedObjects = node
        Return element
    End Function

    Friend Function Icon(name As String, x As Double, y As Double, Optional layer As String = "0") As ISHGIcon
        Return WithNode(New ISHGIcon With {.Name = name, .X = x, .Y = y, .LayerName = layer, .BlockName = "ICON", .GewerkID = 3, .ConfigId = 5}, "NR", name)
    End Function

    Friend Function Instance(name As String, block As String, x As Double, y As Double) As ISHGGroupInstance
        Dim inst = WithNode(New ISHGGroupInstance With {.Name = name, .BlockName = block, .X = x, .Y = y, .LayerName = "0", .GewerkID = 3, .ConfigId = 5}, "NR", name)
        inst.Attributes.Add(New ISHGAttribute With {.Name = name & "_A", .AcadTag = "NR", .ParentElementName = name, .Parent = inst, .X = x + 1, .Y = y + 1})
        Return inst
    End Function

    Friend Function Rows(table As DataTable, column As String) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) r(column).ToString()).ToArray()
    End Function

    ''' <summary>Runs the action and gives what it wrote to standard output, or to standard error.</summary>
    Friend Function Captured(action As Action, Optional standardError As Boolean = False) As String
        Dim before = If(standardError, Console.Error, Console.Out)
        Dim writer As New StringWriter()
        If standardError Then Console.SetError(writer) Else Console.SetOut(writer)
        Try
            action()
        Finally
            If standardError Then Console.SetError(before) Else Console.SetOut(before)
        End Try
        Return writer.ToString()
    End Function

    ''' <summary>
    ''' The data source of the project active when Markup.Instance is first built. Building it starts
    ''' a palette load that nobody waits for; with no symbols folder set it ends at once.
    ''' </summary>
    Friend ReadOnly Property HostDataSource As ISHDataSource
        Get
            If XMLProject.ActiveProject Is Nothing Then
                XMLProject.ActiveProject = New XMLProject With {.DefaultDataSource = NewDataSource()}
                FMMarkup.SymbolsRootPath = Nothing
                Assert.NotNull(Markup.Instance)
                Threading.Thread.Sleep(200)
            End If
            Return XMLProject.ActiveProject.DefaultDataSource
        End Get
    End Property

    ''' <summary>
    ''' Opens a drawing as the host does: icons S1 and S2, group instance G1 with an attribute, polyline
    ''' P1 and text T1 under an ISH layer, made current and main document, then XMLDocChanged.
    ''' </summary>
    Friend Function OpenDrawing(Optional dwgPath As String = Nothing) As XMLDoc
        Dim ds = HostDataSource
        Dim name = "/plans/" & Guid.NewGuid().ToString("N")
        Dim doc As New XMLDoc With {.DWGPath = If(dwgPath, name & ".dwg"), .XMLPath = name & ".dwf.xml"}
        doc.GraphDoc.LayerManager.AddLayer("ISH")
        For Each element As ISHGBase In {Icon("S1", 0, 0), Icon("S2", 5, 5), Instance("G1", "TUER", 10, 10),
                                         WithNode(New ISHGPolyLine With {.Name = "P1", .LayerName = "0", .Area = 4}),
                                         WithNode(New ISHGText With {.Name = "T1", .LayerName = "0", .Text = "Eingang"})}
            element.Document = doc.GraphDoc
            doc.GraphDoc.GraphObjects.Add(element, element.Name)
        Next
        XMLDoc.CurrentXMLDoc = doc
        XMLDoc.MainXMLDoc = doc
        Markup.Instance.XMLDocChanged(doc)
        Return doc
    End Function

    ''' <summary>
    ''' Answers the next modal dialog (a MsgBox) with the result. The function stops waiting and gives
    ''' the dialog's caption, or Nothing when none came.
    ''' </summary>
    Friend Function AnswerDialog(result As DialogResult) As Func(Of String)
        Dim caption As String = Nothing
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In New ArrayList(Application.OpenForms)
                                       If form.Modal Then
                                           timer.Stop()
                                           caption = form.Text
                                           form.DialogResult = result
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Return Function()
                   timer.Stop()
                   Return caption
               End Function
    End Function

End Module
