' Reads one estimate position from its XML element. The index properties each return a price index
' factor as text: "1" in some price-level cases, and otherwise a field of SmetaRUIndex. Resources
' and Transportation wrap child elements of XObject into CResource and CTransportation objects,
' passing this position to each one. Evaluate turns an arithmetic formula held as text into a
' number held as text, calling itself on every sub-expression. Option Compare Text makes the
' string comparisons here, such as the PriceLevel checks, ignore case.
Option Compare Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Partial Class CPosition


#Region "Local"
    ''' <summary>
    ''' Returns the formula's value as text, or "" when it cannot be resolved. The recursive calls
    ''' below treat "" as a neutral value: 0 in sums and differences, 1 in products and quotients.
    ''' </summary>
    Private Function Evaluate(ByVal Formula As String) As String
        Try
            ' A plain number returns at once, with dots turned into commas before CDbl. A formula
            ' such as "2*3" makes CDbl throw, which sends it to the parser in the Catch block.
            Return CDbl(Formula.Replace(".", ",")).ToString
        Catch ex As Exception
            Dim f As String = Formula.Replace(" ", "")
            ' Bracket resolution is capped at ten passes. Nesting deeper than that, or a bracket
            ' holding anything but digits, separators and operators, leaves a "(" behind, and the
            ' result is then "".
            Dim ECount As Integer = 10
            Do While Regex.IsMatch(f, "\(") AndAlso ECount > 0
                ' Each match is the text inside an innermost bracket pair, and its evaluated value
                ' replaces "(text)". For example, "(1+2)*4" becomes "3*4" in the first pass.
                For Each o In Regex.Matches(f, "(?<=\(+)[0123456789.,*/+-]+(?=\)+)")
                    f = f.Replace(String.Format("({0})", o.ToString), Evaluate(
                                  o.ToString))
                Next
                ECount -= 1
            Loop
            If Regex.IsMatch(f, "\(") Then
                Return ""
            End If
            ' Closing brackets left without a partner are dropped here.
            f = f.Replace(")", "")
            ' Splitting tries +, then -, then *, then /, so the operator found first binds
            ' loosest. "2*3+4" splits at + into "2*3" and "4", giving 6 + 4 = 10. "8/2*2" splits
            ' at * into "8/2" and "2", giving 4 * 2 = 8. A minus right after *, / or - is the
            ' sign of a substituted negative bracket, so "2*-2" is not split at it.
            Dim a() = Regex.Split(f, "\+")
            If a.Count() = 1 Then
                a = Regex.Split(f, "(?<![*/-])\-")
                If a.Count() = 1 Then
                    a = Regex.Split(f, "\/")
                    If a.Count() = 1 OrElse f.Contains("*") Then
                        a = Regex.Split(f, "\*")
                        ' Text that is not a number and holds no operator, such as a bare name,
                        ' yields "".
                        If a.Count() = 1 Then
                            Return ""
                        Else
                            ' Product of all factors, where an unresolvable factor counts as 1.
                            Dim val As Double = 1
                            Dim div As String
                            For Each n In a
                                div = Evaluate(n)
                                If div = "" Then div = "1"
                                val *= CDbl(div)
                            Next
                            Return val.ToString
                        End If
                    Else
                        ' The first part is the dividend and each later part divides it in turn,
                        ' so "12/3/2" gives 2.
                        Dim val As Double = 1
                        Dim div As String
                        For i As Integer = 0 To a.Length - 1
                            div = Evaluate(a(i))
                            If div = "" Then div = "1"
                            If i = 0 Then
                                val = CDbl(div)
                            Else
                                val /= CDbl(div)
                            End If
                        Next
                        Return val.ToString
                    End If
                Else
                    ' The first part minus each later part, left to right, so "10-3-2" gives 5. A
                    ' leading minus leaves an empty first part that counts as 0, so "-3-2" gives
                    ' -5.
                    Dim val As Double = 0
                    Dim div As String
                    For i As Integer = 0 To a.Length - 1
                        div = Evaluate(a(i))
                        If div = "" Then div = "0"
                        If i = 0 Then
                            val = CDbl(div)
                        Else
                            val -= CDbl(div)
                        End If
                    Next
                    Return val.ToString
                End If
            Else
                ' Sums the parts, rounding to 8 decimals after each addition, so 0.1+0.2 comes out
                ' as 0.3.
                Dim val As Double = 0
                For Each n In a
                    Dim s As String = Evaluate(n)
                    If s = "" Then s = "0"
                    val = Math.Round((val + CDbl(s)), 8)
                Next
                Return val.ToString
            End If
        End Try
    End Function
#End Region

#Region "ToSmeta"

    ''' <summary>
    ''' CDbl(SmetaRURABMAT) = 0 together with PriceLevel "Curr" forces "1", and so does PriceLevel
    ''' "2001". Otherwise the EM field is used. The other D-prefixed factors that check
    ''' SmetaRURABMAT follow the same pattern with their own field.
    ''' </summary>
    ReadOnly Property SmetaRUIndexDC As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            ElseIf PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.EM
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexDD As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            ElseIf PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.ZM
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexDE As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            ElseIf PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.OZ
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the factors above, this one ignores SmetaRURABMAT and becomes "1" only for price
    ''' level "2001".
    ''' </summary>
    ReadOnly Property SmetaRUIndexDJ As String
        Get
            If PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.MT
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexDK As String
        Get
            If PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.MT
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexDL As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            ElseIf PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.OZ
            End If

        End Get
    End Property

    ReadOnly Property SmetaRUIndexDM As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            ElseIf PriceLevel = "2001" Then
                Return "1"
            Else
                Return SmetaRUIndex.EM
            End If
        End Get
    End Property

    ''' <summary>
    ''' The M-prefixed factors never check for "2001". This one gives "1" only when SmetaRURABMAT is
    ''' zero at price level "Curr", and otherwise the SMR field.
    ''' </summary>
    ReadOnly Property SmetaRUIndexMA As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            Else
                Return SmetaRUIndex.SMR
            End If
        End Get
    End Property

    ''' <summary>
    ''' Always the MT field, whatever the price level.
    ''' </summary>
    ReadOnly Property SmetaRUIndexMB As String
        Get
            Return SmetaRUIndex.MT
        End Get
    End Property

    ReadOnly Property SmetaRUIndexMC As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            Else
                Return SmetaRUIndex.EM
            End If

        End Get
    End Property

    ReadOnly Property SmetaRUIndexMD As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            Else
                Return SmetaRUIndex.ZM
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexME As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            Else
                Return SmetaRUIndex.OZ
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexMJ As String
        Get
            Return SmetaRUIndex.MT
        End Get
    End Property

    ReadOnly Property SmetaRUIndexMK As String
        Get
            Return SmetaRUIndex.MT
        End Get
    End Property

    ReadOnly Property SmetaRUIndexML As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            Else
                Return SmetaRUIndex.OZ
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexMM As String
        Get
            If CDbl(SmetaRURABMAT) = 0 And PriceLevel = "Curr" Then
                Return "1"
            Else
                Return SmetaRUIndex.EM
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndexM_PR As String
        Get
            Return SmetaRUIndex.MT
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Each read builds a fresh list from the Tzr, Tzm, Mch and Mat children of Resources, in that
    ''' order, so editing the returned list leaves the XML untouched. An absent Resources element
    ''' gives an empty list.
    ''' </summary>
    Public Property Resources As List(Of CResource)
        Get
            Dim list As New List(Of CResource)
            Dim query = From Res In XObject.<Resources>.<Tzr> Select Res
            For Each item In query
                list.Add(New CResource(item, Me))
            Next
            query = From Res In XObject.<Resources>.<Tzm> Select Res
            For Each item In query
                list.Add(New CResource(item, Me))
            Next
            query = From Res In XObject.<Resources>.<Mch> Select Res
            For Each item In query
                list.Add(New CResource(item, Me))
            Next
            query = From Res In XObject.<Resources>.<Mat> Select Res
            For Each item In query
                list.Add(New CResource(item, Me))
            Next
            Return list
        End Get
        Set(value As List(Of CResource))
        End Set
    End Property

    Public ReadOnly Property Transportation As List(Of CTransportation)
        Get
            Dim list As New List(Of CTransportation)
            ' Any exception while reading or wrapping items is swallowed, and the items gathered
            ' before it are returned, possibly none.
            Try
                Dim query = From Res In XObject.<Transportation>.<Item> Select Res
                For Each item In query
                    list.Add(New CTransportation(item, Me))
                Next
            Catch ex As Exception
            End Try
            Return list
        End Get
    End Property

    Public Enum TypePosition As Integer
        ePosition = 17
        eComment = 19
    End Enum

End Class
