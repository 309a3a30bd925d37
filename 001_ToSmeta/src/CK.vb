' Reads one coefficient straight from the XElement given to the constructor. Each property looks
' up the attributes again on every call, and nothing is cached or written back. Type is worked out
' first, from the element name and caption, and the wage and machinery getters branch on it.
' Value_PZ is the shared fallback for the wage, machinery, labour and material values. The Options
' attribute holds flags and also decides whether TZR, EMMN, TZM and MATN return anything. Option
' Compare Text makes the = comparisons on the element name and the "No" flags case-insensitive.
Option Compare Text
Friend Class CK

    ReadOnly K As XElement
    ''' <summary>
    ''' Index passed by the caller, -1 when none is given; Id returns it converted to text.
    ''' </summary>
    ReadOnly Ind As Integer
    Public Sub New(ByVal KXML As XElement, Optional ByVal ID As Integer = -1)
        K = KXML
        Ind = ID
    End Sub
    ''' <summary>
    ''' The Options attribute must be present here, or the Contains call throws; the test is a
    ''' substring match, so the flag can sit anywhere in the text.
    ''' </summary>
    Public ReadOnly Property InPos As Boolean
        Get
            Return K.@Options.Contains("InPos")
        End Get
    End Property
    Public ReadOnly Property Base As Boolean
        Get
            Return K.@Options.Contains("Base")
        End Get
    End Property
    Public ReadOnly Property Curr As Boolean
        Get
            Return K.@Options.Contains("Curr")
        End Get
    End Property
    Public ReadOnly Property Id As String
        Get
            Return Ind
        End Get
    End Property

    Public ReadOnly Property Disabled As Boolean
        Get
            Return K.@Options.Contains("Disabled")

        End Get
    End Property
    ''' <summary>
    ''' Also true for caption-detected transport coefficients, because Type returns eTransport for
    ''' both cases.
    ''' </summary>
    Public ReadOnly Property IsRegK As Boolean
        Get
            If Me.Type = eKType.eTransport Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only with the Percent option: a MAT of "1,15" gives (1.15 - 1) * 100 = 15, rounded to two
    ''' places; otherwise 0 is returned as "0".
    ''' </summary>
    Public ReadOnly Property MATPercent As String
        Get
            If K.@Options.Contains("Percent") Then
                Return Math.Round((CDbl(Me.MAT) - 1) * 100, 2).ToString
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' A RegionalK element is always transport; other elements are classed by caption words only
    ''' when they carry Value_PZ, with the procurement word checked before the transport word.
    ''' </summary>
    Public ReadOnly Property Type As eKType
        Get
            If K.Name.ToString = "RegionalK" Then
                Return eKType.eTransport
            End If
            If K.@Value_PZ IsNot Nothing Then
                If Me.Caption.ToLower.Contains("заготов") Then Return eKType.eZagot
                If Me.Caption.ToLower.Contains("транспорт") Then Return eKType.eTransport
            End If

            Return eKType.eOther
        End Get
    End Property
    Public ReadOnly Property Caption As String
        Get
            Try
                ' RegionalK elements get a fixed caption regardless of any Caption attribute.
                If K.Name.ToString = "RegionalK" Then Return "Региональный к-т к заработной плате"
                If K.@Caption IsNot Nothing Then Return K.@Caption
            Catch ex As Exception

            End Try
            Return ""

        End Get
    End Property

    Public ReadOnly Property Level As String
        Get
            ' A missing Level defaults to 1, returned as the text "1".
            If K.@Level IsNot Nothing Then Return K.@Level Else Return 1
        End Get
    End Property
    Public ReadOnly Property Code As String
        Get
            If K.@Code IsNot Nothing Then Return K.@Code Else Return ""
        End Get
    End Property
    Public ReadOnly Property Formula As String
        Get
            If K.@Formula IsNot Nothing Then Return K.@Formula Else Return ""
        End Get
    End Property

    ''' <summary>
    ''' Transport coefficients read Value first; others try Value_OZ and then Value_PZ, with decimal
    ''' points turned into commas. Assignments are ignored, as in the other settable value
    ''' properties.
    ''' </summary>
    Public Property OZP As String
        Get
            If Type = eKType.eTransport AndAlso K.@Value IsNot Nothing Then
                Return K.@Value.Replace(".", ",")
            ElseIf K.@Value_OZ IsNot Nothing Then

                Return K.@Value_OZ.Replace(".", ",")
            ElseIf K.@Value_PZ IsNot Nothing Then
                Return K.@Value_PZ.Replace(".", ",")
            Else
                Return ""
            End If
        End Get
        Set
            Exit Property
        End Set
    End Property
    Public Property TZR As String
        Get
            ' Returns the OZP value only when Options contains OzpTz, otherwise an empty string.
            If (K.@Options IsNot Nothing) AndAlso (K.@Options.Contains("OzpTz")) Then
                Return OZP
            Else
                Return ""
            End If

        End Get


        Set
            Exit Property
        End Set
    End Property
    ''' <summary>
    ''' Machinery value: Value_EM, then Value_PZ, with points turned into commas.
    ''' </summary>
    Public Property EMM As String
        Get
            If K.@Value_EM IsNot Nothing Then
                Return K.@Value_EM.Replace(".", ",")
            ElseIf K.@Value_PZ IsNot Nothing Then
                Return K.@Value_PZ.Replace(".", ",")
            Else
                Return ""
            End If
        End Get
        Set
            Exit Property
        End Set
    End Property
    ''' <summary>
    ''' Exposes EMM only when Options contains EmQty.
    ''' </summary>
    Public Property EMMN As String
        Get
            If (K.@Options IsNot Nothing) AndAlso (K.@Options.Contains("EmQty")) Then
                Return EMM
            Else
                Return ""
            End If
        End Get
        Set
            Exit Property
        End Set
    End Property
    ''' <summary>
    ''' Exposes ZPM only when Options contains ZpmTz.
    ''' </summary>
    Public Property TZM As String
        Get
            If (K.@Options IsNot Nothing) AndAlso (K.@Options.Contains("ZpmTz")) Then
                Return ZPM
            Else
                Return ""
            End If
        End Get


        Set
            Exit Property
        End Set
    End Property
    Public Property ZPM As String
        Get

            If Type = eKType.eTransport AndAlso K.@Value IsNot Nothing Then
                Return K.@Value.Replace(".", ",")
            ElseIf (K.@Options IsNot Nothing) AndAlso ((K.@Options.Contains("EmAll")) And EMM <> "") Then
                If K.@Value_ZM IsNot Nothing Then
                    Return CDbl(K.@Value_ZM.Replace(".", ",")) * CDbl(EMM)
                Else
                    Return EMM
                End If
            ElseIf K.@Value_ZM IsNot Nothing Then
                Return K.@Value_ZM.Replace(".", ",")
            ElseIf K.@Value_PZ IsNot Nothing Then
                Return K.@Value_PZ.Replace(".", ",")
            Else
                Return ""
            End If


        End Get
        Set
            Exit Property
        End Set
    End Property
    Public ReadOnly Property MAT As String
        Get
            ' Formula is never Nothing, so only AsFormula decides whether the formula parts are
            ' read before the attributes.
            If AsFormula = True And Formula IsNot Nothing Then
                Dim vs() As String
                If Formula.Contains("МАТ=") Then
                    vs = Formula.Split(";"c)
                    ' For "МАТ=1.2;ЗП=1.1" this picks the first part containing "МАТ=" and drops
                    ' its first four characters, giving "1,2" after the comma replacement.
                    Return vs.Where(Function(ff) ff.Contains("МАТ=")).First.Substring(4).Replace(".", ",")

                ElseIf Formula.Contains("ПЗ=") Then
                    vs = Formula.Split(";"c)
                    Return vs.Where(Function(ff) ff.Contains("ПЗ=")).First.Substring(3).Replace(".", ",")

                End If

            End If

            If K.@Value_MT IsNot Nothing Then
                Return K.@Value_MT.Replace(".", ",")
            ElseIf K.@Value_PZ IsNot Nothing Then
                Return K.@Value_PZ.Replace(".", ",")
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Exposes MAT only when Options contains MatQty.
    ''' </summary>
    Public ReadOnly Property MATN As String
        Get
            If (K.@Options IsNot Nothing) AndAlso (K.@Options.Contains("MatQty")) Then
                Return MAT
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property AsFormula As Boolean
        Get
            Try
                ' A missing Kind attribute makes Contains throw, which is caught and read as not a
                ' formula.
                Return K.@Kind.Contains("Formula")
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public Property ForChapters As String()
        Get
            Try
                If K.@AllChapters = "No" Then
                    ' For a ChaptersLinks of "[1, 4]", the spaces are removed, the first and last
                    ' characters dropped, and the rest split on commas, giving {"1","4"}. A
                    ' missing link attribute throws and yields {""}, and any flag other than "No"
                    ' yields {"All"}.
                    Return (K.@ChaptersLinks.Replace(" ", "")).Substring(1, K.@ChaptersLinks.Replace(" ", "").Length - 2).Split(","c)
                End If
            Catch ex As Exception
                Return {""}
            End Try
            Return {"All"}
        End Get
        Set
        End Set
    End Property
    Public Property ForVRS As String()
        Get
            Try
                If K.@AllVidRabs = "No" Then
                    ' Same parsing as ForChapters, applied to VrsLinks under the AllVidRabs flag.
                    Return (K.@VrsLinks.Replace(" ", "")).Substring(1, K.@VrsLinks.Replace(" ", "").Length - 2).Split(","c)
                End If
            Catch ex As Exception
                Return {""}
            End Try
            Return {"All"}
        End Get
        Set
        End Set
    End Property
    Public Property ForVRSGroup As String()
        Get
            Try
                ' No all-types flag applies here: the group links are always parsed, and {""} is
                ' returned when the attribute is missing or too short.
                Return (K.@VrGroupsLinks.Replace(" ", "")).Substring(1, K.@VrGroupsLinks.Replace(" ", "").Length - 2).Split(","c)
            Catch ex As Exception
                Return {""}
            End Try
        End Get
        Set
        End Set
    End Property

    Friend Enum eKType
        eOther = 0
        eZagot = 1
        eTransport = 2
        ''' <summary>
        ''' Shares the value 2 with eTransport, so regional and transport coefficients compare
        ''' equal.
        ''' </summary>
        eRegionalK = 2

    End Enum
End Class
