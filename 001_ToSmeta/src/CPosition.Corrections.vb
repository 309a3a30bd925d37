' Builds, for one estimate position, the coefficient tails that are appended to spreadsheet
' formulas, and a few plain coefficient products. The OZP, TZR, EMM, ZPM and EMMN tails group the
' position's SmKoefs by Level. A lone coefficient on a level multiplies directly, while several on
' one level are combined additively as 1 plus their excesses over 1. The OZP, EMM, ZPM and EMMRes
' tails then multiply in the WinterKoefs values. Any tail longer than 50 characters is evaluated
' with DataTable.Compute and collapsed to a number. The NR and SP tails instead chain the VR part,
' the position's NKI or PKI attribute and the Smeta part.
Option Compare Text
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Partial Class CPosition

    ''' <summary>
    ''' Returns a text such as "*1.15*(1+(1.2-1)+(1.1-1))*1.05", meant to be appended after a base
    ''' value in a formula; empty when no coefficient applies.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrOZP As String
        Get
            Dim sResult As String = ""


            ' VB string comparison treats Nothing as "", so coefficients with Nothing or empty OZP
            ' are both skipped; groups come out in order of first appearance of each Level.
            For Each KK In From kf In SmKoefs Where kf.OZP <> "" Group By kf.Level Into Lvl = Group

                If KK.Lvl.Count = 1 Then
                    sResult = $"{sResult}*{KK.Lvl.First.OZP}"
                Else
                    ' For example, 1.2 and 1.1 on the same level give "*(1+(1.2-1)+(1.1-1))",
                    ' which evaluates to 1.3 rather than the product 1.32.
                    sResult = $"{sResult}*(1"
                    For Each kf In KK.Lvl
                        sResult = $"{sResult}+({kf.OZP}-1)"
                    Next
                    sResult = $"{sResult})"
                End If
            Next
            For Each ElWK In WinterKoefs
                If ElWK.WinterK <> "" Then
                    sResult = $"{sResult}*{ElWK.WinterK}"
                End If
            Next
            Try

                ' Short tails stay readable as an expression; longer ones are collapsed. Example:
                ' "*1.2*1.1" stays as is, but a 60-character tail becomes "*" followed by its
                ' computed value.
                If sResult.Length > 50 Then
                    Dim dt As New Data.DataTable
                    Dim oPercent As String

                    ' The leading sign is stripped so DataTable.Compute sees a bare arithmetic
                    ' expression, and commas become dots because its expression parser only
                    ' accepts dot decimals.
                    oPercent = dt.Compute(sResult.Substring(1).Replace(",", "."), Nothing)
                    Return sResult.Substring(0, 1) & oPercent
                End If
            Catch ex As Exception

            End Try


            ' If Compute throws (for example on a value it cannot parse), the exception is
            ' swallowed and the unevaluated tail is returned instead.
            Return sResult

        End Get
    End Property
    ''' <summary>
    ''' The leading ")" in the result closes a parenthesis that the surrounding formula is expected
    ''' to have opened before the base amount.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrNR As String
        Get
            Dim sResult As String = ""
            Dim Buff As String = ""
            ' In this mode only the position's own NKI is used, and the VR and Smeta parts are
            ' left out; with no NKI the result is empty.
            If OnlyPosNk Then
                If XObject.@NKI IsNot Nothing Then
                    sResult = $")*{XObject.@NKI}"
                Else
                    sResult = ""
                End If
            Else
                If VR IsNot Nothing Then
                    Buff = $"{Buff}{VR.SmetaRUCorrNR}"
                End If
                If XObject.@NKI IsNot Nothing Then
                    Buff = $"{Buff})*{XObject.@NKI}"
                End If
                ' Order is VR part, then the position's NKI, then the Smeta part, so the closing
                ' parentheses nest from the innermost level outward.
                sResult = $"{Buff}{Smeta.SmetaRUCorrNR}"
            End If

            Return sResult
        End Get
    End Property

    Public ReadOnly Property SmetaRUCorrSP As String
        Get
            Dim sResult As String = ""
            Dim Buff As String = ""
            If OnlyPosPk Then
                If XObject.@PKI IsNot Nothing Then
                    sResult = $")*{XObject.@PKI}"
                Else
                    sResult = ""
                End If
            Else
                If VR IsNot Nothing Then
                    ' Buff is still empty at this point, so assigning directly gives the same
                    ' result as the NR variant's concatenation.
                    Buff = $"{VR.SmetaRUCorrSP}"
                End If
                If XObject.@PKI IsNot Nothing Then
                    Buff = $"{Buff})*{XObject.@PKI}"
                End If
                sResult = $"{Buff}{Smeta.SmetaRUCorrSP}"

            End If
            Return sResult
        End Get
    End Property


    ''' <summary>
    ''' Same as SmetaRUCorrNR, but outside OnlyPosNk mode the position's NKI is not inserted and VR
    ''' contributes its Res variant.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrNRRes As String
        Get
            Dim sResult As String = ""
            Dim Buff As String = ""
            If OnlyPosNk Then
                If XObject.@NKI IsNot Nothing Then
                    sResult = $")*{XObject.@NKI}"
                Else
                    sResult = ""
                End If
            Else
                If VR IsNot Nothing Then
                    Buff = $"{Buff}{VR.SmetaRUCorrNRRes}"
                End If
                sResult = $"{Buff}{Smeta.SmetaRUCorrNR}"
            End If

            Return sResult
        End Get
    End Property

    ''' <summary>
    ''' Same as SmetaRUCorrSP, but outside OnlyPosPk mode the position's PKI is left out and VR
    ''' contributes its Res variant.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrSPRes As String
        Get
            Dim sResult As String = ""
            Dim Buff As String = ""
            If OnlyPosPk Then
                If XObject.@PKI IsNot Nothing Then
                    sResult = $")*{XObject.@PKI}"
                Else
                    sResult = ""
                End If
            Else
                If VR IsNot Nothing Then
                    Buff = $"{VR.SmetaRUCorrSPRes}"
                End If
                sResult = $"{Buff}{Smeta.SmetaRUCorrSP}"
            End If

            Return sResult
        End Get
    End Property
    ''' <summary>
    ''' Same grouping and collapsing as the OZP tail, but over TZR values and with no winter
    ''' coefficients.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrTZR As String
        Get
            Dim sResult As String = ""


            For Each KK In From kf In SmKoefs Where kf.TZR <> "" Group By kf.Level Into Lvl = Group

                If KK.Lvl.Count = 1 Then
                    sResult = $"{sResult}*{KK.Lvl.First.TZR}"
                Else
                    sResult = $"{sResult}*(1"
                    For Each kf In KK.Lvl
                        sResult = $"{sResult}+({kf.TZR}-1)"
                    Next
                    sResult = $"{sResult})"
                End If
            Next
            Try

                If sResult.Length > 50 Then

                    Dim dt As New Data.DataTable
                    Dim oPercent As String

                    oPercent = dt.Compute(sResult.Substring(1).Replace(",", "."), Nothing)
                    Return sResult.Substring(0, 1) & oPercent
                End If
            Catch ex As Exception

            End Try


            Return sResult
        End Get
    End Property
    ''' <summary>
    ''' Plain product of all non-empty TZR values, ignoring Level grouping; returns "1" when none
    ''' apply.
    ''' </summary>
    Public ReadOnly Property KTZR As String
        Get
            Dim sResult As Double = 1
            For Each K In SmKoefs
                If K.TZR <> "" Then
                    ' The ToString/CDbl round trip re-parses each intermediate product using the
                    ' current culture.
                    sResult = CDbl((sResult * CDbl(K.TZR)).ToString)
                End If
            Next

            Return sResult
        End Get
    End Property
    ''' <summary>
    ''' Product of OZP values times winter coefficients. An OZP equal to its own TZR (compared as
    ''' text) is skipped, so a coefficient shared by both counts only in KTZR.
    ''' </summary>
    Public ReadOnly Property KOZP As String
        Get
            Dim sResult As Double = 1
            Dim K As CK
            For Each K In SmKoefs
                If K.OZP <> "" And K.OZP <> K.TZR Then
                    sResult *= CDbl(K.OZP)
                End If
            Next
            For Each ELWK In WinterKoefs
                If ELWK.WinterK <> "" Then
                    ' Dots are turned into commas before CDbl, so winter values are parsed as if
                    ' the current culture uses a comma decimal separator.
                    sResult *= CDbl(ELWK.WinterK.Replace(".", ","))
                End If
            Next

            Return sResult
        End Get
    End Property

    ''' <summary>
    ''' Same construction as the OZP tail, applied to EMM values and then multiplied by the winter
    ''' coefficients.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrEMM As String
        Get

            Dim sResult As String = ""


            For Each KK In From kf In SmKoefs Where kf.EMM <> "" Group By kf.Level Into Lvl = Group

                If KK.Lvl.Count = 1 Then
                    sResult = $"{sResult}*{KK.Lvl.First.EMM}"
                Else
                    sResult = $"{sResult}*(1"
                    For Each kf In KK.Lvl
                        sResult = $"{sResult}+({kf.EMM}-1)"
                    Next
                    sResult = $"{sResult})"
                End If
            Next
            For Each ElWK In WinterKoefs
                If ElWK.WinterK <> "" Then
                    sResult = $"{sResult}*{ElWK.WinterK}"
                End If
            Next
            Try

                If sResult.Length > 50 Then
                    Dim dt As New Data.DataTable
                    Dim oPercent As String

                    oPercent = dt.Compute(sResult.Substring(1).Replace(",", "."), Nothing)
                    Return sResult.Substring(0, 1) & oPercent
                End If
            Catch ex As Exception

            End Try

            Return sResult

        End Get
    End Property

    ''' <summary>
    ''' Unlike SmetaRUCorrEMM, this starts a complete formula from the SmetaRUBEMM base, giving text
    ''' such as "=120*1.15*1.05".
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrEMMRes As String
        Get
            Dim sResult As String = ""
            ' When the base is "0", no "=" prefix is written and the result is only the "*" tail.
            If SmetaRUBEMM <> "0" Then
                sResult = $"={SmetaRUBEMM}"
            End If
            For Each KK In From kf In SmKoefs Where kf.EMM <> "" Group By kf.Level Into Lvl = Group

                If KK.Lvl.Count = 1 Then
                    sResult = $"{sResult}*{KK.Lvl.First.EMM}"
                Else
                    sResult = $"{sResult}*(1"
                    For Each kf In KK.Lvl
                        sResult = $"{sResult}+({kf.EMM}-1)"
                    Next
                    sResult = $"{sResult})"
                End If
            Next
            For Each ElWK In WinterKoefs
                If ElWK.WinterK <> "" Then
                    sResult = $"{sResult}*{ElWK.WinterK}"
                End If
            Next
            Try

                If sResult.Length > 50 Then
                    Dim dt As New Data.DataTable
                    Dim oPercent As String

                    ' Here Substring(1) removes "=" (or "*" when the base was "0"), so the base is
                    ' included in the evaluated product and the first character is restored
                    ' afterwards.
                    oPercent = dt.Compute(sResult.Substring(1).Replace(",", "."), Nothing)
                    Return sResult.Substring(0, 1) & oPercent
                End If
            Catch ex As Exception

            End Try


            Return sResult
        End Get
    End Property
    ''' <summary>
    ''' ZPM tail built like the OZP one, including the winter coefficients.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrZPM As String
        Get
            Dim sResult As String = ""


            For Each KK In From kf In SmKoefs Where kf.ZPM <> "" Group By kf.Level Into Lvl = Group

                If KK.Lvl.Count = 1 Then
                    sResult = $"{sResult}*{KK.Lvl.First.ZPM}"
                Else
                    sResult = $"{sResult}*(1"
                    For Each kf In KK.Lvl
                        sResult = $"{sResult}+({kf.ZPM}-1)"
                    Next
                    sResult = $"{sResult})"
                End If
            Next
            For Each ElWK In WinterKoefs
                If ElWK.WinterK <> "" Then
                    sResult = $"{sResult}*{ElWK.WinterK}"
                End If
            Next
            Try

                If sResult.Length > 50 Then
                    Dim dt As New Data.DataTable
                    Dim oPercent As String

                    oPercent = dt.Compute(sResult.Substring(1).Replace(",", "."), Nothing)
                    Return sResult.Substring(0, 1) & oPercent
                End If
            Catch ex As Exception

            End Try

            Return sResult
        End Get
    End Property


    ''' <summary>
    ''' EMMN tail with level grouping and collapsing, but without winter coefficients.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrEMMN As String
        Get

            Dim sResult As String = ""


            For Each KK In From kf In SmKoefs Where kf.EMMN <> "" Group By kf.Level Into Lvl = Group

                If KK.Lvl.Count = 1 Then
                    sResult = $"{sResult}*{KK.Lvl.First.EMMN}"
                Else
                    sResult = $"{sResult}*(1"
                    For Each kf In KK.Lvl
                        sResult = $"{sResult}+({kf.EMMN}-1)"
                    Next
                    sResult = $"{sResult})"
                End If
            Next
            Try

                If sResult.Length > 50 Then
                    Dim dt As New Data.DataTable
                    Dim oPercent As String

                    oPercent = dt.Compute(sResult.Substring(1).Replace(",", "."), Nothing)
                    Return sResult.Substring(0, 1) & oPercent
                End If
            Catch ex As Exception

            End Try
            Return sResult


        End Get
    End Property
    ''' <summary>
    ''' Plain product of all non-empty EMMN values; unlike KOZP it applies no TZR filter and no
    ''' winter coefficients.
    ''' </summary>
    Public ReadOnly Property KEMMN As String

        Get
            Dim Result As Double = 1
            For Each k In SmKoefs
                If k.EMMN <> "" Then
                    ' The text value is converted implicitly to Double under the current culture;
                    ' a non-numeric value throws here.
                    Result *= k.EMMN
                End If
            Next
            Return Result
        End Get

    End Property

End Class
