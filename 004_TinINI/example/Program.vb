' Example: writes an INI value and an XML value with TinINI and reads both back.
' Usage: mono TinINI.Example.exe <file.ini> <file.xml>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: TinINI.Example <file.ini> <file.xml>")
            Return 1
        End If
        Dim ini As New TinINI.clsINI
        ini.Browser_Programm_Sprache(args(0)) = "German"
        Console.WriteLine("INI [Programm] Sprache = " & ini.funIniWertLesen(args(0), "Programm", "Sprache"))
        Dim xml As New TinINI.clsXML
        xml.funXMLWertSchreiben(args(1), "Einstellungen", "Farbe", "7")
        Console.WriteLine("XML Einstellungen/Farbe = " & xml.funXMLWertLesen(args(1), "Einstellungen", "Farbe"))
        Return 0
    End Function
End Module
