' Stand-in for the host program's plug-in manager, sign-in user, theme reports, session settings
' and log. Nothing here shows a dialog: the log writes to standard error.
Imports System.Collections.ObjectModel
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure.XMLDocument

Namespace ISH
    ''' <summary>Each entry is one line on standard error; a Show entry marks where the host shows a dialog.</summary>
    Public NotInheritable Class LogHandler
        Private Shared Sub Write(kind As String, source As Type, message As String, ex As Exception)
            Console.Error.WriteLine(kind & " " & source.Name & ": " & message & If(ex Is Nothing, "", " " & ex.ToString()))
        End Sub

        Public Shared Sub LogWarn(source As Type, message As String)
            Write("LOG WARN", source, message, Nothing)
        End Sub

        Public Shared Sub LogError(source As Type, message As String, ex As Exception)
            Write("LOG ERROR", source, message, ex)
        End Sub

        Public Shared Sub ShowWarn(source As Type, message As String, ex As Exception)
            Write("SHOW WARN", source, message, Nothing)
        End Sub

        Public Shared Sub ShowWarn(source As Type, message As String, caption As String, ex As Exception)
            Write("SHOW WARN", source, caption & " " & message, Nothing)
        End Sub

        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            Write("SHOW ERROR", source, message, ex)
        End Sub
    End Class
End Namespace

Namespace ISH.Utilites
    Public NotInheritable Class Info
        Public Shared Property UserName As String = Environment.UserName
    End Class

    ''' <summary>The host's session settings, set by the caller.</summary>
    Public NotInheritable Class SessionService
        Private Shared ReadOnly s_Values As New Dictionary(Of String, Object)

        Public Shared Function [Get](key As String, defaultValue As Object) As Object
            ' The ContainsKey check makes a missing key give defaultValue instead of the
            ' Dictionary indexer's KeyNotFoundException.
            Return If(s_Values.ContainsKey(key), s_Values(key), defaultValue)
        End Function

        Public Shared Sub [Set](key As String, value As Object)
            s_Values(key) = value
        End Sub
    End Class
End Namespace

Namespace ISH.PlugInLib
    Public Class SecurityUser
        Public Property Name As String
        Public Property ID As Integer
        Public Property User As String
    End Class

    Public Class SecurityProvider
        Public Property CurrentUser As SecurityUser
    End Class

    ''' <summary>A plug-in that publishes element data, registered by the host.</summary>
    Public Interface IElementsDataProvider
        Sub PublishData(elements As List(Of ISHGBase))
        Sub PublishAll(document As XMLDoc)
    End Interface

    Public Class ThemeReportValueChangedEventArgs
        Inherits EventArgs

        Public Sub New(name As String, rows As IList(Of DataRow))
            Me.Name = name
            Me.Rows = rows
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Rows As IList(Of DataRow)
    End Class

    Public Class ThemeReportPropertiesValueChangedEventArgs
        Inherits EventArgs

        Public Sub New(elementId As String, name As String, value As Object)
            Me.ElementId = elementId
            Me.Name = name
            Me.Value = value
        End Sub

        Public ReadOnly Property ElementId As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
    End Class

    ''' <summary>A theme report window; Received lists what was passed to it.</summary>
    Public Class ThemeReport
        Public Event ThemeReportValueChanged(sender As Object, e As ThemeReportValueChangedEventArgs)

        Public Property IsReadOnly As Boolean = True
        Public ReadOnly Property Received As New List(Of EventArgs)

        ''' <summary>The host's user editing a value in this report.</summary>
        Public Sub ChangeValue(e As ThemeReportValueChangedEventArgs)
            RaiseEvent ThemeReportValueChanged(Me, e)
        End Sub

        Public Sub OnThemeReportValueChanged(sender As Object, e As ThemeReportValueChangedEventArgs)
            Received.Add(e)
        End Sub

        Public Sub OnPropertiesValueChanged(sender As Object, e As ThemeReportPropertiesValueChangedEventArgs)
            Received.Add(e)
        End Sub
    End Class

    Public Class PlugInManager
        ''' <summary>
        ''' The single instance is created once, and every caller shares its SecurityProvider,
        ''' ThemeReports and ElementsDataProviders.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New PlugInManager()

        Public ReadOnly Property SecurityProvider As New SecurityProvider()
        Public ReadOnly Property ThemeReports As New ObservableCollection(Of ThemeReport)
        Public ReadOnly Property ElementsDataProviders As New Dictionary(Of String, IElementsDataProvider)

        Public Sub PublishInformation(topic As String, source As String, data As Object, args As Object)
        End Sub

        Public Sub RefreshDWFView()
        End Sub
    End Class
End Namespace
