' Checks and switches an estimate from the NR_2001 pricing basis to ER_2001, and fills document
' properties from the estimate's parameters. UpdateER and UpdateDocProperties both find the "Виды
' работ 2001г" parameter under Parameters. They then take the item whose Value equals Isn_Var and
' climb from it to the nearest enclosing item whose Options contain Base. UpdateER rewrites the
' parameter's file name, the base value and the regional prices. UpdateDocProperties copies the
' base value into RegionalName and appends chapter extra-cost entries through UpdateAGL. Option
' Compare Text makes the = string comparisons here case-insensitive.
Option Compare Text
Imports System.Xml.Linq
Imports System.Xml


Partial Public Class CSmeta

    ''' <summary>
    ''' Имя плагиа, из которого импортирована смета
    ''' </summary>
    Public Property ImportedFromPlugin As String

    ''' <summary>
    ''' Проверка соответствия ER
    ''' </summary>
    Public Function CheckER2001() As String
        ' Returns an empty string when nothing is wrong; each problem found adds one line ending
        ' in CRLF.
        Dim s As String = ""
        ' The work-type parameter is required only when Ed_izem_koeff is set.
        If Ed_izem_koeff IsNot Nothing Then
            Dim Vids_Rab = XSmeta.Root.Descendants("Parameters").FirstOrDefault().Descendants("Param").Where(Function(x) x.Attribute("Type") IsNot Nothing AndAlso x.Attribute("Type").Value = "Виды работ 2001г").FirstOrDefault()
            If Vids_Rab Is Nothing Then
                s += "Отсуствует параметр ""Виды работ 2001г""" & vbCrLf
            End If
        End If

        Return s
    End Function


    Public Sub UpdateER()
        ' Isn_Var.Count is the character count, so an empty Isn_Var leaves the document unchanged.
        If Isn_Var.Count = 0 Then Return
        Dim Vids_Rab = XSmeta.Root.Descendants("Parameters").FirstOrDefault().Descendants("Param").Where(Function(x) x.Attribute("Type") IsNot Nothing AndAlso x.Attribute("Type").Value = "Виды работ 2001г").FirstOrDefault()
        Dim NrspFile = Vids_Rab.Attribute("NrspFile").Value
        ' A file name containing NR_2001 gets ER_2001 in its place; a name without NR_2001 stays
        ' as it is.
        NrspFile = NrspFile.Replace("NR_2001", "ER_2001")
        Dim Value = Vids_Rab.Descendants("List").Descendants("Item").Where(Function(x) x.Attribute("Value").Value = Isn_Var).FirstOrDefault()
        ' Each step climbs two levels, from an Item through its List to the enclosing Item, until
        ' an item marked Base is reached; if it climbs past the top without one, Value becomes
        ' Nothing and the rest of the update is skipped.
        While Value IsNot Nothing AndAlso Not If(Value.@Options, "").Contains("Base")
            Value = Value.Parent?.Parent
        End While
        If Value IsNot Nothing Then


            ' The file name and base value change only when GetER_ttu finds an entry for Isn_Var
            ' in the renamed file.
            Dim e = GetER_ttu(NrspFile, Isn_Var)
            If e IsNot Nothing Then
                Vids_Rab.SetAttributeValue("NrspFile", NrspFile)
                Value.SetAttributeValue("Value", e.Isn_Razd)
                e.TtuList.CalculateRegional()
            End If

            ' Runs even when GetER_ttu returned Nothing, and always uses the renamed file name.
            GetNSMR(NrspFile, Ed_izem_koeff)

            ' Each Simple step whose Name contains Winword gets a TemplateName item for
            ' ER_2001.doc, and a repeated call adds another one.
            For Each i In XSmeta.Root.Descendants("DataProcessing").FirstOrDefault().Descendants("Simple")
                If i.Element("Name").Value.Contains("Winword") Then

                    i.Add(New XElement("Item", New XAttribute("Name", "TemplateName"), "ER_2001.doc"))
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Holds the AddZatr.xml sources, filled on the first UpdateAGL call and reused on later calls.
    ''' </summary>
    Private Property AddZatrGlava As List(Of CSourceFile)


    Public Sub UpdateDocProperties()
        If Isn_Var.Count = 0 Then Return
        ' Pre_Calculate runs before the base item is looked up.
        Pre_Calculate()

        Dim Vids_Rab = XSmeta.Root.Descendants("Parameters").FirstOrDefault().Descendants("Param").Where(Function(x) x.Attribute("Type") IsNot Nothing AndAlso x.Attribute("Type").Value = "Виды работ 2001г").FirstOrDefault()
        Dim Value = Vids_Rab.Descendants("List").Descendants("Item").Where(Function(x) x.Attribute("Value").Value = Isn_Var).FirstOrDefault()
        If Value IsNot Nothing Then
            ' Same climb as in UpdateER, to the nearest item marked Base.
            While Value IsNot Nothing AndAlso Not If(Value.@Options, "").Contains("Base")
                Value = Value.Parent?.Parent
            End While
        End If

        Dim Prl = DocProperties.Descendants("Item").Where(Function(x) x.Attribute("Name").Value = "GenerateResObj").FirstOrDefault()
        If Prl IsNot Nothing AndAlso Value IsNot Nothing Then
            For Each i In Prl.Descendants("Item").Where(Function(x) x.Attribute("Name").Value = "RegionalName")
                ' Every RegionalName item under GenerateResObj receives the base item's value;
                ' without a base item they are left as they are.
                i.SetAttributeValue("Value", Value.Attribute("Value").Value)
            Next


        End If

        Prl = DocProperties.Descendants("Item").Where(Function(x) x.Attribute("Name").Value = "UpdateAGL").FirstOrDefault()
        If Prl IsNot Nothing Then
            UpdateAGL(Prl)
        End If
    End Sub


    Private Sub UpdateAGL(ByVal AddZatrGL As XElement)


        ' AddZatr.xml is read only once, and only the sources whose FileName c.ns.IsV accepts are
        ' kept.
        If AddZatrGlava Is Nothing Then
            Dim ps As New List(Of CSourceFile)
            ReadAdditionalParam("AddZatr.xml", ps)
            AddZatrGlava = ps.Where(Function(x) c.ns.IsV(x.FileName)).ToList()
        End If

        ' Keeps each document element that has at least one AddZatrGlava whose Options exist and
        ' lack Inactive; Distinct drops repeats.
        For Each ZatrGlava In AddZatrGlava.Select(Function(x) x.DocumentElement).Where(Function(x) x.Descendants("AddZatrGlava").Where(Function(y) y.Attribute("Options") IsNot Nothing AndAlso Not y.Attribute("Options").Value.Contains("Inactive")).Count > 0).Distinct
            ' The chapter number comes from the nearest Glava at or above the element.
            Dim Glava = ZatrGlava.FirstAncestorOrSelf("Glava")


            ' Builds a Base item holding the chapter number, with one child item whose value is *;
            ' both items carry the same ObjectId.
            Dim e = New XElement("Item")
            e.Add(New XAttribute("Name", "Добавочные затраты по главе"))
            e.SetAttributeValue("Value", Glava.Attribute("Number").Value)
            e.SetAttributeValue("ID", ZatrGlava.ObjectId())
            e.SetAttributeValue("Options", "Base")
            Dim e1 = New XElement("Item")
            e1.Add(New XAttribute("Name", "Укрупненный показатель"))
            e1.SetAttributeValue("Value", "*")
            e1.SetAttributeValue("ID", ZatrGlava.ObjectId())
            e1.SetAttributeValue("Options", "None")
            e.Add(e1)


            ' Entries are appended, so each call adds another set to the UpdateAGL property.
            AddZatrGL.Add(e)
        Next
    End Sub
    Private Function IsSecondaryResource() As Boolean
        Dim xx = XSmeta.Root.Descendants("Parameters").FirstOrDefault().Decendant("Param", "Type", "Вторичные ресурсы").FirstOrDefault()
        ' A missing "Вторичные ресурсы" parameter counts as included; otherwise Include must equal
        ' True, compared without case.
        If xx Is Nothing Then Return True
        Return xx.Attribute("Include").Value = "True"
    End Function
End Class
