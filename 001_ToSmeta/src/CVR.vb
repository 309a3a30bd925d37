' Pairs per-instance element and code strings with a document and list that every instance shares.
Imports System.Xml.Linq
Imports System.Xml.XPath

Partial Friend Class CVR
    Private XVR As XElement
    Private VR As String
    Private TR As String
    ''' <summary>
    ''' Shared, so one copy serves every instance of the class.
    ''' </summary>
    Private Shared VRS2020 As XDocument
    Private Shared VRto As List(Of VRtoSR)

    Shared Sub New()
        VRS2020 = LoadData("Vid_Rab.xml")
        VRto = LoadData("VRtoSR.xml").Root.Elements("VRtoSR").Select(Function(x) New VRtoSR(x.@Caption, x.@IdGD, x.@NR, x.@SP, x.@IdSR, x.@TR, x.@VR)).ToList()
    End Sub

    ''' <summary>
    ''' Разделы сборников Smeta.RU (элементы F)
    ''' </summary>
    Private Shared Function GetF() As XElement
        Return LoadData("F.xml").Root
    End Function
End Class
