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
End Class
