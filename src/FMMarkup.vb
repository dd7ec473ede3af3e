''' <summary>
''' Settings of the markup module that the host sets.
''' </summary>
Public Class FMMarkup

    ''' <summary>
    ''' The folder MarkupPalette loads the symbol templates from.
    ''' </summary>
    Public Shared Property SymbolsRootPath As String

End Class
