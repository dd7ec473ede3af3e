Imports System.Collections
Imports System.Windows.Forms

''' <summary>
''' Non-generic IComparer, so it receives nodes as Object.
''' </summary>
Public Class MarkupTreeSorter
    Implements IComparer

#Region "Constructors"
    Public Sub New()


    End Sub
#End Region

#Region "IComparer Members"
    Public Function Compare(ByVal x As System.Object, ByVal y As System.Object) As Integer Implements System.Collections.IComparer.Compare


    End Function
#End Region

End Class
