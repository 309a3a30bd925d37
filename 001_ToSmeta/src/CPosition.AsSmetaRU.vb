' Turns one position element of the source estimate XML into the elements the estimating program
' imports, reading attribute values from the stored XObject on each access. AsSmetaRUPosition and
' AsSmetaRUPositionRes are the two entry points. Each resolves PosId from the shared identifier
' list, builds the position element and fills its smeta and etalon resource lists from Resources.
' Each then returns that element followed by the resources' sub-rows: the first adds transport
' rows, and the second can add an auxiliary-material resource pair. Entries that are not positions
' become a single header element instead, while the remaining properties parse attributes with
' fallbacks and derive a table code and a material price index. Option Compare Text makes the =
' comparisons here case-insensitive, while String.Contains and Regex stay case-sensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Class CPosition

    ''' <summary>
    ''' Result order is the position element first, then each resource's sub-rows in resource order,
    ''' then one sub-row per transport; the resources themselves go inside the position element, not
    ''' into the array.
    ''' </summary>
    Public ReadOnly Property AsSmetaRUPosition As XElement()
        Get

            Dim retVal As New List(Of XElement)

            If Type = TypePosition.ePosition Then

                If XObject.@Identifier IsNot Nothing Then
                    ' Matching is case-insensitive under Option Compare Text; First throws
                    ' InvalidOperationException when no entry matches, and IsUsed marks the
                    ' matched entry in the shared list.
                    Dim Matched = Smeta.Identifiers.Where(Function(f)
                                                        Return XObject.@Identifier = f.Name
                                                    End Function)
                    PosId = Matched.First.Identifier
                    Matched.First.IsUsed = True
                End If

                ' The element is added to retVal before it is filled; because it is the same
                ' object, resources added afterwards still appear in the returned array.
                Dim SmetaRUPosition = GetSmetaRUPosition()
                retVal.Add(SmetaRUPosition)

                For Each resource In Resources
                    ' Single requires exactly one Resources/SmetaResources path in the built
                    ' element and throws otherwise; the smeta and etalon lists are filled in step,
                    ' so their entries line up by resource.
                    SmetaRUPosition.Elements("Resources").Elements("SmetaResources").Single.Add(resource.AsSmetaRUSmetaResource)
                    SmetaRUPosition.Elements("Resources").Elements("EtalonResources").Single.Add(resource.AsSmetaRUEtalonResource)

                    ' Sub-rows from resources are not counted here, unlike in the Res variant.
                    For Each SmetaRUPodstroka In resource.AsSmetaRUPodstroka
                        retVal.Add(SmetaRUPodstroka)
                    Next
                Next
                ' Worked example: starting at 0 with three transport rows, this drop to -1 plus
                ' three increments leaves 2, so the count grows by transports minus one; with no
                ' transports it drops by one.
                Podstroka_Count -= 1

                For Each transport In Transportation
                    Podstroka_Count += 1
                    retVal.Add(transport.AsSmetaRUPodstroka)
                Next
            Else
                ' Any type other than ePosition becomes one bare Position element carrying only
                ' the caption and ATYPE 19, with no resources or sub-rows.
                retVal.Add(New XElement("Position",
                                           New XAttribute("NAME", Caption),
                                           New XAttribute("ATYPE", "19")))
            End If
            Return retVal.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Res variant: uses the Res forms of the smeta resource and sub-rows, emits no transport rows,
    ''' counts every sub-row in Podstroka_Count and may append an auxiliary-material resource pair.
    ''' </summary>
    Public ReadOnly Property AsSmetaRUPositionRes As XElement()
        Get

            Dim retVal As New List(Of XElement)
            If Type = TypePosition.ePosition Then

                If XObject.@Identifier IsNot Nothing Then
                    Dim Matched = Smeta.Identifiers.Where(Function(f)
                                                        Return XObject.@Identifier = f.Name
                                                    End Function)
                    PosId = Matched.First.Identifier
                    Matched.First.IsUsed = True
                End If


                Dim SmetaRUPosition = GetSmetaRUPositionRes()
                retVal.Add(SmetaRUPosition)

                For Each resource In Resources
                    SmetaRUPosition.Elements("Resources").Elements("SmetaResources").Single.Add(resource.AsSmetaRUSmetaResource)
                    SmetaRUPosition.Elements("Resources").Elements("EtalonResources").Single.Add(resource.AsSmetaRUEtalonResource)
                    For Each SmetaRUPodstroka In resource.AsSmetaRUPodstrokaRes
                        Podstroka_Count += 1
                        retVal.Add(SmetaRUPodstroka)

                    Next
                Next

                ' AuxMat is Nothing only when the attribute is absent, so an empty AuxMat
                ' attribute still adds the pair; it is added after all regular resources, so it is
                ' last in both lists.
                If AuxMat IsNot Nothing Then
                    SmetaRUPosition.Elements("Resources").Elements("SmetaResources").Single.Add(SmetaRUSmetaResourceKoeff)
                    SmetaRUPosition.Elements("Resources").Elements("EtalonResources").Single.Add(SmetaRUEtalonResourceKoeff)

                End If
            Else
                retVal.Add(New XElement("Position",
                                           New XAttribute("NAME", Caption),
                                           New XAttribute("ATYPE", "19")))
            End If
            Return retVal.ToArray
        End Get
    End Property

    ''' <summary>
    ''' Smeta-side resource for auxiliary non-standard materials measured in percent: RASHOD and
    ''' RASHOD_BASE carry the AuxMat text unparsed, and the name embeds the same value, so AuxMat 2
    ''' gives a quantity of 2 and a name ending in (2% от ОЗП).
    ''' </summary>
    Public ReadOnly Property SmetaRUSmetaResourceKoeff As XElement

        Get
            ' If(..., Nothing) yields null content, which the XElement constructor ignores, so TAB
            ' and the cost level ID are simply omitted when AuxMatCode or Smeta.SmetaRUVC is
            ' Nothing; the ID comes from GetId on each read of this property.
            Dim retVal = New XElement("SmetaResource",
                                         New XAttribute("ID", GetId()),
                                         If(AuxMatCode IsNot Nothing, New XAttribute("TAB", AuxMatCode), Nothing),
                                         New XAttribute("NAME", $"Вспомогательные ненормируемые материалы ({AuxMat}% от ОЗП)"),
                                         New XAttribute("RABMAT", "3"),
                                         New XAttribute("EDIZM_NAME", "%"),
                                               New XElement("ResourceCosts",
                                                            New XElement("CostLevel_Res",
                                                    If(Smeta.SmetaRUVC IsNot Nothing, New XAttribute("ID", Smeta.SmetaRUVC), Nothing),
                                                        New XElement("ZONE_NAME"),
                                                        New XElement("ID_LEVEL_VC", "0"),
                                                        New XElement("BB", SmetaRUResBB),
                                                        New XElement("BC", "0"),
                                                        New XElement("BD", "0"),
                                                        New XElement("BE", "0"),
                                                        New XElement("BASE_INFO", "1"),
                                                        New XElement("CLR_MA", "1"),
                                                        New XElement("CLR_MD", "1"),
                                                        New XElement("CLR_INDEX_INFO", "-2"),
                                                        New XElement("CLR_IDINDEX", "0"),
                                                        New XElement("CLR_IDINDEX_GUID"))),
                                              New XElement("NORM_GUID"),
                                              New XElement("NORM_PODGROUP", "105"),
                                              New XElement("KODIR_GROUP_NAME", "Сметные нормы списания"),
                                              New XElement("KODIR_PODGROUP_NAME", "Коды ценников"),
                                              New XElement("ISGROUPOKP", "1"),
                                              New XElement("ALTTAB"),
                                              New XElement("EDIZM_FULLNAME", "%"),
                                              New XElement("EDIZM_RELATION", "1"),
                                              New XElement("RASHOD", AuxMat),
                                              New XElement("RASHOD_BASE", AuxMat),
                                              New XElement("CORRECT"),
                                              New XElement("VIDNR", "0"),
                                              New XElement("UCH", "0"),
                                              New XElement("STATUS_EDIT", "1"),
                                              New XElement("STATUS_DOB_V_ZENU", "1"),
                                              New XElement("STATUS_REC_CEN", "0"),
                                              New XElement("TYPE_TRUD", "0"),
                                              New XElement("NOTE"),
                                              New XElement("CLCMODE", "0"),
                                              New XElement("BB", "0"),
                                              New XElement("BC", "0"),
                                              New XElement("BD", "0"),
                                              New XElement("BE", "0"),
                                              New XElement("TAB_LONG"),
                                              New XElement("CORRECT_CEN"),
                                              New XElement("CORRECT_ZPM")
                                             )
            Return retVal
        End Get
    End Property

    ''' <summary>
    ''' Etalon counterpart of SmetaRUSmetaResourceKoeff, with the same name, unit and TAB rule but
    ''' no ID attribute and all cost fields zero.
    ''' </summary>
    Public ReadOnly Property SmetaRUEtalonResourceKoeff As XElement
        Get
            Return New XElement("EtalonResource",
                                         If(AuxMatCode IsNot Nothing, New XAttribute("TAB", AuxMatCode), Nothing),
                                         New XAttribute("NAME", $"Вспомогательные ненормируемые материалы ({AuxMat}% от ОЗП)"),
                                         New XAttribute("RABMAT", "3"),
                                         New XAttribute("EDIZM_NAME", "%"),
                                               New XElement("ResourceCosts",
                                                            New XElement("CostLevel_Res",
                                                    If(Smeta.SmetaRUVC IsNot Nothing, New XAttribute("ID", Smeta.SmetaRUVC), Nothing),
                                                        New XElement("ZONE_NAME"),
                                                        New XElement("ID_LEVEL_VC", "0"),
                                                        New XElement("BB", "0"),
                                                        New XElement("BC", "0"),
                                                        New XElement("BD", "0"),
                                                        New XElement("BE", "0"),
                                                        New XElement("BASE_INFO", "1"))),
                                              New XElement("NORM_GUID"),
                                              New XElement("NORM_PODGROUP", "105"),
                                              New XElement("KODIR_GROUP_NAME", "Сметные нормы списания"),
                                              New XElement("KODIR_PODGROUP_NAME", "Коды ценников"),
                                              New XElement("ISGROUPOKP", "1"),
                                              New XElement("ALTTAB"),
                                              New XElement("EDIZM_FULLNAME", "%"),
                                              New XElement("EDIZM_RELATION", "1"),
                                              New XElement("RASHOD", "2"),
                                              New XElement("VIDNR", "0"),
                                              New XElement("UCH", "0"),
                                              New XElement("TYPE_TRUD", "0"),
                                              New XElement("BB", "0"),
                                              New XElement("BC", "0"),
                                              New XElement("BD", "0"),
                                              New XElement("BE", "0")
                                             )
        End Get
    End Property

    ''' <summary>
    ''' Caption, PriceLevel and Code return an empty string, never Nothing, when their attribute is
    ''' missing.
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            If XObject.@Caption IsNot Nothing Then
                Return XObject.@Caption
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property PriceLevel As String
        Get
            If XObject.@PriceLevel IsNot Nothing Then
                Return XObject.@PriceLevel
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Options is searched with String.Contains, a case-sensitive substring test; a missing Options
    ''' attribute makes Contains throw on Nothing, which is caught and yields False.
    ''' </summary>
    Public ReadOnly Property OnlyPosNk As Boolean
        Get
            Try
                Return XObject.@Options.Contains("OnlyPosNk")

            Catch ex As Exception

            End Try
            Return False

        End Get
    End Property

    ''' <summary>
    ''' Returns the raw attribute text, or Nothing when the attribute is absent.
    ''' </summary>
    Public ReadOnly Property AuxMat As String
        Get
            Try
                Return XObject.@AuxMat

            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A missing attribute leaves retVal as Nothing; Length then throws, and the catch returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property AuxMatCode As String
        Get
            Dim retVal As String = Nothing
            Try
                retVal = XObject.@AuxMatCode
                ' Codes up to 42 characters pass unchanged; longer ones lose every occurrence of
                ' the literal text in Replace and are cut to 41. Example: 50 characters without
                ' that text become the first 41, while 45 characters containing the 12-character
                ' text shrink to 33, Substring throws, and the catch returns the 33-character
                ' string already assigned.
                If retVal.Length > 42 Then
                    retVal = retVal.Replace("Минстроя РФ ", "")
                    retVal = retVal.Substring(0, 41)
                End If
            Catch ex As Exception

            End Try
            Return retVal
        End Get
    End Property

    ''' <summary>
    ''' Inverted flag: True unless Options contains NoRegK, and also True when Options is missing,
    ''' through the caught exception.
    ''' </summary>
    Public ReadOnly Property NoRegK As Boolean
        Get
            Try
                Return Not XObject.@Options.Contains("NoRegK")

            Catch ex As Exception

            End Try
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Same substring test and False fallback as OnlyPosNk.
    ''' </summary>
    Public ReadOnly Property OnlyPosPk As Boolean
        Get
            Try
                Return XObject.@Options.Contains("OnlyPosPk")

            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property Code As String
        Get
            If XObject.@Code IsNot Nothing Then
                Return XObject.@Code
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property SmetaRUTAB As String
        Get
            If Code IsNot Nothing Then
                ' The alternatives are anchored and tried left to right, so ФЕРр, ГЭСНр and ТЕРр
                ' win over their shorter forms and at most one prefix is removed; ФЕР01-01-001-01
                ' becomes 01-01-001-01.
                Dim ftts = Regex.Replace(Code, "^ФЕРр|^ФЕР|^ГЭСНр|^ГЭСН|^ФССЦ-|^СЦМ-|^ТЕРр|^ТЕР|^ТССЦ-|^ТСЦ-|^ФСЭМ-|^ТСЭМ-|^ФСБЦ-",
                               "")
                ' Handles prefixes the first pattern misses because letters follow Ц:
                ' ФССЦпг-01-01-01-001 becomes т01-01-01-001.
                ftts = Regex.Replace(ftts, "^[ФТ]СС?Цпгт?-?", "т")
                ' The cap counts characters after both replacements.
                If ftts.Length > 42 Then
                    ftts = ftts.Substring(0, 42)
                End If
                Return ftts
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Material price index as a dot-decimal string, defaulting to 1.
    ''' </summary>
    Public ReadOnly Property SmetaRUDefIndexMT As String
        Get
            Try
                ' Case-insensitive under Option Compare Text, so curr also matches.
                If PriceLevel = "Curr" Then
                    Return "1"
                Else
                    ' Single throws unless exactly one PriceBase/Fx element exists; that, an
                    ' exception in SmetaRUMatFormula or a Nothing result all end in the catch and
                    ' return 1. Commas become dots, so 1,25 becomes 1.25.
                    Dim ll = Smeta.SmetaRUMatFormula(XObject.Elements("PriceBase").
                                                 Elements("Fx").Select(Function(f) f.@Caption).
                                                 Single)
                    Return ll.Replace(",", ".")
                End If
            Catch ex As Exception
            End Try
            Return "1"
        End Get
    End Property

End Class
