Imports System.IO
Imports veldaRel
Imports Xunit

' LiveUpdate's download (clsFTP) from a local file:// source; the swap runs inside the WPF MainWindow and is not reached here.
Public Class DownloadTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "veldaRel.Tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly target As String

    Public Sub New()
        Directory.CreateDirectory(dir)
        target = Path.Combine(dir, "veldaRel.exe.tin")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub DownloadWritesTheFileAndKeepsAnEarlierError()
        Dim source As String = Path.Combine(dir, "LiveUpdate.xml")
        File.WriteAllText(source, "<tinRevit><Status><Counter>12</Counter></Status></tinRevit>")
        ' an earlier file's failure must survive a later success, or the swap would run
        strError = "Error show in protocol"
        Assert.True(New clsFTP().funWebFileDownload(New Uri(source).AbsoluteUri, target))
        Assert.Equal(File.ReadAllText(source), File.ReadAllText(target))
        Assert.Equal("Error show in protocol", strError)
    End Sub

    <Fact>
    Public Sub MissingSourceReturnsFalseWithTheErrorText()
        strError = ""
        Assert.False(New clsFTP().funWebFileDownload(New Uri(Path.Combine(dir, "missing.xml")).AbsoluteUri, target))
        Assert.NotEqual("", strError)
        Assert.False(File.Exists(target))
    End Sub

End Class
