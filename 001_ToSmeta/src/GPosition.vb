' Converts one item element of an estimate into the target XML. ATYPE "5" gives a Header, "19"
' gives a Comment, and any other type gives a Position built by GetTemplXML, with price,
' correction, overhead/profit, works-list and Resources children. Values come through GetValue
' from the item's Obj_Position_Params, PositionCosts/CostLevel_Pos and Position_Corrections
' children. A property that returns Nothing makes LINQ to XML leave out that attribute or child.
' The constructor must run first: it fixes the type and, for priced items, looks up Vr, which the
' Position attributes and CustomNPCurr read. SysID and IndexCode depend on the positions handled
' before, through a shared counter and the shared GrandSmeta.Indexes list.
Option Compare Text
Public Class GPosition
    Inherits GElement
#Region "Переменные"
    ''' <summary>
    ''' Shared by every instance and raised by one in each constructor; each position keeps the
    ''' count of its own construction as its SysID.
    ''' </summary>
    Private Shared SysId As Integer
    Private ReadOnly OwnSysId As Integer
    ''' <summary>
    ''' Lazily filled by CostLevel_Pos. If the lookup throws, it stays Nothing and the lookup is
    ''' tried again on the next access.
    ''' </summary>
    Private _CostLevel_Pos As XElement
    Private _Obj_Position_Params As XElement
    ''' <summary>
    ''' Set only for items whose ATYPE is neither "5" nor "19". Header and comment items leave it
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Vr As XElement
    Private ReadOnly _Type As String
#End Region
#Region "Свойства"
    Public Sub New(ByVal Obj As XElement)
        MyBase.XObject = Obj
        SysId += 1
        OwnSysId = SysId
        _Type = GetValue("ATYPE", Nothing, "")
        ' Only the Position branch of AsGrandXML reads Vr, so headers and comments skip the VRPZ
        ' lookup.
        If _Type <> "19" And _Type <> "5" Then
            Vr = GrandSmeta.VRS.GetVR(GetValue("VRPZ", XObject.Elements("Obj_Position_Params").Single, ""), VIEW_NUMBER1)
        End If
    End Sub
    Public ReadOnly Property AsGrandXML As XElement
        Get
            ' Any exception while building is logged with the item ID, and the property then
            ' returns Nothing, so the caller gets no element for this item.
            Try

                If _Type = "5" Then
                    Dim H As New XElement("Header")
                    H.SetAttributeValue("Caption", GetValue("FULLNAME", Nothing, ""))
                    Return H
                ElseIf _Type = "19" Then
                    Dim H As New XElement("Comment")
                    H.SetAttributeValue("Caption", GetValue("NAME", Nothing, ""))
                    Return H
                Else
                    Dim Tx As XElement = GetTemplXML()
                    Tx.Add(Resources)
                    Return Tx
                End If
            Catch ex As Exception
                Log = $"Не удалось сформировать позицию! ID: {GetValue("ID", Nothing, "")} Ошибка:{ex.Message}"
            End Try
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property Options As String
        Get
            ' Computes CustomNPCurr in full just to test whether the item's overhead/profit values
            ' differ from those of Vr.
            If CustomNPCurr IsNot Nothing Then Return "CustNaclCurr"
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Overhead coefficient as text, or Nothing when the current value EJ equals the base PA. When
    ''' both attributes are missing, both default to "0" and Nothing is returned. With a KJ
    ''' correction, the remaining factor K = EJ/PA/KJ is appended only when it is not 1. Example: PA
    ''' "100", EJ "115", KJ "1,15" gives K = 1 and returns "1,15". With KJ "1,1", K rounds to
    ''' 1.0454545 and the result is "1,1*1,0454545".
    ''' </summary>
    Private ReadOnly Property NK As String
        Get
            Dim X As String = Nothing
            Dim PA As String = GetValue("PA", CostLevel_Pos, "0")
            Dim EJ As String = GetValue("EJ", CostLevel_Pos, "0")
            If PA = EJ Then Return X
            Dim P1 As String = GetValue("KJ", XObject.Elements("Position_Corrections").Single, Nothing)
            ' KJ="301-77-322*1,15" На кладки подробнее< 3.68.0.
            ' KJ="(301-102-1501.1)*1,15" На кладки 3.68.0 и выше.
            If P1 IsNot Nothing Then
                ' Removes a leading rate code, bare or in parentheses, or a leading run of closing
                ' parentheses, with the asterisk after it, so that only the multiplier text is left.
                P1 = Text.RegularExpressions.Regex.Replace(P1, "^(\(?[\d.]+(-[\d.]+)+)?\)*\*", "")
                ' The strings are divided through implicit Double conversion with the current
                ' culture, which is why dots are first turned into commas.
                Dim K As Double = Math.Round(EJ.Replace(".", ",") / PA.Replace(".", ",") / P1.Replace(".", ","), 7)
                If K = 1 Then
                    Return P1
                Else
                    Return $"{P1}*{CStr(K)}"
                End If
            End If
            ' Without a correction the plain ratio is returned. For example, PA "100" and EJ "120"
            ' give "1,2".
            Return Math.Round(EJ.Replace(".", ",") / PA.Replace(".", ","), 7)
        End Get
    End Property
    Private ReadOnly Property Resources As XElement
        Get
            ' The Select returns each element unchanged.
            Dim _Resources As IEnumerable(Of XElement) = XObject.Elements("Resources").Elements("SmetaResources").Elements("SmetaResource").Select(
                Function(Res As XElement)
                    Return Res
                End Function
            )
            Dim Rs As XElement = Nothing
            ' An item with no resources yields Nothing, so no empty Resources element is added to
            ' the Position.
            If _Resources.Count > 0 Then
                Rs = New XElement("Resources")
                For Each Res As XElement In _Resources
                    Dim R As New GRes(Res)
                    Rs.Add(R.AsGrandXML)
                Next
            End If
            Return Rs
        End Get
    End Property
    ''' <summary>
    ''' Same calculation as NK but for profit: PB against EK, with the KK correction.
    ''' </summary>
    Private ReadOnly Property PK As String
        Get
            Dim X As String = Nothing
            Dim PA As String = GetValue("PB", CostLevel_Pos, "0")
            Dim EJ As String = GetValue("EK", CostLevel_Pos, "0")
            If PA = EJ Then Return X
            Dim P1 As String = GetValue("KK", XObject.Elements("Position_Corrections").Single, Nothing)
            ' KJ="301-77-322*1,15" На кладки подробнее< 3.68.0.
            ' KJ="(301-102-1501.1)*1,15" На кладки 3.68.0 и выше.
            If P1 IsNot Nothing Then
                P1 = Text.RegularExpressions.Regex.Replace(P1, "^(\(?[\d.]+(-[\d.]+)+)?\)*\*", "")
                Dim K As Double = Math.Round(EJ.Replace(".", ",") / PA.Replace(".", ",") / P1.Replace(".", ","), 7)
                If K = 1 Then
                    Return P1
                Else
                    Return $"{P1}*{CStr(K)}"
                End If
            End If
            Return Math.Round(EJ.Replace(".", ",") / PA.Replace(".", ","), 7)
        End Get
    End Property
    ''' <summary>
    ''' Each flag carries a leading space so that GetTemplXML can join the flags and trim once.
    ''' </summary>
    Private ReadOnly Property OnlyPosNk As String
        Get
            If NK IsNot Nothing Then Return " OnlyPosNk"
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property OnlyPosPk As String
        Get
            If PK IsNot Nothing Then Return " OnlyPosPk"
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property CustomNPCurr As XElement
        Get
            ' When RABMAT is "3", no custom element is written. Otherwise one is written whenever
            ' either the item's PA (Nacl) or PB (Plan) differs from the value stored on Vr.
            If GetValue("RABMAT", XObject.Elements("Obj_Position_Params").Single, "") = "3" Then Return Nothing
            Dim Nacl As String = GetValue("PA", CostLevel_Pos, "0")
            Dim Plan As String = GetValue("PB", CostLevel_Pos, "0")
            If Nacl <> GetValue("Nacl", Vr, "0") OrElse Plan <> GetValue("Plan", Vr, "0") Then
                Dim CNC As New XElement("CustomNPCurr")
                CNC.SetAttributeValue("Nacl", Nacl)
                CNC.Add(New XAttribute("NaclMask", "ФОТ"))
                CNC.SetAttributeValue("Plan", Plan)
                CNC.Add(New XAttribute("PlanMask", "ФОТ"))
                Return CNC
            Else
                Return Nothing
            End If
        End Get
    End Property
    Private ReadOnly Property PriceBase As XElement
        Get
            Dim BB As String = GetValue("BB", CostLevel_Pos, "")
            Dim B_ITOGO As String = GetValue("B_ITOGO", CostLevel_Pos, "")
            ' A zero BB is replaced by B_ITOGO. Note that a missing B_ITOGO reads as "", which
            ' also differs from "0".
            If B_ITOGO <> "0" And BB = "0" Then BB = B_ITOGO
            Dim PB As New XElement("PriceBase")
            PB.Add(New XAttribute("PZ", "0"))
            PB.SetAttributeValue("OZ", GetValue("BE", CostLevel_Pos, ""))
            PB.SetAttributeValue("EM", GetValue("BC", CostLevel_Pos, ""))
            PB.SetAttributeValue("ZM", GetValue("BD", CostLevel_Pos, ""))
            PB.SetAttributeValue("MT", BB)
            Return PB
        End Get
    End Property
    Private ReadOnly Property PriceCurr As XElement
        Get
            ' For this VRPZ code, MT takes the total B_ITOGO. For other current-level items it
            ' takes BB, without the B_ITOGO fallback. Items at the 2001 level get no PriceCurr.
            If GetValue("VRPZ", XObject.Elements("Obj_Position_Params").SingleOrDefault, "") = "700008" Then
                Dim P As New XElement("PriceCurr")
                P.SetAttributeValue("MT", GetValue("B_ITOGO", CostLevel_Pos, ""))
                Return P
            ElseIf PriceLevel = "Curr" Then
                Dim P As New XElement("PriceCurr")
                P.SetAttributeValue("MT", GetValue("BB", CostLevel_Pos, ""))
                Return P
            End If
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property PriceLevel As String
        Get
            ' "Curr" requires both a non-empty GrandSmeta.Mode2020 and CURR_CENA_INFO "1". In
            ' every other case the item is at the 2001 level.
            If GrandSmeta.Mode2020 <> "" AndAlso GetValue("CURR_CENA_INFO", CostLevel_Pos, "") = "1" Then Return "Curr"
            Return "2001"
        End Get
    End Property
    Private ReadOnly Property SlaveRow As String
        Get
            ' A dot appears only when VIEW_NUMBER1 appended a sub-number.
            If VIEW_NUMBER1.Contains(".") Then Return "Yes"
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property WorksList As XElement
        Get
            Dim CONTENTS As String = GetValue("CONTENTS", XObject.Elements("WorksList").Single, "")
            If CONTENTS = "" Then Return Nothing
            ' Splits on a number followed by a dot and a space. "1. Dismantling. 2. Mounting."
            ' gives "", "Dismantling. " and "Mounting.". The empty first piece is skipped, so two
            ' Work elements result.
            Dim CTS() As String = Text.RegularExpressions.Regex.Split(CONTENTS, "\d+\. ")
            Dim Lst As New XElement("WorksList")
            For Each C As String In CTS
                If C = "" Then Continue For
                Dim W As New XElement("Work")
                W.SetAttributeValue("Caption", C)
                Lst.Add(W)
            Next
            Return Lst
        End Get
    End Property
    Private ReadOnly Property ForcedResIdx As String
        Get
            ' Depends only on the estimate-wide setting, so every position gets the same flag.
            If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then Return " ForcedResIdx"
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' SetAttributeValue with Nothing leaves an attribute out, and Add with Nothing adds no child.
    ''' The optional properties therefore simply vanish from the output. CodeComment supplies Code
    ''' and DBComment together.
    ''' </summary>
    Private Function GetTemplXML() As XElement
        Dim CMTS() As String = CodeComment
        Dim Gk As New GK(XObject.Elements("Position_Corrections").Single)
        Dim Tmpl As New XElement("Position")
        Tmpl.SetAttributeValue("Caption", GetValue("NAME", Nothing, ""))
        Tmpl.SetAttributeValue("Number", VIEW_NUMBER1)
        Tmpl.SetAttributeValue("Code", CMTS(0))
        Tmpl.SetAttributeValue("SlaveRow", SlaveRow)
        ' Joins the Flags value from Vr with the flag from the corrections object.
        Tmpl.SetAttributeValue("ItemFlags", $"{GetValue("Flags", Vr, Nothing)}{Gk.Flag}")
        Tmpl.SetAttributeValue("Units", GetValue("EDIZM_NAME", Nothing, ""))
        Tmpl.SetAttributeValue("SysID", OwnSysId)
        Tmpl.SetAttributeValue("DBComment", CMTS(1))
        Tmpl.SetAttributeValue("Quantity", SKOLL)
        Tmpl.SetAttributeValue("PriceLevel", PriceLevel)
        ' Example: only OnlyPosNk and Inactive set gives "OnlyPosNk Inactive". When no flag is
        ' set, an empty Options attribute is still written, because "" is not Nothing.
        Tmpl.SetAttributeValue("Options", $"{Options}{OnlyPosNk}{OnlyPosPk}{Inactive}{ForcedResIdx}".Trim)
        Tmpl.SetAttributeValue("IndexCode", IndexCode)
        Tmpl.Add(New XAttribute("DBFlags", "Comment TechK"))
        Tmpl.Add(New XAttribute("PzSync", "Yes"))
        ' Needs Vr, which the constructor sets for every item that reaches this method.
        Tmpl.SetAttributeValue("Vr2001", Vr.@ID)
        ' NK and PK are recalculated on each access, three times each here, with identical
        ' results.
        Tmpl.SetAttributeValue("NKB", NK)
        Tmpl.SetAttributeValue("PNB", PK)
        Tmpl.SetAttributeValue("NKI", NK)
        Tmpl.SetAttributeValue("PKI", PK)
        Tmpl.SetAttributeValue("NKR", NK)
        Tmpl.SetAttributeValue("PKR", PK)
        Tmpl.Add(PriceBase)
        Tmpl.Add(PriceCurr)
        Tmpl.Add(Gk.AsGrandXML)
        Tmpl.Add(CustomNPCurr)
        Tmpl.Add(WorksList)
        Return Tmpl
    End Function
    Private ReadOnly Property IndexCode As String
        Get
            ' Built from the first CostLevel_Index plus TIPRAB and VIDRAB. A missing
            ' CostLevel_Index makes First throw, which AsGrandXML catches.
            Dim NI As New GIndex(
                XObject.Elements("Indexes").Elements("CostLevel_Index").First,
                GetValue("TIPRAB", XObject.Elements("Obj_Position_Params").Single, ""),
                GetValue("VIDRAB", XObject.Elements("Obj_Position_Params").Single, "")
            )
            Dim IdxNm As String = NI.IndexCodeCounter
            If NI IsNot Nothing Then
                ' Positions whose OZ, EM, MT and ZM all match share the code of the earlier index.
                ' Otherwise the new index is registered in the shared list and its own counter is
                ' returned.
                Dim Ind = GrandSmeta.Indexes.Where(
                Function(Item)
                    Return Item.OZ = NI.OZ And Item.EM = NI.EM And Item.MT = NI.MT And Item.ZM = NI.ZM
                End Function
            )
                If Ind.Count = 0 Then
                    GrandSmeta.Indexes.Add(NI)
                Else
                    IdxNm = Ind.First.IndexCodeCounter
                End If
                Return IdxNm
            Else
                Return Nothing
            End If
        End Get
    End Property
    Private ReadOnly Property Inactive As String
        Get
            ' An item counts as inactive when both view numbers are "-1" or when CLCMODE is
            ' "1024".
            If GetValue("VIEW_NUMBER1", XObject.Elements("Obj_Position_Params").Single, "") = "-1" And GetValue("VIEW_NUMBER2", XObject.Elements("Obj_Position_Params").Single, "") = "-1" Then
                Return " Inactive"
            ElseIf GetValue("CLCMODE", XObject.Elements("Obj_Position_Params").Single, "") = "1024" Then
                Return " Inactive"
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property VIEW_NUMBER1 As String
        Get
            Try
                Dim NP As String = GetValue("VIEW_NUMBER1", XObject.Elements("Obj_Position_Params").Single, "")
                Dim SUBNP As String = GetValue("VIEW_NUMBER2", XObject.Elements("Obj_Position_Params").Single, "")
                Dim SUBS As String = GetValue("VIEW_NUMBER3", XObject.Elements("Obj_Position_Params").Single, "")
                ' Builds the shown number from up to three parts, skipping zero parts. For
                ' example, 12, 3, 1 gives "12.3.1" and 12, 3, 0 gives "12.3". A non-positive main
                ' number gives "". A non-numeric or empty one throws inside CInt and also gives
                ' "".
                If CInt(NP) > 0 Then
                    If SUBNP > 0 Then
                        NP = $"{NP}.{SUBNP}"
                    End If
                    If SUBS > 0 Then
                        NP = $"{NP}.{SUBS}"
                    End If
                    Return NP
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property Obj_Position_Params As XElement
        Get
            Try
                ' SingleOrDefault throws when there is more than one element. That exception is
                ' swallowed, and the field stays Nothing.
                If _Obj_Position_Params Is Nothing Then
                    _Obj_Position_Params = XObject.Elements("Obj_Position_Params").SingleOrDefault
                End If
            Catch ex As Exception

            End Try
            Return _Obj_Position_Params
        End Get
    End Property
    Private ReadOnly Property CostLevel_Pos As XElement
        Get
            Try
                If _CostLevel_Pos Is Nothing Then
                    ' Only the first CostLevel_Pos is used. When there is none, First throws, the
                    ' exception is swallowed, and Nothing is returned.
                    _CostLevel_Pos = XObject.Elements("PositionCosts").Elements("CostLevel_Pos").First
                End If

            Catch ex As Exception

            End Try
            Return _CostLevel_Pos
        End Get
    End Property
    Public ReadOnly Property ALTTAB As String
        Get
            Try
                ' A missing ALTTAB makes .Value throw on Nothing, and the catch turns that into
                ' "".
                Return XObject.Elements("Obj_Position_Params").Elements("ALTTAB").Select(
                    Function(item)
                        Return item
                    End Function
                ).SingleOrDefault.Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property SKOLL As String
        Get
            Dim V As String = "0"
            Try
                V = GetValue("SKOLL", XObject.Elements("Obj_Position_Params").Single, "")
                ' A missing SKOLL, or one containing "{", falls back to the item's KOLL. If the
                ' parameters lookup throws before that, "0" is kept.
                If V = "" Or V.Contains("{") Then
                    V = GetValue("KOLL", Nothing, "")
                End If
            Catch ex As Exception

            End Try
            Return V
        End Get
    End Property
    ''' <summary>
    ''' Returns {code, comment}. The code is TAB prefixed with a collection prefix taken from
    ''' ALTTAB; the comment is the ALTTAB text after TAB. When ALTTAB does not split into exactly
    ''' two parts, {TAB, ""} is returned.
    ''' </summary>
    Public ReadOnly Property CodeComment As String()
        Get
            Dim A As String = ALTTAB
            Dim TAB As String = GetValue("TAB", Nothing, "")
            Dim X1() As String = {TAB, ""}
            ' TAB is used here as a regex pattern, and the text before it is treated as the
            ' prefix.
            Dim X As String() = Text.RegularExpressions.Regex.Split(A, TAB)
            ' Запись: ALTTAB TAB="1-08-029-01" VR1="73" VR
            If X.Count = 2 Then
                ' Before the prefix is cleaned, a final single digit of TAB is padded:
                ' "1-08-029-1" becomes "1-08-029-01".
                Dim X0 As String = X(0)
                ' УУУ-УУ-УУУ-уу
                TAB = Text.RegularExpressions.Regex.Replace(TAB, "(?<=\d\-\d{2}-\d{3}-)\d$", "0$0")
                ' Смета грандсмета (разработанная вручную).
                ' ТЕРр-01-03-007-01 Прокладка трубопроводов отопления из водогазопроводных неоцинкованных труб диаметром: 20 мм (расценка 27-033-1)
                ' ТЕРр-09-02-006-01-т Прокладка линий связи проводами в герметизированных кабель-каналах по установленным конструкциям - кабель-канал 30х16 мм²
                Dim X02 As String = Text.RegularExpressions.Regex.Replace(X0, "(?<=^[ТФ]ЕРр+).*", "")
                ' The first pattern changed nothing, so any text after a leading ТЕР/ФЕР or
                ' ТСЦ/ФСЦ/ТССЦ/ФССЦ is dropped instead.
                If X02 = X0 Then
                    ' Смета грандсмета (разработанная кабельной компанией).
                    ' ФСБЦспр-08-01-001-02 Установка опорных конструкций одностоечных для кабеля диам.до 30мм
                    X0 = Text.RegularExpressions.Regex.Replace(X0, "(?<=^[ТФ](ЕР|СС*Ц)).*", "")
                Else
                    X0 = X02
                End If
                ' Drops digits, spaces, hyphens, commas, dots and the letters м and п. For
                ' example, ALTTAB "ТЕРм1-08-029-1" with that TAB leaves the prefix "ТЕР", so the
                ' code becomes "ТЕР1-08-029-01".
                X0 = Text.RegularExpressions.Regex.Replace(X0, "[0-9 \-,.мп]", "")
                ' A prefix ending in СЦ or ФСБЦ gets a hyphen before the number.
                X0 = Text.RegularExpressions.Regex.Replace(X0, "СЦ$", "СЦ-")
                X0 = Text.RegularExpressions.Regex.Replace(X0, "до$", "")
                X0 = Text.RegularExpressions.Regex.Replace(X0, "ФСБЦ$", "ФСБЦ-")
                ' After joining, any "-т" right after ФССЦ becomes "пг-".
                X1(0) = Text.RegularExpressions.Regex.Replace($"{X0}{TAB}", "(?<=ФССЦ)-т", "пг-")
                X1(1) = X(1)
                Return X1
            Else
                Return X1
            End If
        End Get
    End Property
#End Region
End Class
