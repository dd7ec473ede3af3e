' Stand-ins for outside services: the host's security policy (handed in by the caller) and the
' cloud service with its sign-in. The cloud holds no documents but those a caller puts in.
Namespace Secure.Interface
    Public Interface ISecurityPolicy
        ReadOnly Property GroupLevel As Integer
    End Interface
End Namespace

Namespace CloudServices
    Public Class CloudUser
        Public Property URL As String
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class CloudDocument
        Public Property Aktenzeichnung As String
    End Class

    Public Class CloudServices
        Public Shared Property CurrentUser As CloudUser

        Public Sub New(url As String)
        End Sub

        Public Sub Login(userName As String, password As String, domain As String)
        End Sub
    End Class

    Public NotInheritable Class Dialogs
        ''' <summary>The closed documents the cloud holds; a caller puts them in.</summary>
        Public Shared ReadOnly Property ClosedDocuments As New List(Of CloudDocument)

        Public Shared Function GetMarkupClosedDocuments(cloud As CloudServices, userName As String, password As String,
                                                        projectId As Integer, documentType As Integer, ByRef err As String,
                                                        owner As IWin32Window) As List(Of CloudDocument)
            Return ClosedDocuments.ToList()
        End Function
    End Class
End Namespace
