' xUnit tests for CSmeta that read sample files from a samples folder beside the test binary,
' classify them, convert them with SaveAs between GrandSmeta and Smeta.RU formats, and check the
' XML produced. Load opens a sample by path. Edited changes a sample in memory and hands it to
' CSmeta as a stream under the sample's name, so it is classified by the same extension.
' SaveAs(String) returns a dictionary from output file name to MemoryStream that also holds the
' "Отчет.txt" report, which Docs leaves out. The shared constructor registers the code-page
' provider before Text decodes any output as windows-1251.
Imports ToSmeta

Public Class CSmetaTests
    ''' <summary>
    ''' Resolved against the test binary's folder, so the sample files must be copied to the build
    ''' output.
    ''' </summary>
    Private Shared ReadOnly Samples As String = Path.Combine(AppContext.BaseDirectory, "samples")

    ''' <summary>
    ''' Runs once before the class is first used. Without the provider, Encoding.GetEncoding(1251)
    ''' in Text would fail on .NET Core.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Private Shared Function Load(name As String) As CSmeta
        Return New CSmeta(Path.Combine(Samples, name))
    End Function

    ''' <summary>
    ''' ToArray copies the whole buffer whatever the stream position is, so output streams need no
    ''' rewind before they are decoded.
    ''' </summary>
    Private Shared Function Text(stream As MemoryStream) As String
        Return Encoding.GetEncoding(1251).GetString(stream.ToArray())
    End Function

    ''' <summary>The sample as read, edited, and given to CSmeta as a stream under the same name.</summary>
    Private Shared Function Edited(name As String, edit As Action(Of XDocument)) As CSmeta
        ' The edited document is saved to a buffer and wrapped in a new MemoryStream at position
        ' 0; ms itself is left at its end after Save. Passing the sample's name makes CSmeta
        ' classify the stream by the same extension as Load would.
        Dim doc = XDocument.Load(Path.Combine(Samples, name))
        edit(doc)
        Dim ms As New MemoryStream()
        doc.Save(ms)
        Return New CSmeta(New MemoryStream(ms.ToArray()), name)
    End Function

    ''' <summary>Adds a copy with ID 2 after the first element of each name: a second section or estimate.</summary>
    Private Shared Sub CopyWithNewId(d As XDocument, ParamArray names As String())
        ' First throws if a name does not occur. The copy is deep, so only its own ID becomes 2
        ' and its children keep their original IDs.
        For Each name In names
            Dim copy = New XElement(d.Descendants(name).First())
            copy.SetAttributeValue("ID", "2")
            d.Descendants(name).First().AddAfterSelf(copy)
        Next
    End Sub

    Private Shared Function Docs(files As Dictionary(Of String, MemoryStream)) As List(Of XDocument)
        ' Only the report is dropped. The list follows the dictionary's order, and tests that
        ' index it, such as both(1), rely on the order in which SaveAs added the files.
        Return files.Where(Function(f) f.Key <> "Отчет.txt").Select(Function(f) XDocument.Parse(Text(f.Value))).ToList()
    End Function

    <Fact>
    Public Sub GrandSmetaXmlIsClassified()
        ' grand.xml holds two positions, and the export tests below look them up by name.
        Dim smt = Load("grand.xml")
        Assert.Equal(EType.eGrandXML, smt.FileType)
        Assert.True(smt.Supported)
        Assert.Equal(2, smt.PosCount)
    End Sub

    ''' <summary>
    ''' A missing file gives eNotFound rather than an exception, and a .txt file gives eUnknown;
    ''' neither is supported.
    ''' </summary>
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
        ' The same bytes under "a.zip.txt" give eUnknown, so the last extension decides, not an
        ' earlier one in the name.
        Dim bytes = File.ReadAllBytes(Path.Combine(Samples, "grand.gsfx"))
        Assert.Equal(EType.eGrandGSFX, New CSmeta(New MemoryStream(bytes), "a.gsfx").FileType)
        Assert.Equal(EType.eUnknown, New CSmeta(New MemoryStream(bytes), "a.zip.txt").FileType)
    End Sub

    <Fact>
    Public Sub SaveAsNameGivesDocumentAndReport()
        ' The output is named after the source plus "(базисная).xml", and the report is returned
        ' with it. Sorting the keys keeps the check independent of dictionary order.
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
        ' The sample's index and surcharge become three user totals. The first ends with the index
        ' *7.5. The second takes 1.5 percent of the first, and the third adds both. For example,
        ' if the first has ID 3 and the second ID 4, the formulas are {I3}*1.5/100 and {I3}+{I4}.
        Dim u = doc.Root.Element("Object").Element("Itogs").Elements("UserItog").ToList()
        Assert.Equal(3, u.Count)
        Assert.EndsWith("*7.5", u(0).Element("FORMULA").Value)
        Assert.Equal($"{{I{u(0).@ID}}}*1.5/100", u(1).Element("FORMULA").Value)
        Assert.Equal($"{{I{u(0).@ID}}}+{{I{u(1).@ID}}}", u(2).Element("FORMULA").Value)
    End Sub

    <Fact>
    Public Sub AllTypeGivesBaseAndResourceDocuments()
        ' The "All" export of a single gsfx file yields both the base and the resource document.
        Dim files = Load("grand.gsfx").SaveAs("eAtomXMLAll")
        Assert.Contains("grand.gsfx(базисная).xml", files.Keys)
        Assert.Contains("grand.gsfx(ресурсная).xml", files.Keys)
    End Sub

    <Fact>
    Public Sub SmetaRUFileConvertsToGrandSmeta()
        ' This is the opposite direction, from Smeta.RU to GrandSmeta: quantity 0.5 becomes the
        ' Quantity attribute and 95 becomes the Nacl of CustomNPCurr.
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
        ' Round trip: the export is fed back under its output name, so it is classified as an .xml
        ' file. Its two positions and its region name and code must come through both the base and
        ' the resource export.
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
        ' The only work-type parameter has base item 10 with a nested variant isnVar. With 11,
        ' UpdateER must switch NrspFile to ER_2001.xml and the base value to 101; with 12, both
        ' stay as in the input.
        Dim xml = "<?xml version='1.0' encoding='windows-1251'?><Document Generator='GrandSmeta' DocumentType='{2B0470FD-477C-4359-9F34-EEBE36B7D340}'><Parameters><Param Type='Виды работ 2001г' NrspFile='NR_2001.xml'><List>" &
            $"<Item Value='10' Options='Base'><List><Item Value='{isnVar}' Options=''/></List></Item></List></Param></Parameters>" &
            "<DataProcessing><Simple><Name>Winword</Name></Simple></DataProcessing><Chapters/></Document>"
        ' The object initializer sets Isn_Var after the constructor has run, so it is in place
        ' before UpdateER reads it.
        Dim smt = New CSmeta(New MemoryStream(Encoding.GetEncoding(1251).GetBytes(xml)), "er.xml") With {.Isn_Var = isnVar}
        smt.UpdateER()
        ' The changes are checked by saving again as eGrandXML. Single also checks that UpdateER
        ' leaves exactly one Param.
        Dim param = XDocument.Parse(Text(smt.SaveAs("eGrandXML").First(Function(f) f.Key <> "Отчет.txt").Value)).Descendants("Param").Single()
        Assert.Equal(nrspFile, param.@NrspFile)
        Assert.Equal(baseValue, param.Element("List").Element("Item").@Value)
    End Sub

    <Fact>
    Public Sub SaveAsToFolderWritesFilesOrReturnsError()
        ' The folder overload returns 0 on success and writes the resource name into the folder.
        ' For a folder that does not exist it returns a nonzero code instead of throwing.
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
        ' The last position's Quantity attribute gets the formula and its Quantity element gets
        ' the matching Result: 6/3*2 = 4 and 2*(1-3) = -4. SKOLL must keep the formula text, not
        ' the number.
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
        ' One variable k = 2 is added. The second document of the "All" export must have one LVars
        ' entry and the same user-total formulas as a resource export made alone, so building the
        ' base document first leaves nothing behind. Each export gets its own Edited instance.
        Dim vars = Sub(d As XDocument) d.Root.Add(<Variables><Variable Identifier="k" Caption="К" Value="2"/></Variables>)
        Dim both = Docs(Edited("grand.xml", vars).SaveAs("eSmetaRUXMLAll"))
        Dim alone = Docs(Edited("grand.xml", vars).SaveAs("eSmetaRUXMLRes")).Single()
        Dim formulas = Function(d As XDocument) d.Descendants("UserItog").Select(Function(u) u.Element("FORMULA").Value).ToArray()
        Assert.Equal(1, both(1).Descendants("LVars").Elements().Count())
        Assert.Equal(formulas(alone), formulas(both(1)))
    End Sub

    <Fact>
    Public Sub NestedResourcesAreExportedUnlessDeleted()
        Dim smt = Edited("grand.xml", Sub(d)
                                          ' The first material gets a replacement marked Deleted
                                          ' (Песок) and a replacement Щебень that nests Гравий.
                                          ' Past the first two resources, the expected list is the
                                          ' nested Гравий before its parent Щебень, then the
                                          ' sample's own Вода, with Песок left out.
                                          Dim m = d.Descendants("Mat").First()
                                          m.Add(<Replaced Code="101-0002" Caption="Песок" Units="м3" Quantity="3" Attribs="Deleted"/>)
                                          m.Add(<Replaced Code="101-0003" Caption="Щебень" Units="м3" Quantity="4"><Replaced Code="101-0004" Caption="Гравий" Units="м3" Quantity="5"/></Replaced>)
                                      End Sub)
        Dim pos = Docs(smt.SaveAs("eSmetaRUXML")).Single().Descendants("Position").First()
        Dim names = pos.Element("Resources").Element("SmetaResources").Elements().Select(Function(r) r.@NAME).Skip(2).ToArray()
        Assert.Equal({"Гравий", "Щебень", "Вода"}, names)
    End Sub

    <Fact>
    Public Sub TransportRowsCarryTheirOwnQuantityAndTotal()
        ' Sets the culture of the running thread so that decimals like "12.5" and "0.0025" use a
        ' dot. The setting stays on that thread for later tests.
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim edit = Sub(d As XDocument)
                       d.Descendants("Mat").First().Add(<Transportation><Item Code="ФССЦпг-03-21-01-010" Caption="Перевозка М" Units="т" Quantity="1" PriceCurr="12.5"/></Transportation>)
                       Dim p = d.Descendants("Position").Last()
                       p.SetAttributeValue("Mass", "2.5")
                       p.Add(<Transportation><Item Code="ФССЦпг-03-21-01-010" Caption="Перевозка П" Units="т" Quantity="1"/></Transportation>)
                   End Sub
        ' Each call builds a new edited instance, so the two exports below share no state.
        Dim row = Function(type As String, name As String) Docs(Edited("grand.xml", edit).SaveAs(type)).Single().Descendants("Position").Where(Function(p) p.@NAME = name).Single()
        ' position mass 2.5 t times quantity 1 / 1000
        Assert.Equal("0.0025", row("eSmetaRUXML", "Перевозка П").@KOLL)
        ' In the resource export, the material's transport row totals price 12.5 × quantity 1 =
        ' 12.5.
        Assert.Equal("12.5", row("eSmetaRUXMLRes", "Перевозка М").Descendants("ITOGO").First().Value)
    End Sub

    <Fact>
    Public Sub MtsnModeTotalsHoldPlainValues()
        ' With Options="MtsnMode", ATYPE and ITOG must hold plain values, and none of them may
        ' begin with a line feed.
        Dim smt = Edited("grand.xml", Sub(d) d.Root.Element("Parameters").SetAttributeValue("Options", "MtsnMode"))
        Dim doc = Docs(smt.SaveAs("eSmetaRUXML")).Single()
        Assert.NotEmpty(doc.Descendants("ATYPE"))
        Assert.DoesNotContain(doc.Descendants().Where(Function(e) e.Name = "ATYPE" OrElse e.Name = "ITOG"), Function(e) e.Value.StartsWith(vbLf))
    End Sub

    <Fact>
    Public Sub GrandSmetaChaptersAndPositionsGetTheirOwnSysIDs()
        ' Copying the section elements with ID 2 gives a second section, which doubles the
        ' positions from 2 to 4. Each Chapter and each Position must still get a SysID that no
        ' other of its kind shares.
        Dim smt = Edited("smetaru.xml", Sub(d) CopyWithNewId(d, "ObjStructElemR", "StructElemR"))
        Dim doc = Docs(smt.SaveAs("eGrandXML")).Single()
        For Each name In {"Chapter", "Position"}
            Dim ids = doc.Descendants(name).Select(Function(c) c.@SysID).ToList()
            Assert.Equal(ids.Count, ids.Distinct().Count())
        Next
        Assert.Equal(4, doc.Descendants("Position").Count())
    End Sub

    <Fact>
    Public Sub EstimatesOfTheSameNameAreNumbered()
        ' Two estimates with the same name must not overwrite each other: the second file gets
        ' "_1" before the extension.
        Dim smt = Edited("smetaru.xml", Sub(d) CopyWithNewId(d, "ObjStructElemLS", "StructElemLS"))
        Assert.Equal({"ЛС-1 Склад-.xml", "ЛС-1 Склад-_1.xml"}, smt.SaveAs("eGrandXML").Keys.Where(Function(k) k <> "Отчет.txt").ToArray())
    End Sub

    ''' <summary>Corrections and a labour grade that GrandSmeta reads from the Smeta.RU position.</summary>
    <Theory>
    <InlineData("KE", "1.1234")>
    <InlineData("KC", "1.1234")>
    <InlineData("KB", "1.1234")>
    <InlineData("KJ", "301-77-322*1.15")>
    <InlineData("KJ", "(301-102-1501.1)*1.15")>
    <InlineData("KK", "301-77-322*1.15")>
    <InlineData("TAB", "ОТ")>
    Public Sub SmetaRUPositionDetailsConvert(field As String, value As String)
        ' In the TAB case, the document's INDEX_SPOSOBRASCH_OBJ is set and the first resource gets
        ' a TAB attribute. In the other cases, one correction of the first position is set,
        ' together with EJ 110 and EK 60. Both positions must convert, and the report must hold no
        ' warning containing "знака".
        Dim smt = Edited("smetaru.xml", Sub(d)
                                            Dim p = d.Descendants("Position").First()
                                            If field = "TAB" Then
                                                d.Descendants("INDEX_SPOSOBRASCH_OBJ").Single().Value = "131083"
                                                p.Descendants("SmetaResource").First().SetAttributeValue("TAB", value)
                                            Else
                                                p.Element("Position_Corrections").Element(field).Value = value
                                                Dim cost = p.Descendants("CostLevel_Pos").First()
                                                cost.Element("EJ").Value = "110"
                                                cost.Element("EK").Value = "60"
                                            End If
                                        End Sub)
        Dim files = smt.SaveAs("eGrandXML")
        Assert.Equal(2, Docs(files).Single().Descendants("Position").Count())
        Assert.DoesNotContain("знака", New StreamReader(files("Отчет.txt")).ReadToEnd())
    End Sub

    ''' <summary>Files converted one after another: the report of each holds only its own warnings.</summary>
    <Fact>
    Public Sub NextReportKeepsNoWarningOfTheFileBefore()
        ' Two conversions run one after another. The first sets KB to five decimals (1.12345) and
        ' must warn; the second sets four (1.1234) and must not, so no report text carries over
        ' from one instance to the next.
        Dim reports = {"1.12345", "1.1234"}.Select(Function(v) New StreamReader(Edited("smetaru.xml", Sub(d) d.Descendants("Position_Corrections").First().Element("KB").Value = v).SaveAs("eGrandXML")("Отчет.txt")).ReadToEnd().Contains("знака")).ToArray()
        Assert.Equal({True, False}, reports)
    End Sub

    <Theory>
    <InlineData("11", "10")>
    <InlineData("99", "старый")>
    <InlineData("10", "старый")>
    Public Sub UpdateDocPropertiesCopiesTheBaseWorkType(isnVar As String, regionalName As String)
        ' The base item 10 has Options Base unless isnVar is "10". With 11, a variant under that
        ' base, RegionalName must become 10. With 99, which is not in the list, or with 10, where
        ' no item is Base, it must stay "старый".
        Dim xml = "<?xml version='1.0' encoding='windows-1251'?><Document Generator='GrandSmeta' DocumentType='{2B0470FD-477C-4359-9F34-EEBE36B7D340}'>" &
            "<Properties><Item Name='GenerateResObj'><Item Name='RegionalName' Value='старый'/></Item></Properties><Parameters><Param Type='Виды работ 2001г' NrspFile='NR_2001.xml'><List>" &
            $"<Item Value='10' Options='{If(isnVar = "10", "", "Base")}'><List><Item Value='11' Options=''/></List></Item></List></Param></Parameters><Chapters/></Document>"
        Dim smt = New CSmeta(New MemoryStream(Encoding.GetEncoding(1251).GetBytes(xml)), "dp.xml") With {.Isn_Var = isnVar}
        smt.UpdateDocProperties()
        Dim doc = XDocument.Parse(Text(smt.SaveAs("eGrandXML").First(Function(f) f.Key <> "Отчет.txt").Value))
        Assert.Equal(regionalName, doc.Descendants("Item").Where(Function(i) i.@Name = "RegionalName").Single().@Value)
    End Sub

    <Fact>
    Public Sub ResourceWithoutIdentifierKeepsLaterPositions()
        ' An extra material with an empty Tzr child is appended to the first Resources. Both
        ' positions with ATYPE 17 must still be exported, in their original order.
        Dim smt = Edited("grand.xml", Sub(d) d.Descendants("Resources").First().Add(<Mat Code="101-0005" Caption="Смесь" Units="т" Quantity="1"><Tzr/></Mat>))
        Dim doc = Docs(smt.SaveAs("eSmetaRUXML")).Single()
        Assert.Equal({"Разработка грунта", "Планировка"}, doc.Descendants("Position").Where(Function(p) p.@ATYPE = "17").Select(Function(p) p.@NAME).ToArray())
    End Sub

    <Fact>
    Public Sub WorkTypeOverheadCorrectionFollowsTheOverheadSwitch()
        Dim smt = Edited("grand.xml", Sub(d)
                                          ' Clearing ActiveItems on CommonPK and setting NKR 1.1
                                          ' on the work type must put a correction starting with
                                          ' "*1,1" into KJ of the resource export.
                                          d.Descendants("CommonPK").Single().SetAttributeValue("ActiveItems", "")
                                          d.Descendants("Vid_Rab").Single().SetAttributeValue("NKR", "1.1")
                                      End Sub)
        Dim pos = Docs(smt.SaveAs("eSmetaRUXMLRes")).Single().Descendants("Position").First()
        Assert.StartsWith("*1,1", pos.Element("Position_Corrections").Element("KJ").Value)
    End Sub
End Class
