Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' Resolves serialized types by loading the named assembly.
''' </summary>
Public Class MarkupSerializationBinder
    Inherits SerializationBinder


    Public Overrides Function BindToType(ByVal assemblyName As String,
                                         ByVal typeName As String) As System.Type

        Try

            ' Get the Assembly that sent the object.
            Dim objAssembly As Assembly = Assembly.Load(assemblyName)
            ' Use the Assembly object to load the Type.
            Dim objType As Type = objAssembly.GetType(typeName)
            ' If an instance of the Type is found, return it.
            If objType IsNot Nothing Then Return objType
        Catch ex As Exception
        End Try

        ' Return Nothing to signal the caller that binding failed.
        Return Nothing

    End Function    ' BindToType
End Class
