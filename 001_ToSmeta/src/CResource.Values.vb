' Wraps one resource element of the source estimate and exposes each value the target format needs
' as a computed property. Type comes from the element name and drives most other properties: it
' picks the position coefficient, correction, index and price slot that apply. Numeric text is
' switched to comma decimals for arithmetic and back to dot decimals for output. Parse and lookup
' failures are caught, so a property falls back to "0", "1", an empty string or Nothing. Parent
' must be set before the index, correction, consumption or cost properties are read, and Option
' Compare Text makes the string = comparisons and Select Case branches below case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Friend Class CResource

    Public Property Units As String
        Get
            ' Missing Units gives an empty string; the machine-hour spelling is rewritten to the
            ' target program's form.
            Dim val As String = XObject.@Units
            If val IsNot Nothing Then
                If val = "маш.час" Then Return "маш.-ч."
                Return val
            End If
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property Caption As String
        Get
            If XObject.@Caption IsNot Nothing Then
                Return XObject.@Caption
            End If
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property SmetaRUName As String
        Get
            Select Case Type
                Case TypeRes.eTZ
                    ' Labour gets a grade suffix from its code: code "1-3-8" loses the leading
                    ' "1-" and its dashes become dots, so the name is Caption plus the fixed text
                    ' and "3.8".
                    Return $"{Caption} среднего разряда {Regex.Replace(Regex.Replace(Code, "^1-", ""), "-", ".")}"

                Case Else
                    Return Caption
            End Select
        End Get
    End Property

    Public ReadOnly Property SmetaRUBASE_INFO As String
        Get
            ' "2" marks the 2020 mode, "1" any other.
            If Smeta.Mode2020 Then
                Return "2"
            Else
                Return "1"
            End If
        End Get
    End Property

    Public ReadOnly Property SmetaRUIndex As String
        Get
            ' In "Smr" mode one construction index serves every resource type; otherwise the index
            ' follows Type, with materials, items and anything unmatched sharing MT.
            If Smeta.IndexesMode = "Smr" Then Return Parent.SmetaRUIndex.SMR

            Select Case Type
                Case TypeRes.eTZ
                    Return Parent.SmetaRUIndex.OZ
                Case TypeRes.eTZM
                    Return Parent.SmetaRUIndex.ZM
                Case TypeRes.eEMM
                    Return Parent.SmetaRUIndex.EM
                Case Else
                    Return Parent.SmetaRUIndex.MT
            End Select
        End Get
    End Property

    Public ReadOnly Property SmetaRUSKOLL As String
        Get
            ' Quantity relative to the attached resource: with its id 12, Mass "0.5" and units
            ' "100 м3" the result is "{V12}*0.5/100". Without an attached resource the result is
            ' Nothing.
            If PRes IsNot Nothing Then
                Return "{V" & PRes.ResPodstrokaId & "}*" & PRes.Mass & "/" & PRes.SmetaRUK_KOLL
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property SmetaRUK_KOLL As String
        Get
            ' The leading digits of Units are the unit multiplier, so "100 м2" gives "100"; units
            ' without leading digits, or missing units, make the match or the call throw and the
            ' result is "1".
            Try
                Return Regex.Matches(XObject.@Units, "^\d+")(0).Value
            Catch ex As Exception

            End Try
            Return "1"
        End Get
    End Property


    Public ReadOnly Property SmetaRUIndexRes As CIndex
        Get
            ' First index in Smeta.IndexesRes whose Code equals IndexCode; an empty code or no
            ' match yields a new CIndex rather than Nothing, so callers can read its fields
            ' directly.
            If IndexCode <> "" Then
                Dim res = (From K In Smeta.IndexesRes Where K.Code = IndexCode)
                If res.Count > 0 Then Return res.First
            End If
            Return New CIndex
        End Get
    End Property

    Public Property SmetaRUCorr As String
        Get
            ' Deleted resources carry no correction; otherwise the position's correction for the
            ' matching type is used, and replaced materials get none either.
            If Deleted Then Return ""

            Select Case Type
                Case TypeRes.eTZ
                    Return Position.SmetaRUCorrTZR
                Case TypeRes.eTZM
                    Return Position.SmetaRUCorrTZM
                Case TypeRes.eEMM
                    Return Position.SmetaRUCorrEMMN
                Case Else
                    If Replaced Then Return ""
                    Return Position.SmetaRUCorrMATN
            End Select
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property Code As String
        Get
            Dim val As String = XObject.@Code
            If val IsNot Nothing Then
                If val.Length > 40 Then
                    Return val.Substring(0, 40)
                ElseIf val = "2" And Smeta.RegionName.StartsWith("ФСНБ-2022") And SmetaRURABMAT = "1" Then
                    Return "4-100-00"
                Else
                    Return val
                End If
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property Mass As String
        Get
            Try
                ' A missing Mass attribute yields Nothing; the "0" fallback is reached only if the
                ' read throws.
                Return XObject.@Mass
            Catch ex As Exception

            End Try

            Return 0
        End Get
    End Property

    Public ReadOnly Property ForcedResIdx As Boolean
        Get
            Try
                ' True when the Options attribute contains "ForcedResIdx"; a missing attribute
                ' makes Contains throw, giving False.
                Return XObject.@Options.Contains("ForcedResIdx")
            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property


    Public ReadOnly Property IndexCode As String
        Get
            Try
                ' A missing attribute gives Nothing, which VB string comparison in SmetaRUIndexRes
                ' treats as equal to an empty code.
                Return XObject.@IndexCode
            Catch ex As Exception

            End Try
            Return ""
        End Get
    End Property

    Public Property Type As TypeRes
        Get
            ' A "Replaced" element takes its type from its parent element's name. Tzr, Tzm, Mch
            ' and Item map to their own types, and any other name counts as material.
            Dim name = XObject.Name.LocalName
            If name = "Replaced" Then name = XObject.Parent.Name.LocalName
            Select Case name
                Case "Tzr"
                    Return TypeRes.eTZ
                Case "Tzm"
                    Return TypeRes.eTZM
                Case "Mch"
                    Return TypeRes.eEMM
                Case "Item"
                    Return TypeRes.eRab
                Case Else
                    Return TypeRes.eMat
            End Select
        End Get
        Set(value As TypeRes)

        End Set
    End Property

    Public Property SmetaRURABMAT As String
        Get
            ' Integer codes convert to strings: both labour types give "1", machines "2",
            ' materials "3", items "0".
            Select Case Type
                Case TypeRes.eTZ, TypeRes.eTZM
                    Return 1
                Case TypeRes.eEMM
                    Return 2
                Case TypeRes.eMat
                    Return 3
                Case Else
                    Return 0
            End Select
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property SmetaRUCLCMODE As String
        Get
            ' Deleted resources get calculation mode 32768, any other "0".
            If Deleted Then Return "32768"
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUCLR_MA As XElement
        Get
            Try
                ' Only in RIM mode with ForcedResIdx does a labour, machine or material resource
                ' emit CLR_MA holding its own OZ, EM or MT index; other types and any failure give
                ' Nothing.
                If Smeta.IsRIM And ForcedResIdx Then
                    If Type = TypeRes.eTZ Then
                        Dim clrma0 = New XElement("CLR_MA")
                        clrma0.Add(SmetaRUIndexRes.OZ)
                        Return clrma0
                    ElseIf Type = TypeRes.eEMM Then
                        Dim clrma0 = New XElement("CLR_MA")
                        clrma0.Add(SmetaRUIndexRes.EM)
                        Return clrma0
                    ElseIf Type = TypeRes.eMat Then
                        Dim clrma0 = New XElement("CLR_MA")
                        clrma0.Add(SmetaRUIndexRes.MT)
                        Return clrma0
                    End If
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SmetaRUCLR_MD As XElement
        Get
            Try
                ' In RIM mode every resource emits CLR_MD with its ZM index, whatever its Type.
                If Smeta.IsRIM Then
                    Dim clrma0 = New XElement("CLR_MD")
                    clrma0.Add(SmetaRUIndexRes.ZM)
                    Return clrma0
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SmetaRUKODIR_GROUP_NAME As String
        Get
            If Smeta.MtsnMode Then Return "Коды ОКП для ТСН-2001 МГЭ"
            Return "Коды ценников"
        End Get
    End Property

    Public Property SmetaRUTYPE_TRUD As String
        Get
            ' "1" for labour, "2" for machine operators, "0" for other types.
            Select Case Type
                Case TypeRes.eTZ
                    Return 1
                Case TypeRes.eTZM
                    Return 2
                Case Else
                    Return 0
            End Select
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property SmetaRUQuantity As String
        Get
            Return Quantity
        End Get
    End Property


    Public ReadOnly Property Quantity As String
        Get
            ' Missing quantity becomes "0"; dots become commas so later conversions read comma
            ' decimals.
            If XObject.@Quantity IsNot Nothing Then
                Return XObject.@Quantity.Replace(".", ",")
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property TotalQuantity As Double
        Get
            If Deleted Then Return 0
            ' Deleted resources count as zero; otherwise rounded to two places, so "1.236" gives
            ' 1.24.
            Return Math.Round(CDbl(SmetaRUQuantity.ToString.Replace(".", ",")), 2)
        End Get
    End Property
    Public ReadOnly Property SmetaRUQuantitySmeta As String
        Get
            ' Output uses a dot, and deleted resources are written as negative by prefixing "-".
            If Deleted Then Return "-" + SmetaRUQuantity.ToString.Replace(",", ".")
            Return SmetaRUQuantity.ToString.Replace(",", ".")
        End Get
    End Property
    Public ReadOnly Property SmetaRUPodstrokaRashod As String
        Get
            If Deleted Then Return "-" + SmetaRURashod
            Return SmetaRURashod
        End Get
    End Property

    Public ReadOnly Property SmetaRURashod As String
        Get
            ' Consumption is the quantity times the position coefficient for the type: quantity
            ' "2.5" with KTZR 1.15 gives "2.875". Items and materials both use KMATN.
            Dim val As Double = Quantity.Replace(".", ",")

            Select Case Type
                Case TypeRes.eTZ
                    val *= Position.KTZR
                Case TypeRes.eTZM
                    val *= Position.KTZM
                Case TypeRes.eEMM
                    val *= Position.KEMMN
                Case Else
                    val *= Position.KMATN
            End Select

            Return CStr(val).Replace(",", ".")
        End Get
    End Property

    Friend ReadOnly Property Value As String
        Get
            Try
                ' The position's price level picks the PriceCurr or PriceBase child. A missing
                ' child makes SingleOrDefault return Nothing and the read throw, and more than one
                ' child also throws; both give "0".
                If Parent.PriceLevel = "Curr" Then
                    Return XObject.Elements("PriceCurr").SingleOrDefault().@Value.Replace(",", ".")
                Else
                    Return XObject.Elements("PriceBase").SingleOrDefault().@Value.Replace(",", ".")
                End If
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property

    Friend ReadOnly Property ValueZM As String
        Get
            Try
                If Parent.PriceLevel = "Curr" Then
                    ' Same selection as Value, but reading the ZM attribute of the chosen price
                    ' element.
                    Return XObject.Elements("PriceCurr").SingleOrDefault().@ZM.Replace(",", ".")
                Else
                    Return XObject.Elements("PriceBase").SingleOrDefault().@ZM.Replace(",", ".")
                End If
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property


    Public ReadOnly Property SmetaRUBOZP As String
        Get
            Try
                If Type = TypeRes.eTZ Then
                    ' Base labour pay is price times the position's KOZP rounded to two places,
                    ' e.g. 120.5 × 1.2 gives "144.6"; other types give "0".
                    Return CStr(Math.Round(Value.Replace(".", ",") * Parent.KOZP, 2)).Replace(",", ".")
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SmetaRUCurOZP As String
        Get
            Try
                If Type = TypeRes.eTZ Then
                    ' Reads PriceCurr whatever the position's price level.
                    Return CStr(Math.Round(XObject.Elements("PriceCurr").SingleOrDefault().@Value.Replace(".", ",") * Parent.KOZP, 2)).Replace(",", ".")
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SmetaRUBEMM As String
        Get
            Try
                If Type = TypeRes.eEMM Then
                    Return CStr(Math.Round(Value.Replace(".", ",") * Parent.KEMM, 2)).Replace(",", ".")
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SmetaRUCurEMM As String
        Get
            Try
                If Type = TypeRes.eEMM Then
                    ' In RIM mode, when the resource's EM index is not "1", the current machine
                    ' cost is computed from PriceBase; otherwise from PriceCurr.
                    If Smeta.IsRIM And SmetaRUIndexRes.EM <> "1" Then
                        Return CStr(Math.Round(XObject.Elements("PriceBase").SingleOrDefault().@Value.Replace(".", ",") * Parent.KEMM, 2)).Replace(",", ".")
                    Else
                        Return CStr(Math.Round(XObject.Elements("PriceCurr").SingleOrDefault().@Value.Replace(".", ",") * Parent.KEMM, 2)).Replace(",", ".")
                    End If
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SmetaRUBZPM As String
        Get
            Try
                If Type = TypeRes.eEMM Then
                    ' Base ZM amount for machines, from the price level's ZM attribute times KEMM.
                    Return CStr(Math.Round(ValueZM.Replace(".", ",") * Parent.KEMM, 2)).Replace(",", ".")
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SmetaRUCurZPM As String
        Get
            Try
                If Smeta.IsRIM And Type = TypeRes.eEMM Then
                    ' In RIM mode the current ZM amount comes from the Tzm2022 child as price ×
                    ' quantity × KEMM, e.g. 500 × 0.2 × 1 gives "100"; outside RIM it is
                    ' PriceCurr's ZM times KEMM.
                    Return CStr(Math.Round(XObject.Elements("Tzm2022").SingleOrDefault().@Price.Replace(".", ",") * XObject.Elements("Tzm2022").SingleOrDefault().@Quantity.Replace(".", ",") * Parent.KEMM, 2)).Replace(",", ".")
                ElseIf Type = TypeRes.eEMM Then
                    Return CStr(Math.Round(XObject.Elements("PriceCurr").SingleOrDefault().@ZM.Replace(".", ",") * Parent.KEMM, 2)).Replace(",", ".")
                End If

            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property


    Public ReadOnly Property SmetaRUBMAT As String
        Get
            Try
                If Type = TypeRes.eMat Then
                    ' Base material cost, from the price level's value times KMAT; other types
                    ' give "0".
                    Return CStr(Math.Round(Value.Replace(".", ",") * Parent.KMAT, 2)).Replace(",", ".")
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property SmetaRUATYPE As String
        Get
            Try
                ' An attached resource is typed "21", any other "18".
                If PRes IsNot Nothing Then Return "21"
            Catch ex As Exception

            End Try
            Return "18"
        End Get
    End Property

    Public ReadOnly Property SmetaRUKOLL As String
        Get
            Return "0"
        End Get
    End Property

    Public ReadOnly Property SmetaRUVRPZ As String
        Get
            Try
                ' VRPZ, TIPRAB and VIDRAB are fixed for attached resources and otherwise come from
                ' the position.
                If PRes IsNot Nothing Then Return "700008"
            Catch ex As Exception

            End Try
            Return Parent.SmetaRUF
        End Get
    End Property

    Public ReadOnly Property SmetaRUTIPRAB As String
        Get
            Try
                If PRes IsNot Nothing Then Return "1"
            Catch ex As Exception

            End Try
            Return Parent.SmetaRUVR
        End Get
    End Property

    Public ReadOnly Property SmetaRUVIDRAB As String
        Get
            Try
                If PRes IsNot Nothing Then Return "10"
            Catch ex As Exception

            End Try
            Return Parent.SmetaRUTR
        End Get
    End Property

    Public ReadOnly Property SmetaRUB_ITOGO As String
        Get
            Try
                ' Reads a PriceCurr attribute on the resource element itself, not the PriceCurr
                ' child used elsewhere; a missing attribute throws and gives "0".
                Return XObject.@PriceCurr.Replace(",", ".")
            Catch ex As Exception

            End Try
            Return "0"
        End Get
    End Property

    Public ReadOnly Property SmetaRUCurMAT As String
        Get
            Try
                If Type = TypeRes.eMat Then
                    ' With ForcedResIdx the current material cost uses PriceBase; the same flag
                    ' makes SmetaRUCLR_MA emit the MT index in RIM mode.
                    If ForcedResIdx Then
                        Return CStr(Math.Round(XObject.Elements("PriceBase").SingleOrDefault().@Value.Replace(".", ",") * Parent.KMAT, 2)).Replace(",", ".")
                    Else
                        Return CStr(Math.Round(XObject.Elements("PriceCurr").SingleOrDefault().@Value.Replace(".", ",") * Parent.KMAT, 2)).Replace(",", ".")
                    End If
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    Public Property SmetaRUUCH() As String
        Get
            Try
                ' "NotCount" in Options gives "0"; otherwise, or when Options is missing and
                ' Contains throws, "1".
                If XObject.@Options.Contains("NotCount") Then Return 0
            Catch ex As Exception

            End Try
            Return 1
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property Parent As CPosition
        Get
            Return Position
        End Get
        Set(value As CPosition)
            ' The position set here feeds the corrections, coefficients, price level and indexes
            ' read above.
            Position = value
        End Set
    End Property
End Class
