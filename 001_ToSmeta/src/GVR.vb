' Holds the read-only XML documents, file names and identifiers that a GVR element keeps as its
' reference data.
Imports System.Xml.Linq

Partial Public Class GVR
    Inherits GElement

    ''' <summary>
    ''' Being ReadOnly, every field from here down can be assigned only in this class's
    ''' constructors or field initializers.
    ''' </summary>
    Private ReadOnly _VRSR As XDocument 'xml file with price
    Private ReadOnly _CatFile As XDocument 'xml reference description of element
    Private ReadOnly _CatFile2020 As XDocument 'xml reference description of element
    Private ReadOnly _NrspFile As XDocument 'xml reference description of element
    Private ReadOnly _NrspFile2020 As XDocument 'xml reference description of element
    Private ReadOnly CatFileName
    Private ReadOnly NrspFileName
    Private ReadOnly DefId As String
    Private ReadOnly _GSIds() As String

    ''' <summary>
    ''' Reads the work-type catalog, its rates file and the formula mapping from the Data folder.
    ''' </summary>
    Public Sub New(StructElems As XElement)
        MyBase.New(StructElems)
        _VRSR = LoadData("VRtoSR.xml")
        _CatFile = LoadData("Vid_Rab.xml")
        CatFileName = "Vid_Rab.xml"
        NrspFileName = _CatFile.Root.@DefaultNrspFile
        _NrspFile = LoadData(NrspFileName)
        DefId = _CatFile.Root.@Default
    End Sub

End Class
