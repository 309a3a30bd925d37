' Computes, for one estimate position held as an XML element, the strings the importing
' application stores as field values. These are resource-kind codes, quantities, base prices for
' wages, machinery and materials, and the formulas for current costs, overhead and profit. Values
' come from the element's attributes and from its Quantity, PriceBase and PriceCurr children, with
' decimal commas rewritten as dots. Many getters branch on estimate-wide Smeta settings (MtsnMode,
' NoRoundForOnePos, GCatFile, RegNumber) and on the VR object. Many also catch any exception and
' fall back to "0", 0 or Nothing, so a missing element or attribute yields a default instead of
' stopping the import.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Friend Class CPosition
    ''' <summary>
    ''' Yields a numeric kind code, returned as a string through implicit conversion, only for
    ''' positions without resources; positions with resources, and any exception, give 0.
    ''' </summary>
    Public ReadOnly Property SmetaRURABMAT As String
        Get
            Try
                If Resources.Count = 0 Then
                    ' In MtsnMode only VR.SmetaRuF and SmetaRUATYPE decide the code; the unit and
                    ' caption tests below are skipped.
                    If Smeta.MtsnMode Then
                        If VR.SmetaRuF = 400001 Then Return 2
                        If SmetaRUATYPE = 18 And VR.SmetaRuF = 0 Then Return 3
                        If VR.SmetaRuF = 746 Then Return 3

                        Return 0
                    End If

                    ' Outside MtsnMode the tests run in order and the first match wins, so a
                    ' position in machine-hour units with a ТЦ table gets 2, not 3. Regex.IsMatch
                    ' here stays case-sensitive; Option Compare Text does not affect it.
                    If Regex.IsMatch(Units, "маш.*ч") Then Return 2
                    If SmetaRUTAB.StartsWith("ТЦ") Then Return 3
                    If VR2001 = "10173" Or VR2001 = "10939" Or VR2001 = "11395" Then Return 0
                    If Regex.IsMatch(Units, "чел.*ч") Then Return 1
                    ' Lower-casing the caption makes these substring tests ignore case; Or
                    ' evaluates every operand rather than stopping at the first true one.
                    If Caption.ToLower.Contains("погрузочные работы") Or Caption.ToLower.Contains("перевозка грузов") _
                        Or Caption.ToLower.Contains("погрузка") Or Caption.ToLower.Contains("разгрузка") Then Return 0

                    Select Case VR.SmetaRuTR
                        Case 10, 17, 18, 19, 20
                            Return 0
                    End Select


                    If Regex.IsMatch(Code, "^ТСЭМ-|^ФСЭМ-") Then Return 2
                    ' This is a string comparison, so only a wage written exactly as "0" falls
                    ' through to 3; a value such as "0.00" returns 0.
                    If SmetaRUBOZP <> "0" Then Return 0

                    Return 3
                End If
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Joins Code with DBComment and then Comment, each preceded by a space when present; for
    ''' example, Code "A1" with only Comment "x" gives "A1 x".
    ''' </summary>
    Public ReadOnly Property SmetaRUAltTAB As String
        Get
            Dim result = Code
            If XObject.@DBComment IsNot Nothing Then
                result = String.Format("{0} {1}", result, XObject.@DBComment, "")
            End If
            If XObject.@Comment IsNot Nothing Then
                result = String.Format("{0} {1}", result, XObject.@Comment, "")
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' In MtsnMode the current cost is a base field times an index field. NoRoundForOnePos leaves
    ''' the field unrounded; otherwise ОКР(...;2) rounds it to two places. The wage, transport and
    ''' material formulas below follow the same scheme.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaIEMM As String
        Get
            If Smeta.MtsnMode Then Return "Bc*Pc"
            If Smeta.NoRoundForOnePos Then Return "Ec"
            Return "ОКР(Ec;2)"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaIOZP As String
        Get
            If Smeta.MtsnMode Then Return "Ee*Pc"
            If Smeta.NoRoundForOnePos Then Return "Ee"
            Return "ОКР(Ee;2)"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaITZR As String
        Get
            If Smeta.MtsnMode Then Return "Eg*Pc"
            Return "Eg"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaIZM As String
        Get
            If Smeta.MtsnMode Then Return "Ed*Pc"
            If Smeta.NoRoundForOnePos Then Return "Ed"
            Return "ОКР(Ed;2)"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaIMAT As String
        Get
            If Smeta.MtsnMode Then Return "Eb*Pd"
            If Smeta.NoRoundForOnePos Then Return "Eb"
            Return "ОКР(Eb;2)"
        End Get
    End Property

    ''' <summary>
    ''' Catalogs starting with "ВР Методика 2020", or any estimate with a RegNumber, use the bare
    ''' rate; otherwise the rate is multiplied by factors chosen through если(condition;then;else)
    ''' on the estimate's variables. MtsnMode gives an empty formula.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaENRP As String
        Get
            If Smeta.MtsnMode Then Return ""
            If Smeta.GCatFile.StartsWith("ВР Методика 2020") Or Smeta.RegNumber IsNot Nothing Then
                Return "Pa"
            End If
            Return "Pa*если(T68104560;T25861102;1)*если(T30135490;T68104598;1)*если(T30135489;T68104600;1)*если(T30135482;T68104602;1)"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaESPP As String
        Get
            If Smeta.MtsnMode Then Return ""
            If Smeta.GCatFile.StartsWith("ВР Методика 2020") Or Smeta.RegNumber IsNot Nothing Then
                Return "Pb"
            End If
            Return "Pb*если(T68104559;1;T25861101)*если(T30135482;T68104618;1)"
        End Get
    End Property
    ''' <summary>
    ''' Overhead is Re*Pa/100 in MtsnMode or when the overhead mask is "ОЗ", so a base of 1000 with
    ''' Pa=12 gives 120. Otherwise it is charged on Re+Rd with rate Rn. An exception in either test
    ''' falls through to the Re+Rd form.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaINR As String
        Get
            Try
                If Smeta.MtsnMode Then Return "Re*Pa/100"
                If VR.NaclMask = "ОЗ" Then Return "Re*Pa/100"
            Catch ex As Exception

            End Try
            Return "(Re+Rd)*Rn/100"
        End Get
    End Property
    ''' <summary>
    ''' Mirrors the overhead formula for profit, using Pb or Ro and VR.PlanMask.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaISP As String
        Get
            Try
                If Smeta.MtsnMode Then Return "Re*Pb/100"
                If VR.PlanMask = "ОЗ" Then Return "Re*Pb/100"
            Catch ex As Exception

            End Try
            Return "(Re+Rd)*Ro/100"
        End Get
    End Property
    ''' <summary>
    ''' The rounding precision comes from the estimate variable T68113055 rather than a fixed 2.
    ''' Outside the 2020 method, the My=0 branch adds further multipliers.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaINRP As String
        Get
            If Smeta.MtsnMode Then Return ""
            If Smeta.GCatFile.StartsWith("ВР Методика 2020") Or Smeta.RegNumber IsNot Nothing Then
                Return "ОКР(Ej;T68113055)"
            End If
            Return "ОКР(Ej*если(My=0;если(T30135482;1;T32560040)*T68104580*если(T71292622;1;T71292623);1);T68113055)"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaISPP As String
        Get
            If Smeta.MtsnMode Then Return ""
            If Smeta.GCatFile.StartsWith("ВР Методика 2020") Or Smeta.RegNumber IsNot Nothing Then
                Return "ОКР(Ek;T68113055)"
            End If
            Return "ОКР(Ek*если(My=0;T41512447*если(T71292622;1;T71292626);1);T68113055)"
        End Get
    End Property
    ''' <summary>
    ''' Rd joins the sum only when the index applies to machinery separately; each read in that case
    ''' also writes a message to Smeta.Log.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaIPZ As String
        Get
            If SmetaRUIndex.SeparEM Then
                Smeta.Log = String.Format("В позиции {0} используется индекс к ""чистой"" эксплуатации машин.", SmetaRuNumber)
                Return "Rb+Rc+Re+Rd"
            Else
                Return "Rb+Rc+Re"
            End If
        End Get
    End Property
    ''' <summary>
    ''' MtsnMode keeps the machinery base as Bc alone; otherwise the returned formula is Bc-Bd+Ed.
    ''' </summary>
    Public ReadOnly Property SmetaRUFormulaBEMM As String
        Get
            Dim result = "Bc"
            If Smeta.MtsnMode Then Return result
            If SmetaRUIndex.SeparEM Then
                result = String.Format("{0}-Ed", result)
            End If

            Return "Bc-Bd+Ed"


        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaBOZP As String
        Get
            Return "Be"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaBZM As String
        Get
            Return "Bd"
        End Get
    End Property
    Public ReadOnly Property SmetaRUFormulaBMAT As String
        Get
            Return "Bb"
        End Get
    End Property
    ''' <summary>
    ''' Type 18 positions return Nothing here; their rate is produced by SmetaRUNORMARASH.
    ''' </summary>
    Public ReadOnly Property SmetaRUQuantity As String
        Get
            Try
                If SmetaRUATYPE = 18 Then Return Nothing

                Dim result = XObject.@Quantity.Replace(",", ".")
                result = Smeta.SmetaRUVFormula(result)
                Dim smetaFormula = Smeta.ToFormula(result)
                ' oldValue is evaluated before the % and "-(" rewrites, so it reflects the
                ' converted source formula.
                Dim oldValue = Evaluate(smetaFormula)

                result = result.Replace("%", "/100")
                result = result.Replace("-(", "-1*(")

                ' The importing application accepts at most 255 characters of formula, so longer
                ' ones are replaced by the stored Result.
                If result.Length > 255 Then
                    Smeta.Log = String.Format("В позиции {0} длина формулы привышает допустимый для Smeta.RU размер(255 символов). Вместо формулы будет использован только результат", SmetaRuViewNumber)
                    Return XObject.Elements("Quantity").@Result.Replace(",", ".")
                End If

                Dim quantityValue = Me.QuantityResult
                ' When a Result exists, it replaces a formula containing MSDRI or equal to "0". It
                ' is also returned whenever it differs from the evaluated formula: "2*3"
                ' evaluating to 6 with Result "6" keeps the formula, but Result "6.5" returns
                ' "6.5".
                If quantityValue IsNot Nothing Then
                    If result.Contains("MSDRI") Or result = "0" Then
                        result = quantityValue
                    End If
                    If oldValue.Replace(",", ".") <> quantityValue Then Return quantityValue
                End If

                Return result.Replace("%", "/100")
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property
    ''' <summary>
    ''' The attribute axis on the Quantity collection reads the first element's Result. A missing
    ''' one makes Replace throw, and the caught exception yields Nothing.
    ''' </summary>
    Public ReadOnly Property QuantityResult As String
        Get
            Try
                Return XObject.Elements("Quantity").@Result.Replace(",", ".")
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Rate per unit for type 18 positions, taken from the formula inside the source's ОКР(...; n)
    ''' wrapper.
    ''' </summary>
    Public ReadOnly Property SmetaRUNORMARASH As String
        Get
            Try
                If SmetaRUATYPE = 18 Then
                    Dim result = XObject.@Quantity.Replace(",", ".")
                    result = Regex.Match(result, "(?<=^ОКР\().+(?=; \d\))").Value
                    result = Smeta.SmetaRUVFormula(result)

                    ' Looks for a factor joined by * that contains capital letters, or a {...}
                    ' block. If the converted formula is 5*M1, "*M1" is removed and 5 is returned.
                    Dim months = Regex.Match(result, "(\*\d*([A-Z]|[А-Я])+\d*(?=[/,\\,),(,+,-,*]))|((?<=[/,\\,),(,+,-,*])\d*([A-Z]|[А-Я])+\d*\*)|(^\d*([A-Z]|[А-Я])+\d*\*)|(\*\d*([A-Z]|[А-Я])+\d*$)|\{.*\}\*").Value
                    If months <> "" Then
                        Return Evaluate(result.Replace(months, "").Replace(",", ".")).Replace(",", ".")
                    Else
                        ' Without such a factor, the first Quantity Result is divided by the inner
                        ' formula of the first sibling Position with the same Code, using implicit
                        ' string-to-number conversion.
                        Dim temp = XObject.Elements("Quantity").Select(Function(Q) Q.@Result.Replace(",", ".")).First
                        Dim months2 = Regex.Match(XObject.Parent.Elements("Position").Where(Function(PP) PP.@Code = Code).Select(Function(Q) Q.@Quantity).First, "(?<=^ОКР\().+(?=; \d\))").Value
                        Return CStr(temp / months2).Replace(",", ".")
                    End If
                End If
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Type 17 positions report 0; other positions report the first Quantity Result, or 0 when it
    ''' is absent.
    ''' </summary>
    Public ReadOnly Property SmetaRUQuantityResult As String
        Get
            If SmetaRUATYPE = 17 Then Return 0
            Dim quantities = XObject.Elements("Quantity").Select(Function(Q) Q)
            If quantities.@Result IsNot Nothing Then
                Return quantities.@Result.Replace(",", ".")
            End If
            Return 0

        End Get
    End Property
    ''' <summary>
    ''' Base-level positions whose base machinery, material and wage values all equal 0 report their
    ''' PriceBase PZ. Current-level positions and failures report 0.
    ''' </summary>
    Public ReadOnly Property SmetaRUBPZ As String
        Get
            Try
                If PriceLevel = "Curr" Then Return 0
                If SmetaRUBEMM = 0 And SmetaRUBMAT = 0 And SmetaRUBOZP = 0 Then
                    Return XObject.Elements("PriceBase").FirstOrDefault.@PZ.Replace(",", ".")
                End If

            Catch ex As Exception

            End Try

            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUBPZRes As String
        Get
            Try
                ' Only SmetaRUF values from 700001 to 700014 take the current material price; a
                ' non-numeric SmetaRUF throws in CInt and gives 0.
                If CInt(SmetaRUF) > 700000 And CInt(SmetaRUF) < 700015 Then
                    Return XObject.Elements("PriceCurr").FirstOrDefault.@MT.Replace(",", ".")
                End If
            Catch ex As Exception

            End Try

            Return 0
        End Get
    End Property
    Public ReadOnly Property SmetaRUTYPE_TRUD As String
        Get
            If RetOwnMat Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' A missing Options attribute throws on Contains and yields False. String.Contains is
    ''' case-sensitive despite Option Compare Text.
    ''' </summary>
    Friend ReadOnly Property RetOwnMat As Boolean
        Get
            Try
                Return XObject.@Options.Contains("RetOwnMat")
            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property
    ''' <summary>
    ''' PriceLevel "Curr" (any case, under Option Compare Text) reads PriceCurr, otherwise
    ''' PriceBase; a missing element or attribute gives 0.
    ''' </summary>
    Public ReadOnly Property SmetaRUBOZP As String
        Get
            Try
                If PriceLevel = "Curr" Then
                    Return XObject.Elements("PriceCurr").FirstOrDefault.@OZ.Replace(",", ".")
                End If
                Return XObject.Elements("PriceBase").FirstOrDefault.@OZ.Replace(",", ".")
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sums Quantity times current wage over labour resources (eTZ). AuxMat is multiplied in and
    ''' divided out again, so each term is divided by 100; quantity 2 at wage 150 adds 3. Dots are
    ''' turned back into commas before the implicit conversion to Double.
    ''' </summary>
    Public ReadOnly Property SmetaRUResBB As String
        Get
            Dim sum As Double = 0
            Try
                For Each resource In Resources.Where(Function(F) F.Type = CResource.TypeRes.eTZ).Select(Function(F) F)
                    sum += resource.Quantity * resource.SmetaRUCurOZP.Replace(".", ",") * AuxMat / 100 / AuxMat
                Next

                Return CStr(sum).Replace(",", ".")
            Catch ex As Exception

            End Try

            Return "0"
        End Get
    End Property
    Public ReadOnly Property SmetaRUBEMM As String
        Get
            Try
                If PriceLevel = "Curr" Then
                    Return XObject.Elements("PriceCurr").FirstOrDefault.@EM.Replace(",", ".")
                End If
                Return XObject.Elements("PriceBase").FirstOrDefault.@EM.Replace(",", ".")
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returned material has a value only for positions that carry RetOwnMat and are Inactive; its
    ''' price level follows PriceLevel.
    ''' </summary>
    Public ReadOnly Property SmetaRUBVozvratM As String
        Get
            If RetOwnMat And Inactive Then
                If PriceLevel = "Curr" Then
                    Return SmetaRUBMATCurr
                End If
                Return SmetaRUBMAT
            End If
            Return "0"
        End Get
    End Property
    ''' <summary>
    ''' At current level the base material price is the current price divided by the MT index and
    ''' rounded to two places, so 500 at index 5 gives 100.
    ''' </summary>
    Public ReadOnly Property SmetaRUBMAT As String
        Get
            Dim result As String = "0"
            Try
                If PriceLevel = "Curr" Then
                    Return Math.Round(CDbl(SmetaRUBMATCurr.Replace(".", ",")) / CDbl(SmetaRUIndex.MT.Replace(".", ",")), 2).ToString.Replace(",", ".")
                Else
                    ' ТЦ positions of kind 3 take PriceBase MT directly, unless a material
                    ' correction is set; then they are derived as at current level.
                    If SmetaRURABMAT = "3" And SmetaRUTAB.StartsWith("ТЦ") Then
                        If SmetaRUCorrMAT = "" Then
                            Return XObject.Elements("PriceBase").FirstOrDefault.@MT.Replace(",", ".")
                        Else
                            Return Math.Round(CDbl(SmetaRUBMATCurr.Replace(".", ",")) / CDbl(SmetaRUIndex.MT.Replace(".", ",")), 2).ToString.Replace(",", ".")
                        End If
                    End If
                    result = XObject.Elements("PriceBase").FirstOrDefault.@MT
                    If result Is Nothing And SmetaRUTR = 8 Then
                        result = XObject.Elements("PriceBase").FirstOrDefault.@PZ.Replace(",", ".")
                    End If
                    ' The final value is the leading number of the single Fx sum under PriceBase,
                    ' so "123,45*1.2" gives "123.45". If there is no Fx or more than one, Single
                    ' throws and the MT or PZ value assigned above is kept.
                    result = Regex.Match(XObject.Elements("PriceBase").Elements("Fx").Select(Function(F) F.@sum).Single, "^\d+[.,]*\d*").Value
                End If

            Catch ex As Exception

            End Try
            ' Nothing or an empty match becomes "0", so the importing application always receives
            ' a number.
            If result Is Nothing Then
                result = "0"
            End If
            If result.Length = 0 Then
                result = "0"
            End If

            Return result.Replace(",", ".")
        End Get
    End Property
End Class
