' Wraps one position element and exposes, as strings, the values an exporter reads from it, most
' with decimal commas turned into dots. Price values choose the PriceCurr or PriceBase child by
' comparing PriceLevel with "Curr", and many calculation codes also branch on SmetaRURABMAT,
' SmetaRUTAB, SmetaRUDefIndexMT and flags of Smeta. Overhead and profit rates come from
' CustomNPCurr when the Options attribute holds CustNaclCurr, otherwise from the VR object, and
' are "0" when neither applies. Many getters catch lookup failures and return a default, and
' several write to Smeta.Log on every read, so reading them again repeats those log entries.
' Option Compare Text makes the = and <> string comparisons here case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Partial Friend Class CPosition

    Public ReadOnly Property SmetaRUBMATRes As String
        Get
            ' A missing PriceCurr or MT attribute raises NullReferenceException, which is caught
            ' so the getter yields "0", the Integer 0 converting implicitly to String.
            Try
                Return XObject.Elements("PriceCurr").FirstOrDefault.@MT.Replace(",", ".")
            Catch
            End Try
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUBMATCurr As String
        Get
            Try
                ' Outside current prices a material price is exported only for RABMAT 3 with a
                ' table starting "ТЦ"; the regex keeps the leading number of the base formula, so
                ' "123,45*1.2" gives "123.45".
                If PriceLevel <> "Curr" Then
                    If SmetaRURABMAT = "3" And SmetaRUTAB.StartsWith("ТЦ") Then
                        Return Regex.Match(XObject.Elements("PriceBase").Elements("Fx").Select(Function(x) x.@MT) _
                            .Single, "^\d+[.,]*\d*").Value.Replace(",", ".")
                    Else
                        Return "0"
                    End If
                End If
                ' Current-price branch: prefer the PriceCurr formula, then its plain MT value, and
                ' only when PriceCurr is absent use the base formula.
                Dim SmetaRuBmatTemp As XElement = XObject.Elements("PriceCurr").FirstOrDefault
                If SmetaRuBmatTemp IsNot Nothing Then
                    Dim Fx As XElement = SmetaRuBmatTemp.Elements("Fx").SingleOrDefault
                    If Fx IsNot Nothing Then
                        ' A formula with exactly one slash has its numerator multiplied factor by
                        ' factor, e.g. "10*2/3" gives 20; CDbl parses with the current culture and
                        ' a factor it cannot parse gives the stored value.
                        Dim TextMt As String() = Fx.@MT.Split("/")
                        If TextMt.Count = 2 Then
                            Dim TextNum As String() = TextMt(0).Trim.Split("*")

                            Dim result As Double = 1
                            For Each Str As String In TextNum
                                If Not Double.TryParse(Str, Nothing) Then Return SmetaRUBMATRes
                                result = result * CDbl(Str)
                            Next

                            Dim Res As String = result.ToString.Replace(",", ".")
                            ' When the product differs from the stored MT value the stored value
                            ' is returned, so the text returned here equals SmetaRUBMATRes either
                            ' way.
                            If Res <> SmetaRUBMATRes Then
                                Return SmetaRUBMATRes
                            Else
                                Return Res
                            End If
                        End If
                    End If
                    Return SmetaRuBmatTemp.@MT.Replace(",", ".")
                Else
                    Dim TxtTmp As String = XObject.Elements("PriceBase").Elements("Fx").Select(Function(x) x.@MT) _
                        .SingleOrDefault
                    ' Enclosing parentheses are stripped before splitting; with no Fx MT value
                    ' TxtTmp is Nothing, Substring throws and the getter returns "0".
                    If (TxtTmp.Substring(0, 1) = "(") And (TxtTmp.Substring(TxtTmp.Length - 1, 1) = ")") Then TxtTmp = TxtTmp.Substring(1, TxtTmp.Length - 2)
                    Dim text As String() = TxtTmp.Split("/")
                    If text.Count = 3 Then
                        ' With three slash-separated parts the first is evaluated by
                        ' DataTable.Compute, e.g. "(100*1,5/2/3)" becomes "100*1.5" and evaluates
                        ' to 150; any other part count falls through to "0".
                        Return CStr(New System.Data.DataTable().Compute(text(0).Trim.Replace(",", "."), Nothing)).Replace(",", ".")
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
                ' Same element choice as the material price: PriceCurr for current prices,
                ' otherwise PriceBase; a missing element or ZM gives "0".
                If PriceLevel = "Curr" Then
                    Return XObject.Elements("PriceCurr").FirstOrDefault.@ZM.Replace(",", ".")
                Else
                    Return XObject.Elements("PriceBase").FirstOrDefault.@ZM.Replace(",", ".")
                End If
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property
    Public ReadOnly Property Units As String
        Get
            If XObject.@Units IsNot Nothing Then
                Return XObject.@Units
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property CustNaclBase As Boolean
        Get
            Try
                ' String.Contains is an ordinal substring test that Option Compare Text does not
                ' affect, so the flag name must match case exactly; a missing Options attribute
                ' throws and yields False.
                Return XObject.@Options.Contains("CustNaclBase")
            Catch
            End Try
            Return False
        End Get
    End Property
    Public ReadOnly Property CustNaclCurr As Boolean
        Get
            Try
                Return XObject.@Options.Contains("CustNaclCurr")
            Catch
            End Try
            Return False
        End Get
    End Property
    Public ReadOnly Property CustomNRBase As String
        Get
            Try
                ' A missing CustomNPBase child or Nacl attribute gives "0"; the three rate getters
                ' below follow the same pattern.
                Return XObject.Elements("CustomNPBase").FirstOrDefault.@Nacl.Replace(",", ".")
            Catch
            End Try
            Return 0
        End Get
    End Property
    Public ReadOnly Property CustomSPBase As String
        Get
            Try
                Return XObject.Elements("CustomNPBase").FirstOrDefault.@Plan.Replace(",", ".")
            Catch
            End Try
            Return 0
        End Get
    End Property
    Public ReadOnly Property CustomNRCurr As String
        Get
            Try
                ' These current rates are what SmetaRUNR and SmetaRUSP return when CustNaclCurr is
                ' set.
                Return XObject.Elements("CustomNPCurr").FirstOrDefault.@Nacl.Replace(",", ".")
            Catch
            End Try
            Return 0
        End Get
    End Property
    Public ReadOnly Property CustomSPCurr As String
        Get
            Try
                Return XObject.Elements("CustomNPCurr").FirstOrDefault.@Plan.Replace(",", ".")
            Catch
            End Try
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUNROZP2 As String
        Get
            ' Smeta.NaklByIndex chooses between the index record's rate and this position's own
            ' overhead rate.
            If Smeta.NaklByIndex Then
                Return Me.SmetaRUIndex.NROZP2
            Else
                Return Me.SmetaRUNR
            End If
        End Get
    End Property
    Public ReadOnly Property SmetaRUSPOZP2 As String
        Get
            If Smeta.PlanByIndex Then
                Return Me.SmetaRUIndex.SPOZP2
            Else
                Return Me.SmetaRUSP
            End If
        End Get
    End Property
    Public ReadOnly Property SmetaRUNR As String
        Get
            ' A custom current rate overrides the work-type rate; CustNaclBase is not consulted
            ' here.
            If CustNaclCurr Then
                Return Me.CustomNRCurr
            ElseIf Me.VR IsNot Nothing Then
                Return Me.VR.Nacl.Replace(",", ".")
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUSP As String
        Get
            If CustNaclCurr Then
                Return Me.CustomSPCurr
            ElseIf Me.VR IsNot Nothing Then
                Return Me.VR.Plan.Replace(",", ".")
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUNRRes As String
        Get
            ' Computes the same value as SmetaRUNR.
            If CustNaclCurr Then
                Return Me.CustomNRCurr
            ElseIf Me.VR IsNot Nothing Then
                Return Me.VR.Nacl.Replace(",", ".")
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUSPRes As String
        Get
            If CustNaclCurr Then
                Return Me.CustomSPCurr
            ElseIf Me.VR IsNot Nothing Then
                Return Me.VR.Plan.Replace(",", ".")
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property VR2001 As String
        Get
            If XObject.@Vr2001 IsNot Nothing Then
                Return XObject.@Vr2001
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property SmetaRUNUMBER_VR_NAME As String
        Get
            ' VR2001 only gates this lookup; VR is dereferenced directly, so it must be set
            ' whenever the Vr2001 attribute is non-empty.
            If VR2001.Length > 0 Then
                Return Me.VR.VRGROUPCaption
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property GroupVR As String
        Get
            If VR2001.Length > 0 Then
                Return Me.VR.VRGROUP
            Else
                Return ""
            End If
        End Get
        Set(value As String)
        End Set
    End Property
    'Это номер по порядку и с разделами_text
    Public Property SmetaRuNumber As String
        Get
            ' The number comes from Smeta's position counter, not from this element; assignments
            ' are ignored.
            Return Smeta.PosNumber
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property SmetaRuViewNumber As String
        Get
            Try
                ' Dots become commas before CDec, which parses with the current culture, and
                ' Math.Round on a Decimal rounds halves to even, so under a comma-decimal culture
                ' "12.5" yields "12" and "13.5" yields "14"; parse failures return "-1".
                Return Math.Round(CDec(XObject.@Number.Replace(".", ",")))
            Catch
            End Try
            Return "-1"
        End Get
        Set(value As String)
        End Set
    End Property
    Public Function PodNumber() As String
        ' A Static local in an instance method is kept per CPosition object, so successive calls
        ' on one position return "1", "2", "3" and so on.
        Static I As Integer = 0
        I += 1
        Return I.ToString
    End Function
    Public ReadOnly Property WinterCode As String
        Get
            If XObject.@WinterK IsNot Nothing Then
                Return XObject.@WinterK
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property IndexCode As String
        Get
            If XObject.@IndexCode IsNot Nothing Then
                Return XObject.@IndexCode
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property SmetaRUVR As String
        Get
            ' Without a work type the VR code is 4.
            If Me.VR Is Nothing Then
                Return 4
            End If
            ' RABMAT 3 forces code 1 unless VR already says 3, and RABMAT 0 turns a VR code of 3
            ' into 2; any other case keeps the work type's code.
            If (Me.SmetaRURABMAT = 3) And (Me.VR.SmetaRuVR <> 3) Then Return 1
            If (Me.SmetaRURABMAT = 0) And (Me.VR.SmetaRuVR = 3) Then Return 2
            Return Me.VR.SmetaRuVR
        End Get
    End Property
    Public ReadOnly Property SmetaRUTR As String
        Get
            If Me.VR Is Nothing Then Return 1
            ' For RABMAT 3 outside MtsnMode the TR code becomes 8 unless the work type's own code
            ' is 5.
            If Me.SmetaRURABMAT = 3 And Me.VR.SmetaRuTR <> 5 And Not Smeta.MtsnMode Then Return 8
            Return Me.VR.SmetaRuTR
        End Get
    End Property
    Public ReadOnly Property SmetaRUF As String
        Get
            If Me.VR Is Nothing Then
                ' Each read with no VR writes this log line, showing the position number one lower
                ' than SmetaRuNumber, and files the rate under formula 69001.
                Smeta.Log = String.Format("Позиция {0}. Не удалось определить номер формулы.(НР:{1} СП:{2}). Расценка отнесена к прочим работам",
                    SmetaRuNumber - 1, SmetaRUNR, SmetaRUSP)
                Return 69001
            End If
            ' RABMAT 3 outside MtsnMode maps to formula 1100, except when the work type already
            ' uses formula 100.
            If (Me.SmetaRURABMAT = 3) And (Me.VR.SmetaRuF <> 100) And Not Smeta.MtsnMode Then Return 1100
            Return Me.VR.SmetaRuF
        End Get
    End Property

    Public ReadOnly Property SmetaRUBASE_CALC_INFO As String
        Get
            ' VB's And does not short-circuit, so SmetaRURABMAT and SmetaRUTAB are evaluated even
            ' when SmetaRUNDS is Nothing. A "ТЦ" RABMAT 3 position with an NDS value gets 33 for
            ' current prices and 41 otherwise.
            If Me.SmetaRUNDS IsNot Nothing And Me.SmetaRURABMAT = "3" And Me.SmetaRUTAB.StartsWith("ТЦ") Then
                If Me.PriceLevel = "Curr" Then
                    Return 33
                Else
                    Return 41
                End If
            End If
            ' Order decides the code: current prices give 33, then a "ТЦ" RABMAT 3 position
            ' without NDS gives 5, RABMAT 3 gives 0 in MtsnMode and 4 otherwise, a material index
            ' other than "1" gives 36, and everything else 11.
            If Me.PriceLevel = "Curr" Then
                Return 33
            ElseIf Me.SmetaRURABMAT = "3" And Me.SmetaRUTAB.StartsWith("ТЦ") Then
                Return 5
            ElseIf Me.SmetaRURABMAT = 3 And Smeta.MtsnMode Then
                Return 0
            ElseIf Me.SmetaRURABMAT = 3 Then
                Return 4
            ElseIf Me.SmetaRUDefIndexMT <> "1" Then
                Return 36
            End If
            Return 11
        End Get
    End Property
    Public ReadOnly Property SmetaRUCURR_CENA_INFO As String
        Get
            If Me.PriceLevel = "Curr" Then
                Return 1
            End If
            ' This check precedes the index check, so RABMAT 3 positions in MtsnMode return 0 even
            ' with an index other than "1".
            If Me.SmetaRURABMAT = 3 And Smeta.MtsnMode Then Return 0

            If Me.SmetaRUDefIndexMT <> "1" Then
                Return 1
            End If
            Return 0
        End Get
    End Property

    'Для раздела ресурсы Все по тек.ценам
    Public ReadOnly Property SmetaRUBASE_CALC_INFORes As String
        Get
            ' Resource rows ignore PriceLevel: an NDS value gives 41, RABMAT 3 gives 33,
            ' everything else 11.
            If Me.SmetaRUNDS IsNot Nothing Then
                Return 41
            End If
            If Me.SmetaRURABMAT = 3 Then
                Return 33
            End If
            Return 11
        End Get
    End Property
    Public ReadOnly Property SmetaRUCURR_CENA_INFORes As String
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property SmetaRUIndexInfo As String
        Get
            ' SmetaRUCALCBMASK and SmetaRUCURR_CENA_INFO test the same index condition.
            If Me.SmetaRUDefIndexMT <> "1" Then Return 3
            Return -2
        End Get
    End Property
    Public ReadOnly Property Inactive As Boolean
        Get
            Try
                Return XObject.@Options.Contains("Inactive")
            Catch
            End Try
            Return False
        End Get
    End Property
    Public ReadOnly Property SmetaRUInactive As String
        Get
            ' SingleOrDefault requires at most one PriceCurr child; with none, a current-price
            ' position returns "2" before Inactive is checked, so the two values never combine.
            If Me.PriceLevel = "Curr" And XObject.Elements("PriceCurr").SingleOrDefault Is Nothing Then
                Return "2"
            End If
            If Me.Inactive Then
                Return 1024
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property SmetaRUCALCBMASK As String
        Get
            ' Same missing-PriceCurr test as SmetaRUInactive, returning the fixed mask instead.
            If Me.PriceLevel = "Curr" And XObject.Elements("PriceCurr").SingleOrDefault Is Nothing Then
                Return "12583135"
            End If
            If Me.SmetaRUDefIndexMT <> "1" Then Return 1
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUCALCBMASKRes As String
        Get
            ' SmetaRUF is read twice, so a position with no VR logs the formula message twice; its
            ' value 69001 lies outside 700001 to 700014 and falls through to the index test.
            If CInt(Me.SmetaRUF) > 700000 And CInt(Me.SmetaRUF) < 700015 Then
                Return 12583135
            End If
            If Me.SmetaRUDefIndexMT <> "1" Then Return 1
            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUCorrName As String
        Get
            Dim Result As String = ""
            ' Each coefficient appends a space-prefixed part, so a non-empty result starts with a
            ' space and no coefficients give "".
            For Each SmKoef As CK In Me.SmKoefs
                Result = $"{Result} Поправка:{SmKoef.Caption}"
            Next
            For Each WinterK As CWinterK In Me.WinterKoefs
                Result = $"{Result} Зимнее удорожание:{WinterK.Caption}"
                ' This log line is written on every read of the property, once per winter
                ' coefficient.
                Smeta.Log = $"Позиция {SmetaRuNumber}. Зимнее удорожание коэффициент к СМР '{WinterK.Caption}' переназначен к составляющим"
            Next
            Return Result
        End Get
    End Property
    Public ReadOnly Property SmetaRUCorrCode As String
        Get
            Dim Result As String = ""
            For Each SmKoef As CK In Me.SmKoefs
                ' Example: coefficients with codes 1 and 2 and one winter coefficient with code 5
                ' give " Попр.1 Попр.2 ЗУ 5".
                Result = $"{Result} Попр.{SmKoef.Code}"
            Next
            For Each WinterK As CWinterK In Me.WinterKoefs
                Result = $"{Result} ЗУ {WinterK.Code}"
            Next
            Return Result
        End Get
    End Property
End Class
