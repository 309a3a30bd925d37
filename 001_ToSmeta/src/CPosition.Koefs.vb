' Computes, for one estimate item, coefficient products and text multiplier formulas for wages,
' machine operation and materials. It draws on the item's SmKoefs list, the estimate's winter
' coefficients and price indexes, and the price formula in the item's XML. Numeric properties
' multiply the matching coefficient values. Formula properties chain one factor per coefficient
' Level, where coefficients sharing a Level add their excess over 1, and any formula longer than
' 50 characters is evaluated with DataTable.Compute. Every property recomputes from current state
' on each read, and Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Partial Friend Class CPosition
    ' Коэффициенты

    ''' <summary>
    ''' Multiplies each EMM that differs from its EMMN, then each winter coefficient for WinterCode;
    ''' with none of either it returns "1", the Double converted to text.
    ''' </summary>
    Public ReadOnly Property KEMM As String
        Get
            ' А) КЕмм - коэффициенты ЭМ
            Dim EmmK As Double = 1
            ' K.EMM is text converted with the current culture when multiplied; "And" evaluates
            ' both comparisons.
            For Each K As CK In SmKoefs
                If K.EMM <> "" And K.EMM <> K.EMMN Then EmmK *= K.EMM
            Next
            For Each WK As CWinterK In WinterKoefs
                ' Dots become commas before conversion, so "1.05" is read as a decimal where the
                ' culture uses a comma separator.
                If WK.WinterK <> "" Then EmmK *= WK.WinterK.Replace(".", ",")
            Next
            Return EmmK
        End Get
    End Property
    ''' <summary>
    ''' A level with one coefficient adds "*k", and a level with several adds their summed excess:
    ''' levels {1.2} and {1.15, 1.1} give "*1.2*(1+(1.15-1)+(1.1-1))", i.e. 1.2*1.25. No TZM values
    ''' give "".
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrTZM As String
        Get
            ' A3.3) Скорректированная зарплата = зарплата*кЗП.пз*КЗп.pm*кЗП(объемный).З
            Dim TZMstring As String = ""
            For Each gr In (From kf In SmKoefs
                            Where kf.TZM <> ""
                            Group kf By kf.Level Into Lvl = Group)
                If gr.Lvl.Count = 1 Then
                    TZMstring += $"*{gr.Lvl.First.TZM}"
                Else
                    TZMstring += "*(1"
                    For Each k In gr.Lvl
                        TZMstring += $"+({k.TZM}-1)"
                    Next
                    TZMstring += ")"
                End If
            Next
            Try
                ' Only strings over 50 characters are collapsed: the leading "*" is cut off,
                ' commas become dots for the expression parser, and "*" is put back before the
                ' result. If Compute throws, the unevaluated string is returned.
                If TZMstring.Length > 50 Then
                    Dim DataTable1 As New DataTable()
                    Dim tzm As String = DataTable1.Compute(TZMstring.Substring(1).Replace(",", "."), Nothing)
                    Return TZMstring.Substring(0, 1) & tzm
                End If
            Catch ex As Exception
            End Try
            Return TZMstring
        End Get
    End Property
    ''' <summary>
    ''' Plain product of every non-empty TZM, with no EMMN-style exclusion and no winter factor.
    ''' </summary>
    Public ReadOnly Property KTZM As String
        Get
            ' A3.7) КЗП.ПМ = С.отд ПМ*К32(3)*К34(3)*К19(3)*К20(3)*К23(пм)
            Dim TZMM As Double = 1
            For Each K As CK In SmKoefs
                If K.TZM <> "" Then TZMM *= K.TZM
            Next
            Return TZMM
        End Get
    End Property
    ''' <summary>
    ''' Same product as the first loop of KEMM, but without winter coefficients.
    ''' </summary>
    Public ReadOnly Property KZPM As String
        Get
            ' A3.6) КЗП.ПМ = С.отд ПМ*К32(3)*К34(3)*К19(3)*К20(3)*К23(пм)
            Dim PMk As Double = 1
            For Each K As CK In SmKoefs
                If K.EMM <> "" And K.EMM <> K.EMMN Then PMk *= K.EMM
            Next
            Return PMk
        End Get
    End Property
    ''' <summary>
    ''' Starts from the item's price formula with its leading number removed, keeping only the
    ''' multiplier tail, then appends level coefficients and winter factors as in SmetaRUCorrTZM.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrMAT As String
        Get
            ' A3.7) Скорректированная цена материалов = цена*(1+ТЗТ)*кМАт.пз*кМАт.пм
            Dim MATstring As String = ""
            Try
                Dim prc = From Elm In XObject.<PriceCurr>.<Fx>
                          Select Elm.Value
                ' PriceLevel is compared case-insensitively; any value other than "Curr" selects
                ' the base price formula.
                If PriceLevel <> "Curr" Then prc = From Elm In XObject.<PriceBase>.<Fx>
                                                   Select Elm.Value
                ' Single throws unless exactly one Fx exists; the catch then leaves MATstring as
                ' built so far, and the coefficient part is still appended.
                Dim prcf = prc.Single
                ' For "125.40*1.2" the match is "125.40", leaving "*1,2"; a formula with no
                ' leading number is kept whole behind "=".
                Dim pv As String = Regex.Match(prcf, "^\d+[.,]*\d*").Value
                If pv.Length = 0 Then
                    MATstring = "=" & prcf.Replace(".", ",")
                Else
                    MATstring = prcf.Substring(pv.Length).Replace(".", ",")
                End If
                ' In this case the tail must contain division by the index MT value; that division
                ' is removed, and without it the price part is dropped entirely.
                If SmetaRURABMAT = "3" And SmetaRUTAB.StartsWith("ТЦ") Then
                    If MATstring.Contains($"/{SmetaRUIndex.MT.Replace(".", ",")}") Then
                        MATstring = MATstring.Replace($"/{SmetaRUIndex.MT.Replace(".", ",")}", "")
                    Else
                        MATstring = ""
                    End If
                End If
                MATstring = MATstring.Replace("%", "/100")
                MATstring = Smeta.SmetaRUMatFormula(MATstring)
            Catch ex As Exception
            End Try
            Dim MATfc = From Kf In SmKoefs
                        Where Kf.MAT <> ""
                        Group Kf By Kf.Level Into Lvl = Group
            For Each gr In MATfc
                If gr.Lvl.Count = 1 Then

                    ' A formula coefficient is used only if it mentions МАТ or ПЗ; those tokens
                    ' are stripped so the rest joins the existing string, and the result goes back
                    ' through SmetaRUMatFormula.
                    If gr.Lvl.First.AsFormula Then
                        Dim mf As String = gr.Lvl.First.MAT
                        If mf.Contains("МАТ") Or mf.Contains("ПЗ") Then
                            mf = mf.Replace("-МАТ", "")
                            mf = mf.Replace("МАТ/", "/")
                            mf = mf.Replace("-ПЗ", "")
                            mf = mf.Replace("ПЗ/", "/")
                            MATstring = Smeta.SmetaRUMatFormula($"{MATstring}{mf}")
                        End If
                    Else
                        MATstring += $"*{gr.Lvl.First.MAT}"
                    End If
                Else
                    MATstring += "*(1"
                    For Each k In gr.Lvl
                        ' The test reads the group's first coefficient, so either every term is
                        ' added or none, which leaves "*(1)".
                        If Not gr.Lvl.First.AsFormula Then
                            MATstring += $"+({k.MAT}-1)"
                        End If
                    Next
                    MATstring += ")"
                End If
            Next
            ' Winter values are appended as stored, without the dot-to-comma step used in KEMM.
            For Each WK As CWinterK In WinterKoefs
                If WK.WinterK <> "" Then
                    MATstring += $"*{WK.WinterK}"
                End If
            Next
            Try
                If MATstring.Length > 50 Then
                    Dim DataTable1 As New DataTable()
                    Dim tzm As String = DataTable1.Compute(MATstring.Substring(1).Replace(",", "."), Nothing)
                    Return MATstring.Substring(0, 1) & tzm
                End If
            Catch ex As Exception
            End Try
            Return MATstring
        End Get
    End Property
    ''' <summary>
    ''' Same coefficient and winter handling as SmetaRUCorrMAT, but the price part is always taken
    ''' from PriceCurr and cut differently.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrMATRes As String
        Get
            ' A3.7) Скорректированная цена материалов = цена*(1+ТЗТ)*кМАт.пз*кМАт.пм
            Dim MATstring As String = ""
            Dim prc = From Elm In XObject.<PriceCurr>.<Fx>
                      Select Elm.Value
            Try
                ' No Fx gives Nothing, and Split then throws into the catch; more than one Fx also
                ' throws. Either way the price part stays empty.
                Dim pArr = prc.SingleOrDefault.Split("/"c)
                If pArr.Count = 2 Then
                    ' For "100/1.5*1.2" the second part is "1.5*1.2" and the kept tail is "*1.2";
                    ' without exactly one "/" or without "*", no price part is used.
                    If pArr(1).Contains("*") Then
                        Dim s As String = pArr(1)
                        MATstring = s.Substring(s.IndexOf("*")).Trim

                        MATstring = Smeta.SmetaRUMatFormula(MATstring)
                    End If
                End If
            Catch ex As Exception
            End Try
            Dim MATfc = From Kf In SmKoefs
                        Where Kf.MAT <> ""
                        Group Kf By Kf.Level Into Lvl = Group
            For Each gr In MATfc
                If gr.Lvl.Count = 1 Then

                    If gr.Lvl.First.AsFormula Then
                        Dim mf As String = gr.Lvl.First.MAT
                        If mf.Contains("МАТ") Or mf.Contains("ПЗ") Then
                            mf = mf.Replace("-МАТ", "")
                            mf = mf.Replace("МАТ/", "/")
                            mf = mf.Replace("-ПЗ", "")
                            mf = mf.Replace("ПЗ/", "/")
                            MATstring = Smeta.SmetaRUMatFormula($"{MATstring}{mf}")
                        End If
                    Else
                        MATstring += $"*{gr.Lvl.First.MAT}"
                    End If
                Else
                    MATstring += "*(1"
                    For Each k In gr.Lvl
                        If Not gr.Lvl.First.AsFormula Then
                            MATstring += $"+({k.MAT}-1)"
                        End If

                    Next
                    MATstring += ")"
                End If
            Next
            For Each WK As CWinterK In WinterKoefs
                If WK.WinterK <> "" Then
                    MATstring += $"*{WK.WinterK}"
                End If
            Next
            Try
                If MATstring.Length > 50 Then
                    Dim DataTable1 As New DataTable()
                    Dim tzm As String = DataTable1.Compute(MATstring.Substring(1).Replace(",", "."), Nothing)
                    Return MATstring.Substring(0, 1) & tzm
                End If
            Catch ex As Exception
            End Try
            Return MATstring
        End Get
    End Property
    ''' <summary>
    ''' Builds the MATN multiplier with the same level grouping as SmetaRUCorrTZM.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrMATN As String
        Get
            ' A3.7) Скорректированная цена материалов = цена*(1+ТЗТ)*кМАт.пз*кМАт.пм
            Dim MATNstring As String = ""

            For Each gr In (From kf In SmKoefs
                            Where kf.MATN <> ""
                            Group kf By kf.Level Into Lvl = Group)
                If gr.Lvl.Count = 1 Then
                    ' Single-coefficient levels append ")*k" rather than "*k", and that leading
                    ' character is what the collapse below keeps.
                    MATNstring += $")*{gr.Lvl.First.MATN}"

                Else
                    MATNstring += "*(1"
                    For Each k In gr.Lvl
                        MATNstring += $"+({k.MATN}-1)"
                    Next
                    MATNstring += ")"
                End If


            Next
            Try
                If MATNstring.Length > 50 Then
                    Dim DataTable1 As New DataTable()
                    Dim tzm As String = DataTable1.Compute(MATNstring.Substring(1).Replace(",", "."), Nothing)
                    Return MATNstring.Substring(0, 1) & tzm
                End If
            Catch ex As Exception
            End Try
            Return MATNstring
        End Get
    End Property
    ''' <summary>
    ''' Product of every non-empty MATN, text converted with the current culture.
    ''' </summary>
    Public ReadOnly Property KMATN As String
        Get
            ' A3.7) КМАТн.пм = С.отд ПМ*К19(3)*К20(3)*К23(пм)
            Dim prck As Double = 1
            For Each K As CK In SmKoefs
                If K.MATN <> "" Then prck *= K.MATN
            Next
            Return prck
        End Get
    End Property
    ''' <summary>
    ''' Sums TotalQuantity over eTZ resources and formats it with a dot decimal; no such resources
    ''' give "0".
    ''' </summary>
    Public ReadOnly Property SmetaRUBTZ As String
        Get
            ' расход ТЗТ
            Dim TZTsum As String = ""
            Try
                TZTsum = (From res In Resources
                          Where res.Type = CResource.TypeRes.eTZ
                          Select res.TotalQuantity).Sum.ToString.Replace(",", ".")
            Catch ex As Exception
                ' Integer 0 converts to "0".
                Return 0
            End Try
            Return TZTsum
        End Get
    End Property
    Public ReadOnly Property SmetaRUBTZM As String
        Get
            ' расход ТЗМ
            Dim TZTsum As String = ""
            Try
                TZTsum = (From res In Resources
                          Where res.Type = CResource.TypeRes.eTZM
                          Select res.TotalQuantity).Sum.ToString.Replace(",", ".")
            Catch ex As Exception
                Return 0
            End Try
            Return TZTsum
        End Get
    End Property
    ''' <summary>
    ''' Multiplies each MAT that differs from its MATN, then every winter coefficient, mirroring
    ''' KEMM.
    ''' </summary>
    Public ReadOnly Property KMAT As String
        Get
            ' A3.7) КМАТ.ПЗ = К9(4)*К19(4)*К22(пз)
            ' A3.10) КМАТ.ПМ = К9(4)*К19(4)*К22(пм)
            Dim PrK As Double = 1
            For Each K As CK In SmKoefs
                If K.MAT <> "" And K.MAT <> K.MATN Then PrK *= K.MAT
            Next
            For Each WK As CWinterK In WinterKoefs
                If WK.WinterK <> "" Then PrK *= WK.WinterK.Replace(".", ",")
            Next
            Return PrK
        End Get
    End Property
    ''' <summary>
    ''' Builds a new filtered list on each read, so the loops above query Smeta.WinterKoefs afresh
    ''' each time.
    ''' </summary>
    Public ReadOnly Property WinterKoefs As List(Of CWinterK)
        Get
            Return (From K In Smeta.WinterKoefs Where K.Code = WinterCode).ToList
        End Get
    End Property
    ''' <summary>
    ''' The first index whose Code matches IndexCode; with no match, a new CIndex with default
    ''' values.
    ''' </summary>
    Public ReadOnly Property SmetaRUIndex As CIndex
        Get
            Dim IndexTTMST = From K In Smeta.Indexes
                             Where K.Code = IndexCode
            If IndexTTMST.Count > 0 Then
                Return IndexTTMST.First
            Else
                Return New CIndex()
            End If
        End Get
    End Property
    ''' <summary>
    ''' At price level "2001" no index applies, so "1" is returned instead of SMR.
    ''' </summary>
    Public ReadOnly Property SmetaRUIndexDA As String
        Get
            If PriceLevel = "2001" Then
                Return "1"
            End If
            Return SmetaRUIndex.SMR
        End Get
    End Property
    ''' <summary>
    ''' Same rule as SmetaRUIndexDA, returning MT.
    ''' </summary>
    Public ReadOnly Property SmetaRUIndexDB As String
        Get
            If PriceLevel = "2001" Then
                Return "1"
            End If
            Return SmetaRUIndex.MT
        End Get
    End Property

End Class
