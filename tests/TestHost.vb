Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.XMLStructure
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

    ''' <summary>Runs the action and gives what it wrote to standard output.</summary>
    Friend Function StandardOutput(action As Action) As String
        Dim before = Console.Out
        Dim writer As New StringWriter()
        Console.SetOut(writer)
        Try
            action()
        Finally
            Console.SetOut(before)
        End Try
        Return writer.ToString()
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
