Imports System.IO
Imports ISH
Imports ISH.PlugInLib
Imports ISH.Utilites
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Markup.Core
Imports Secure.Interface

''' <summary>
''' Does the host program's part for the markup library: sets up the host stand-ins for one drawing,
''' loads its released markups and shows the markup list.
''' Usage: MarkupExample.exe database-file dwg-path [symbols-folder]
''' </summary>
Module Program

    Private Const UserId As Integer = 1

    ''' <summary>The example's security policy: a group level that sees every user's markups.</summary>
    Private Class ExamplePolicy
        Implements ISecurityPolicy

        Public ReadOnly Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel
            Get
                Return 100
            End Get
        End Property
    End Class

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: MarkupExample.exe database-file dwg-path [symbols-folder]")
            Environment.Exit(2)
        End If
        Dim dwgPath = args(1)
        Dim ds As New ISHDataSource(Path.GetFullPath(args(0)))
        XMLProject.ActiveProject = New XMLProject With {.DefaultDataSource = ds}
        PlugInManager.Instance.SecurityProvider.CurrentUser = New SecurityUser With {.Name = Info.UserName, .ID = UserId, .User = Info.UserName}
        If args.Length > 2 Then FMMarkup.SymbolsRootPath = Path.GetFullPath(args(2))
        Dim drawing As New XMLDoc With {.DWGPath = dwgPath, .XMLPath = Path.ChangeExtension(dwgPath, ".dwf.xml")}
        drawing.GraphDoc.LayerManager.AddLayer("ISH")
        XMLDoc.CurrentXMLDoc = drawing
        XMLDoc.MainXMLDoc = drawing
        Markup.Core.Markup.Instance.XMLDocChanged(drawing)

        Dim window As New Form With {.Text = "Markups - " & dwgPath, .Width = 1100, .Height = 500}
        Dim tree As New ucMarkupTree With {.Dock = DockStyle.Fill, .ShowFilterDwgCheck = True, .ShowCloudSyncButton = True, .FilterDwgName = dwgPath}
        window.Controls.Add(tree)
        tree.BuildTree(ds, New ExamplePolicy(), UserId)
        tree.LoadView()
        AddHandler window.FormClosing, Sub() tree.SaveView()
        Application.Run(window)
    End Sub

End Module
