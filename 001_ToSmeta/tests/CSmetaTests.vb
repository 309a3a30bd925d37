Imports ToSmeta

Public Class CSmetaTests
    Private Shared ReadOnly Samples As String = Path.Combine(AppContext.BaseDirectory, "samples")

    Private Shared Function Load(name As String) As CSmeta
        Return New CSmeta(Path.Combine(Samples, name))
    End Function

    Private Shared Function Text(stream As MemoryStream) As String
        Return Encoding.GetEncoding(1251).GetString(stream.ToArray())
    End Function

    ''' <summary>The sample as read, edited, and given to CSmeta as a stream under the same name.</summary>
    Private Shared Function Edited(name As String, edit As Action(Of XDocument)) As CSmeta
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim doc = XDocument.Load(Path.Combine(Samples, name))
        edit(doc)
        Dim ms As New MemoryStream()
        doc.Save(ms)
        Return New CSmeta(New MemoryStream(ms.ToArray()), name)
    End Function

    Private Shared Function Docs(files As Dictionary(Of String, MemoryStream)) As List(Of XDocument)
        Return files.Where(Function(f) f.Key <> "Отчет.txt").Select(Function(f) XDocument.Parse(Text(f.Value))).ToList()
    End Function

    <Fact>
    Public Sub GrandSmetaXmlIsClassified()
        Dim smt = Load("grand.xml")
        Assert.Equal(EType.eGrandXML, smt.FileType)
        Assert.True(smt.Supported)
        Assert.Equal(2, smt.PosCount)
    End Sub

    <Theory>
    <InlineData("grand.gsfx", EType.eGrandGSFX, True)>
    <InlineData("smetaru.xml", EType.eSmetaRUXML, True)>
    <InlineData("note.txt", EType.eUnknown, False)>
    <InlineData("missing.xml", EType.eNotFound, False)>
    Public Sub FilesAreClassifiedBySignatureAndExtension(name As String, type As EType, supported As Boolean)
        Dim smt = Load(name)
        Assert.Equal(type, smt.FileType)
        Assert.Equal(supported, smt.Supported)
    End Sub

    <Fact>
    Public Sub StreamIsClassifiedByItsFileName()
        Dim bytes = File.ReadAllBytes(Path.Combine(Samples, "grand.gsfx"))
        Assert.Equal(EType.eGrandGSFX, New CSmeta(New MemoryStream(bytes), "a.gsfx").FileType)
        Assert.Equal(EType.eUnknown, New CSmeta(New MemoryStream(bytes), "a.zip.txt").FileType)
    End Sub

    <Fact>
    Public Sub SaveAsNameGivesDocumentAndReport()
        Dim files = Load("grand.xml").SaveAs(EType.eSmetaRUXML.ToString())
        Assert.Equal({"grand.xml(базисная).xml", "Отчет.txt"}, files.Keys.OrderBy(Function(k) k).ToArray())
    End Sub

    <Fact>
    Public Sub SmetaRUExportHoldsPositionsPricesAndGenerator()
        Dim doc = XDocument.Parse(Text(Load("grand.xml").SaveAs("eSmetaRUXML")("grand.xml(базисная).xml")))
        Assert.Contains("Smeta.RU", doc.Root.@Generator)
        Dim pos = doc.Descendants("Position").Where(Function(p) p.@NAME = "Разработка грунта").Single()
        Assert.Equal("0.5", pos.Element("Obj_Position_Params").Element("SKOLL").Value)
        Dim cost = pos.Element("PositionCosts").Element("CostLevel_Pos")
        Assert.Equal({"100", "700", "50", "200"}, {cost.Element("BB").Value, cost.Element("BC").Value, cost.Element("BD").Value, cost.Element("BE").Value})
        ' overhead and profit of the position's work type
        Assert.Equal({"95", "50"}, {cost.Element("EJ").Value, cost.Element("EK").Value})
    End Sub

    <Fact>
    Public Sub IndexAndSurchargeBecomeUserTotals()
        Dim doc = XDocument.Parse(Text(Load("grand.xml").SaveAs("eSmetaRUXML")("grand.xml(базисная).xml")))
        Dim u = doc.Root.Element("Object").Element("Itogs").Elements("UserItog").ToList()
        Assert.Equal(3, u.Count)
        Assert.EndsWith("*7.5", u(0).Element("FORMULA").Value)
        Assert.Equal($"{{I{u(0).@ID}}}*1.5/100", u(1).Element("FORMULA").Value)
        Assert.Equal($"{{I{u(0).@ID}}}+{{I{u(1).@ID}}}", u(2).Element("FORMULA").Value)
    End Sub

    <Fact>
    Public Sub AllTypeGivesBaseAndResourceDocuments()
        Dim files = Load("grand.gsfx").SaveAs("eAtomXMLAll")
        Assert.Contains("grand.gsfx(базисная).xml", files.Keys)
        Assert.Contains("grand.gsfx(ресурсная).xml", files.Keys)
    End Sub

    <Fact>
    Public Sub SmetaRUFileConvertsToGrandSmeta()
        Dim files = Load("smetaru.xml").SaveAs("eGrandXML")
        Dim grand = files.Where(Function(f) f.Key <> "Отчет.txt").Single()
        Dim doc = XDocument.Parse(Text(grand.Value))
        Assert.Equal("GrandSmeta", doc.Root.@Generator)
        Dim pos = doc.Descendants("Position").ToList()
        Assert.Equal(2, pos.Count)
        Assert.Equal("0.5", pos(0).@Quantity)
        Assert.Equal("95", pos(0).Element("CustomNPCurr").@Nacl)
    End Sub

    <Theory>
    <InlineData("eSmetaRUXML", "grand.xml(базисная).xml")>
    <InlineData("eSmetaRUXMLRes", "grand.xml(ресурсная).xml")>
    Public Sub SmetaRUExportConvertsBackToGrandSmeta(type As String, name As String)
        Dim sru = Load("grand.xml").SaveAs(type)(name)
        Dim files = New CSmeta(New MemoryStream(sru.ToArray()), name).SaveAs("eGrandXML")
        Dim doc = XDocument.Parse(Text(files.Where(Function(f) f.Key <> "Отчет.txt").Single().Value))
        Assert.Equal(2, doc.Descendants("Position").Count())
        Dim region = doc.Root.Element("RegionInfo")
        Assert.Equal({"ГЭСН-2020, ФЕР-2020 (с Изм. 1-9)", "77"}, {region.@RegionName, region.@AdmRegionCode})
    End Sub

    <Theory>
    <InlineData("11", "ER_2001.xml", "101")>
    <InlineData("12", "NR_2001.xml", "10")>
    Public Sub UpdateERSwitchesToER2001WhenTheRateFileHoldsTheVariant(isnVar As String, nrspFile As String, baseValue As String)
        Dim xml = "<?xml version='1.0' encoding='windows-1251'?><Document Generator='GrandSmeta' DocumentType='{2B0470FD-477C-4359-9F34-EEBE36B7D340}'><Parameters><Param Type='Виды работ 2001г' NrspFile='NR_2001.xml'><List>" &
            $"<Item Value='10' Options='Base'><List><Item Value='{isnVar}' Options=''/></List></Item></List></Param></Parameters>" &
            "<DataProcessing><Simple><Name>Winword</Name></Simple></DataProcessing><Chapters/></Document>"
        Dim smt = New CSmeta(New MemoryStream(Encoding.GetEncoding(1251).GetBytes(xml)), "er.xml") With {.Isn_Var = isnVar}
        smt.UpdateER()
        Dim param = XDocument.Parse(Text(smt.SaveAs("eGrandXML").First(Function(f) f.Key <> "Отчет.txt").Value)).Descendants("Param").Single()
        Assert.Equal(nrspFile, param.@NrspFile)
        Assert.Equal(baseValue, param.Element("List").Element("Item").@Value)
    End Sub

    <Fact>
    Public Sub SaveAsToFolderWritesFilesOrReturnsError()
        Dim dir = Directory.CreateTempSubdirectory().FullName
        Dim smt = Load("grand.xml")
        Assert.Equal(0, smt.SaveAs(EType.eSmetaRUXMLRes, dir))
        Assert.True(File.Exists(Path.Combine(dir, "grand.xml(ресурсная).xml")))
        Assert.NotEqual(0, Load("grand.xml").SaveAs(EType.eSmetaRUXML, Path.Combine(dir, "no", "such")))
    End Sub

    <Theory>
    <InlineData("6/3*2", "4")>
    <InlineData("2*(1-3)", "-4")>
    Public Sub QuantityFormulaIsKeptWhenItGivesTheResult(formula As String, result As String)
        Dim smt = Edited("grand.xml", Sub(d)
                                          Dim p = d.Descendants("Position").Last()
                                          p.SetAttributeValue("Quantity", formula)
                                          p.Element("Quantity").SetAttributeValue("Result", result)
                                      End Sub)
        Dim doc = Docs(smt.SaveAs("eSmetaRUXML")).Single()
        Dim pos = doc.Descendants("Position").Where(Function(x) x.@NAME = "Планировка").Single()
        Assert.Equal(formula, pos.Element("Obj_Position_Params").Element("SKOLL").Value)
    End Sub

    <Fact>
    Public Sub BothVariantsBuildAsEachAlone()
        Dim vars = Sub(d As XDocument) d.Root.Add(<Variables><Variable Identifier="k" Caption="К" Value="2"/></Variables>)
        Dim both = Docs(Edited("grand.xml", vars).SaveAs("eSmetaRUXMLAll"))
        Dim alone = Docs(Edited("grand.xml", vars).SaveAs("eSmetaRUXMLRes")).Single()
        Dim formulas = Function(d As XDocument) d.Descendants("UserItog").Select(Function(u) u.Element("FORMULA").Value).ToArray()
        Assert.Equal(1, both(1).Descendants("LVars").Elements().Count())
        Assert.Equal(formulas(alone), formulas(both(1)))
    End Sub
End Class
