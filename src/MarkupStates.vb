''' <summary>
''' Holds the markup state codes as string constants and turns each code into a German label for
''' display, so stored codes and shown text are kept in one place.
''' </summary>
Public Structure MarkupStates

    Private dummyField As Short

    Public Const Open As String = "OPEN"
    Public Const Released As String = "RELEASED"
    Public Const Review As String = "REVIEW"
    Public Const Closed As String = "CLOSED"
    Public Const Fixed As String = "FIXED"
    Public Const Invalid As String = "INVALID"
    Public Const Aborted As String = "ABORTED"

    Public Const CloudExport As String = "CLOUDEXPORT"


    ''' <summary>
    ''' Checks the given code against each constant in turn and returns that constant's German
    ''' label. A value that matches no constant, such as Nothing or an empty string, falls through
    ''' to "Unbekannt".
    ''' </summary>
    Public Shared Function GetReadableState(ByVal state As String) As String

        Select Case state
            Case Open
                Return "Offen"
            Case Released
                Return "Freigegeben"
            Case Review
                Return "Eingearbeitet"
            Case Closed
                Return "Abgeschlossen"
            Case Invalid
                Return "Ungültig"
            Case Aborted
                Return "Abgebrochen"
            Case Fixed
                Return "Fixiert"
            Case CloudExport
                Return "Cloudexport"
            Case Else
                Return "Unbekannt"
        End Select

    End Function


End Structure
