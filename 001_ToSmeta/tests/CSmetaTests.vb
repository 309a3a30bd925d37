Imports ToSmeta

Public Class CSmetaTests
    Private Shared ReadOnly Samples As String = Path.Combine(AppContext.BaseDirectory, "samples")

    <Fact>
    Public Sub GrandSmetaXmlIsClassified()
        Dim smt As New CSmeta(Path.Combine(Samples, "grand.xml"))
        Assert.Equal(EType.eGrandXML, smt.FileType)
        Assert.True(smt.Supported)
    End Sub

    <Fact>
    Public Sub UnknownFileIsNotSupported()
        Dim smt As New CSmeta(Path.Combine(Samples, "note.txt"))
        Assert.False(smt.Supported)
    End Sub

    <Fact>
    Public Sub SaveAsNameGivesDocumentAndReport()
        Dim smt As New CSmeta(Path.Combine(Samples, "grand.xml"))
        Dim files = smt.SaveAs(EType.eSmetaRUXML.ToString())
        Assert.Contains("Отчет.txt", files.Keys)
        Assert.Equal(2, files.Count)
    End Sub
End Class
