''' <summary>
''' Checks that DwfFileNameFromPath turns both ".dwf.xml" and ".xml" paths into the same ".dwf"
''' path.
''' </summary>
Public Class MarkupTests

    <Fact>
    Public Sub DwfFileNameFromPath_DropsOneOrTwoExtensions()
        Assert.Equal("/plans/A01.dwf", Markup.DwfFileNameFromPath("/plans/A01.dwf.xml"))
        Assert.Equal("/plans/A01.dwf", Markup.DwfFileNameFromPath("/plans/A01.xml"))
    End Sub

End Class
