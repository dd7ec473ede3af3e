' Stand-in for the host program's document model (XMLStructure): documents, projects, themes,
' graph nodes with their theme field values, and the property grid.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHCollections
Imports ISH.XMLStructure.ISHTypeDescriptor
Imports ISH.XMLStructure.XMLDocument

Namespace ISH.XMLStructure
    <Serializable>
    Public Class ThemeFieldValCollection
        Inherits NameValueCollection

        Public Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    <Serializable>
    Public Class ISHTheme
        Public Enum ThemeFieldCols
            Name
            DisplayName
            TypeInt
        End Enum

        Public Enum ThemeFieldDataTyp
            VarChar
        End Enum

        Public Sub New(themeName As String)
            Me.ThemeName = themeName
            FieldTable.Columns.Add("Name", GetType(String))
            FieldTable.Columns.Add("DisplayName", GetType(String))
            FieldTable.Columns.Add("TypeInt", GetType(Integer))
        End Sub

        Public Property ThemeName As String
        Public ReadOnly Property FieldTable As New DataTable("Fields")

        Public Function GetField(name As String) As DataRow
            Return FieldTable.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CStr(r(ThemeFieldCols.Name)) = name)
        End Function

        Public Sub AddField(row As DataRow)
            FieldTable.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>The theme data attached to a graph object.</summary>
    <Serializable>
    Public Class ISHGraphNode
        Public Shared Event GlobalThemeFieldValueChanged As PropertyChangedEventHandler

        Public Property GElement As ISHGBase
        Public Property ThemeStr As String
        Public Property ImportedTheme As String
        Public Property ImportedValues As ThemeFieldValCollection
        Public ReadOnly Property ThemeFieldValColl As New ThemeFieldValCollection()

        ''' <summary>The theme named by ThemeStr in the main document.</summary>
        Public ReadOnly Property Theme As ISHTheme
            Get
                Return CType(XMLDoc.MainXMLDoc?.Themes(ThemeStr), ISHTheme)
            End Get
        End Property

        ''' <summary>A write stores the value and raises GlobalThemeFieldValueChanged.</summary>
        Public Property ThemeFieldValues(name As String) As String
            Get
                Return ThemeFieldValColl(name)
            End Get
            Set(value As String)
                Dim oldValue = ThemeFieldValColl(name)
                ThemeFieldValColl(name) = value
                RaiseEvent GlobalThemeFieldValueChanged(New cISHProperty(Me, oldValue), New PropertyChangedEventArgs(name))
            End Set
        End Property
    End Class

    Public Class XMLProject
        Public Shared Property ActiveProject As XMLProject
        Public Property DefaultDataSource As ISHDataSource
    End Class
End Namespace

Namespace ISH.XMLStructure.ISHTypeDescriptor
    Public Class cISHProperty
        Public Sub New(callerClass As Object, oldValue As Object)
            Me.CallerClass = callerClass
            Me.OldValue = oldValue
        End Sub

        Public ReadOnly Property CallerClass As Object
        Public ReadOnly Property OldValue As Object
    End Class

    ''' <summary>The host's property grid; one instance per name.</summary>
    Public Class ISHPropertyGrid
        Private Shared ReadOnly s_Grids As New Dictionary(Of String, ISHPropertyGrid)

        Public Class ISHPropertyValueChangedEventArgs
            Inherits EventArgs
            Public Property PropertyName As String
            Public Property OldValue As Object
            Public Property NewValue As Object
            Public Property Handled As Boolean
        End Class

        Public Event PropertyValueChangedExternal(sender As Object, e As ISHPropertyValueChangedEventArgs)

        Public Property IsMarkupActive As Boolean

        Public Shared Function Instance(name As String) As ISHPropertyGrid
            If Not s_Grids.ContainsKey(name) Then s_Grids.Add(name, New ISHPropertyGrid())
            Return s_Grids(name)
        End Function

        ''' <summary>The host's user editing a value in the grid; gives whether a handler took it.</summary>
        Public Function ChangeValue(propertyName As String, oldValue As Object, newValue As Object) As Boolean
            Dim e As New ISHPropertyValueChangedEventArgs With {.PropertyName = propertyName, .OldValue = oldValue, .NewValue = newValue}
            RaiseEvent PropertyValueChangedExternal(Me, e)
            Return e.Handled
        End Function
    End Class
End Namespace

Namespace ISH.XMLStructure.XMLDocument
    ''' <summary>A drawing document; templates are stored with BinaryFormatter.</summary>
    <Serializable>
    Public Class XMLDoc
        Public Shared Property CurrentXMLDoc As XMLDoc
        Public Shared Property MainXMLDoc As XMLDoc

        Public Property XMLPath As String
        Public Property DWGPath As String = String.Empty
        Public Property AEDateTime As String
        Public Property AEUser As String
        Public ReadOnly Property GraphDoc As New ISHGDocument()
        Public ReadOnly Property Themes As New ISHKeyedCollection()

        Public Sub SaveAsTemplate(path As String)
            Using stream = File.Create(path)
                Call New BinaryFormatter().Serialize(stream, Me)
            End Using
        End Sub

        Public Shared Function LoadFromXmlAsTemplate(path As String) As XMLDoc
            Using stream = File.OpenRead(path)
                Dim doc = CType(New BinaryFormatter().Deserialize(stream), XMLDoc)
                doc.XMLPath = path
                doc.GraphDoc.InitAfterDeserialize()
                Return doc
            End Using
        End Function
    End Class
End Namespace
