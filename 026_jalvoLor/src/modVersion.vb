''' <summary>
''' Shared public string fields holding three version numbers and a URL, readable and writable
''' program-wide.
''' </summary>
Module modVersion
    Public strProjectBoxVersionNummer As String = "20"
    Public strVersionsNummer As String = "12"
    Public strFamilyVersionsNummer As String = "0"
    Public strHilfeF1Pfad As String = "http://www.help.example/Manual/Manual17-F1_DEU/index.html?" ' url
End Module
