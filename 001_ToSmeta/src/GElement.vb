' Serves as the base for the converted elements: it holds the wrapped source XElement, reads
' values from it, evaluates arithmetic formulas and keeps one error log shared by every instance,
' which each new GSmeta clears.
' Subclasses declare their own AsGrandXML, which hides this one rather than overriding it, so a
' call through a GElement reference returns Nothing.
Option Compare Text

Public Class GElement
    Public XObject As XElement
    Protected Shared strLog As String


    Sub New(Obj As XElement)
        XObject = Obj
    End Sub

    Sub New()

    End Sub


    Public ReadOnly Property AsGrandXML As XElement
        Get
            Return GetTemplXML()
        End Get
    End Property

    Private Function GetTemplXML() As XElement
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks for an attribute first, then a child element. An empty value, a missing name or a
    ''' missing object falls back to DefVal because the resulting exception is swallowed. An
    ''' attribute that is present but empty returns DefVal without checking child elements.
    ''' </summary>
    Public Function GetValue(Name As String, Optional Obj As XElement = Nothing, Optional DefVal As String = "") As String
        Try
            If Obj Is Nothing Then Obj = XObject

            Dim str = CType(Obj.Attribute(Name), String)
            If str Is Nothing Then
                str = Obj.Elements(Name).Value
            End If
            If str.Length > 0 Then Return str

        Catch ex As Exception

        End Try

        Return DefVal
    End Function
    ''' <summary>
    ''' Handles +, -, / and * with precedence by splitting on the lowest-precedence operator first
    ''' and evaluating each part recursively. For example, "2-3*4" splits on "-" into 2 and 12,
    ''' giving -10. Anything it cannot parse gives "", and numbers go through CDbl and ToString, so
    ''' they follow the current culture.
    ''' </summary>
    Public Function Evaluate(Formula As String) As String
        Try
            Return CDbl(Formula).ToString
        Catch ex As Exception
        End Try

        Dim st As String = Formula.Replace(" ", "")

        ' Each pass replaces the innermost groups of digits and operators, so "(2+(1+1))*3"
        ' becomes "(2+2)*3" and then "4*3". Groups holding other characters never match, so after
        ' ten passes the formula is rejected with "".
        Dim safeCount As Integer = 10
        While Text.RegularExpressions.Regex.IsMatch(st, "\(")

            If safeCount = 0 Then Exit While

            Dim m As Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(st, "(?<=\(+)[0123456789.,*/+-]+(?=\)+)")

            For Each v In m
                st = st.Replace($"({v.ToString})", Evaluate(v.ToString))
            Next

            safeCount -= 1
        End While

        If Text.RegularExpressions.Regex.IsMatch(st, "\(") Then
            Return ""
        End If

        ' Unmatched closing brackets are simply dropped.
        st = st.Replace(")", "")
        Dim val As String() = System.Text.RegularExpressions.Regex.Split(st, "\+")


        If val.Count = 1 Then
            ' A minus right after *, / or - is the sign of a substituted negative bracket.
            val = System.Text.RegularExpressions.Regex.Split(st, "(?<![*/-])\-")

            If val.Count = 1 Then
                val = System.Text.RegularExpressions.Regex.Split(st, "\/")

                ' Products are split before quotients, so "6/3*2" is (6/3)*2 = 4.
                If val.Count = 1 OrElse st.Contains("*") Then
                    val = System.Text.RegularExpressions.Regex.Split(st, "\*")

                    If val.Count = 1 Then
                        Return ""
                    Else
                        Dim d As Double = 1
                        For Each v In val
                            Dim a = Evaluate(v)
                            ' Empty operands count as 1 in products and quotients and as 0 in sums
                            ' and differences, so "2**3" yields 6.
                            If a = "" Then a = "1"
                            d = d * CDbl(a)
                        Next
                        Return Math.Round(d, 7).ToString
                    End If
                Else
                    Dim d As Double = 1
                    For i = 0 To val.Length - 1
                        Dim a = Evaluate(val(i))
                        If a = "" Then a = "1"
                        If i = 0 Then
                            d = CDbl(a)
                        Else
                            ' Division chains go left to right: "12/2/3" gives 2.
                            d = d / CDbl(a)
                        End If
                    Next
                    Return Math.Round(d, 7).ToString
                End If

            Else
                Dim d As Double = 0
                For i = 0 To val.Length - 1
                    Dim a = Evaluate(val(i))
                    If a = "" Then a = "0"
                    If i = 0 Then
                        d = CDbl(a)
                    Else
                        d = d - CDbl(a)
                    End If
                Next
                Return Math.Round(d, 7).ToString
            End If

        Else

            Dim d As Double = 0
            For Each v In val

                Dim a = Evaluate(v)
                If a = "" Then a = "0"

                ' Sums are rounded to 8 decimals after each step; the other operators round only
                ' the final value, to 7.
                d = Math.Round(d + CDbl(a), 8)
            Next

            Return d.ToString
        End If
    End Function


    Public Property Log As String
        Get
            Return strLog
        End Get
        Set(value As String)
            ' Assigning appends the text on a new line instead of replacing it, so the log starts
            ' with a line break and the setter never clears it.
            strLog = $"{strLog}{vbNewLine}{value}"
        End Set
    End Property

End Class
