' Wraps one work-type XML element and turns its attributes into the overhead and profit values,
' masks, correction multipliers and estimate-program codes a converter needs, while CWinterK wraps
' a winter price-rise element in the same way. Most getters read XVR attributes directly, but
' several defer to shared settings on Smeta, which can replace per-type rates with common ones or
' switch correction multipliers on and off. The program codes come from one of two sources: in
' Smeta.MtsnMode they come from the TR, VR and TABF fields that setting CurTAB fills through
' FByTAB, and otherwise from the shared VRto list matched by ID. Option Compare Text makes every =
' and <> string test here case-insensitive.
Option Compare Text
Partial Friend Class CVR

    ''' <summary>
    ''' One mapping row from a work-type ID (IdGD) to section code IdSR and codes TR and VR; the
    ''' getters below use the first row whose IdGD matches.
    ''' </summary>
    Private Class VRtoSR
        Public Caption, IdGD As String
        Private VNR, VSP As String
        Public IdSR, TR, VR As String
        Public Sub New(ByVal NewCaption As String, ByVal NewIdGD As String, ByVal NewNR As String, ByVal NewSP As String, ByVal NewIdSR As String, ByVal NewTR As String, ByVal NewVR As String)
            Caption = NewCaption
            IdGD = NewIdGD
            VNR = NewNR
            VSP = NewSP
            IdSR = NewIdSR
            TR = NewTR
            VR = NewVR
        End Sub
        ''' <summary>
        ''' Returns the stored string, or the Integer 0 when it is empty, so callers get an Object
        ''' of either type; SP follows the same rule.
        ''' </summary>
        Public ReadOnly Property NR As Object
            Get
                If VNR <> "" Then
                    Return VNR
                Else
                    Return 0
                End If
            End Get
        End Property
        Public ReadOnly Property SP As Object
            Get
                If VSP <> "" Then
                    Return VSP
                Else
                    Return 0
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Maps TAB to a section code and, as side effects, sets TR and VR. Fixed prefixes give fixed
    ''' codes, while a TAB such as "3.1-2-5" is matched against F elements from GetF by their
    ''' captions. Any exception, including one from a TAB that is Nothing or shorter than three
    ''' characters, is swallowed, and the function returns i, which is 0 unless a caption candidate
    ''' was found.
    ''' </summary>
    Private Function FByTAB() As String
        Dim i As Integer = 0
        ' These defaults stay in place when no branch overrides them; the integers are stored as
        ' strings through implicit conversion.
        TR = 1
        VR = 30
        Try
            ' "1.2" must be tested before the wider "1." prefix, or it would get 1617. A
            ' two-character TAB such as "2." throws here and ends with 0.
            If TAB.Substring(0, 3) = "1.2" Then
                VR = 200
                Return 1618
            ElseIf TAB.Substring(0, 2) = "1." Then
                VR = 200
                Return 1617
            ElseIf TAB.Substring(0, 2) = "2." Then
                VR = 190
                Return 400001
            ElseIf Text.RegularExpressions.Regex.IsMatch(TAB, "^\d+\.\d+-\d+-\d+") Then
                ' Example: TAB "3.1-2-5" splits to "3.1", which becomes "3-1". The pattern then
                ' accepts captions that start with ТСН-2001, then any one character, then 3-1,
                ' followed by a non-digit or the end, so 3-10 is not taken for 3-1.
                Dim REGTab As String = String.Format("^ТСН-2001.{0}(?=\D)|^ТСН-2001.{1}$", TAB.Split("-"c)(0).Replace(".", "-"), TAB.Split("-"c)(0).Replace(".", "-"))
                Dim FTABL = From F1 In GetF.<F>
                            Where Text.RegularExpressions.Regex.IsMatch(F1.@Caption, REGTab)
                            Order By F1.@IdSR
                ' The lowest IdSR by string order becomes the fallback result and sets TR and VR,
                ' even if no caption below matches exactly.
                If FTABL.Count > 0 Then
                    VR = FTABL.First.@VR
                    TR = FTABL.First.@TR
                    i = CType(FTABL.First.@IdSR, Integer)
                End If
                ' For "3.1-2-5", Colon is "1-2", because the optional lookbehind lets the first
                ' digit-dash-digit pair match. FirstNumber is "2-5", a pair that must follow a
                ' dash.
                Dim Colon As String = Text.RegularExpressions.Regex.Matches(TAB, "((?<=-)?\d+-\d+)")(0).Value
                Dim FirstNumber As String = Text.RegularExpressions.Regex.Matches(TAB, "((?<=-)\d+-\d+)")(0).Value
                For Each F1 In FTABL
                    ' Each caption is scanned for single numbers like "1-2" or ranges like
                    ' "1-1...1-5", after the ellipsis character is normalised to three dots.
                    Dim SubTab As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(F1.@Caption.Replace("…", "..."), "(\d+-\d+\.\.\.\d+-\d+|\d+-\d+)")
                    For Each S As Text.RegularExpressions.Match In SubTab
                        If S.Value = Colon Then
                            VR = F1.@VR
                            TR = F1.@TR
                            Return F1.@IdSR
                        ElseIf S.Value.Contains("...") Then
                            ' For range "1-1...1-5", the numbers after a dash are "1" and "5".
                            ' SubFirstNumber is the leading "2" of FirstNumber, and 2 lies within
                            ' 1..5, so this candidate is returned.
                            Dim SubColon As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(S.Value, "((?<=-)\d+)")
                            Dim SubFirstNumber As String = Text.RegularExpressions.Regex.Matches(FirstNumber, "(^\d+)")(0).Value
                            If CDbl(SubFirstNumber) >= CInt(SubColon(0).Value) And CInt(SubFirstNumber) <= CInt(SubColon(1).Value) Then
                                VR = F1.@VR
                                TR = F1.@TR
                                Return F1.@IdSR
                            End If
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
        End Try
        Return i
    End Function

    ''' <summary>
    ''' The setters of ID, VRGROUP and VRGROUPCaption ignore the value; the getters read XVR.
    ''' </summary>
    Public Property ID As String
        Get
            Return XVR.@ID
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property VRGROUP As String
        Get
            Return XVR.Parent.@ID
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property VRGROUPCaption As String
        Get
            Return XVR.Parent.@Caption
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property Caption As String
        Get
            Return XVR.@Caption
        End Get
    End Property

    Public ReadOnly Property Cat As String
        Get
            ' Searches the shared VRS2020 document by this ID and returns Nothing when no Vid_Rab
            ' matches.
            Return (From x1 In VRS2020.<Vids_Rab>.<VidRab_Group>.<Vid_Rab> Where x1.@ID = ID Select x1.@Category).FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property PKR As String
        Get
            Try
                ' PKR is given only when Smeta.CommonPKVk is on; decimal points become commas,
                ' e.g. "1.15" becomes "1,15".
                If Smeta.CommonPKVk = True AndAlso XVR.@PKR IsNot Nothing Then
                    Return XVR.@PKR.Replace(".", ",")
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    Public Property CurTAB As String
        Get
            Return TAB
        End Get
        Set(ByVal value As String)
            TAB = value
            TABF = FByTAB()
        End Set
    End Property

    Public ReadOnly Property NKR As String
        Get
            Try
                ' Gated by CommonNKVk, as PKR is by CommonPKVk.
                If Smeta.CommonNKVk = True AndAlso XVR.@NKR IsNot Nothing Then
                    Return XVR.@NKR.Replace(".", ",")
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    Public ReadOnly Property PKI As String
        Get
            If XVR.@PKI IsNot Nothing Then
                Return XVR.@PKI
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property NKI As String
        Get
            If XVR.@NKI IsNot Nothing Then
                Return XVR.@NKI
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property PNB As String
        Get
            Try
                If XVR.@PNB IsNot Nothing Then
                    Return XVR.@PNB
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Defaults to ФОТ when the attribute is absent; PlanMask follows the same rule.
    ''' </summary>
    Public ReadOnly Property NaclMask As String
        Get
            If XVR.@NaclMask IsNot Nothing Then
                Return XVR.@NaclMask
            End If
            Return "ФОТ"
        End Get
    End Property

    Public ReadOnly Property PlanMask As String
        Get
            If XVR.@PlanMask IsNot Nothing Then
                Return XVR.@PlanMask
            End If
            Return "ФОТ"
        End Get
    End Property

    Public ReadOnly Property NKB As String
        Get
            Try
                If XVR.@NKB IsNot Nothing Then
                    Return XVR.@NKB
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    Public ReadOnly Property NaclCurr As String
        Get
            ' A common rate from Smeta overrides the element, and Nacl uses the same common value;
            ' with no attribute, the Integer 0 becomes the string "0".
            If Smeta.CommonNakl = True Then
                Return Smeta.CommonNPCurrNacl
            Else
                If XVR.@NaclCurr IsNot Nothing Then
                    Return XVR.@NaclCurr
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PlanCurr As String
        Get
            If Smeta.CommonPlan = True Then
                Return Smeta.CommonNPCurrPlan
            Else
                If XVR.@PlanCurr IsNot Nothing Then
                    Return XVR.@PlanCurr
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property Nacl As String
        Get
            If Smeta.CommonNakl = True Then
                Return Smeta.CommonNPCurrNacl
            Else
                If XVR.@Nacl IsNot Nothing Then
                    Return XVR.@Nacl
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property Plan As String
        Get
            If Smeta.CommonPlan = True Then
                Return Smeta.CommonNPCurrPlan
            Else
                If XVR.@Plan IsNot Nothing Then
                    Return XVR.@Plan
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property SmetaRuVR As String
        Get
            ' In MtsnMode this returns the TR field set by FByTAB, while SmetaRuTR returns VR.
            ' Outside that mode, the first VRto row for this ID is used, defaulting to 1.
            If Smeta.MtsnMode Then
                Return TR
            Else
                Dim VT = From SVR In VRto Where SVR.IdGD = ID Select SVR.VR
                If VT.FirstOrDefault IsNot Nothing Then
                    Return VT.FirstOrDefault
                Else
                    Return 1
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property SmetaRUCorrNR As String
        Get

            ' Picks the index correction NKI when IndexesMode is anything but "None" and the base
            ' NKB when it is "None", prefixed with * as a multiplier; e.g. NKI "0.9" gives "*0.9".
            ' An empty NKI does not fall through to NKB.
            If Smeta.CommonNKVk Then
                If NKI <> "" And Smeta.IndexesMode <> "None" Then
                    Return $"*{NKI}"
                ElseIf NKB <> "" And Smeta.IndexesMode = "None" Then
                    Return $"*{NKB}"
                End If
            End If

            Return ""
        End Get
    End Property


    Public ReadOnly Property SmetaRUCorrSP As String
        Get
            ' Same choice as SmetaRUCorrNR, using PKI, PNB and the CommonPKVk switch.
            If Smeta.CommonPKVk Then
                If PKI <> "" And Smeta.IndexesMode <> "None" Then
                    Return $"*{PKI}"
                ElseIf PNB <> "" And Smeta.IndexesMode = "None" Then
                    Return $"*{PNB}"
                End If
            End If
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Like SmetaRUCorrNR, but falls back to NKR when neither index branch applies.
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrNRRes As String
        Get
            If Smeta.CommonNKVk Then
                If NKI <> "" And Smeta.IndexesMode <> "None" Then
                    Return $"*{NKI}"
                ElseIf NKB <> "" And Smeta.IndexesMode = "None" Then
                    Return $"*{NKB}"
                ElseIf NKR <> "" Then
                    Return $"*{NKR}"
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as SmetaRUCorrSP with PKR as the last fallback, whose decimals are already
    ''' commas, e.g. "*1,15".
    ''' </summary>
    Public ReadOnly Property SmetaRUCorrSPRes As String
        Get
            If Smeta.CommonPKVk Then
                If PKI <> "" And Smeta.IndexesMode <> "None" Then
                    Return $"*{PKI}"
                ElseIf PNB <> "" And Smeta.IndexesMode = "None" Then
                    Return $"*{PNB}"
                ElseIf PKR <> "" Then
                    Return $"*{PKR}"
                End If
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property SmetaRuTR As String
        Get
            If Smeta.MtsnMode Then
                Return VR
            Else
                ' Outside MtsnMode, the first VRto row for this ID supplies TR, defaulting to 6.
                Dim VT = From STR In VRto Where STR.IdGD = ID Select STR.TR
                If VT.FirstOrDefault IsNot Nothing Then
                    Return VT.FirstOrDefault
                Else
                    Return 6
                End If
            End If
        End Get
    End Property

    Public Property SmetaRuF As String
        Get
            ' The setter is empty. In MtsnMode the code is TABF from the last CurTAB assignment;
            ' otherwise it comes from VRto, falling back to 69001 when no row matches this ID.
            If Smeta.MtsnMode Then
                Return TABF
            Else
                Dim VT = From STR In VRto Where STR.IdGD = ID Select STR.IdSR
                If VT.FirstOrDefault IsNot Nothing Then
                    Return VT.FirstOrDefault
                Else
                    Return 69001
                End If
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

End Class

''' <summary>
''' Read-only view of one winter price-rise element: every setter is empty, and missing attributes
''' yield empty strings.
''' </summary>
Friend Class CWinterK
    Private K As XElement

    Public Sub New(ByVal KXML As XElement)
        K = KXML
    End Sub

    Public Property Caption As String
        Get
            If K.@Caption IsNot Nothing Then
                Return K.@Caption
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Code As String
        Get
            If K.@Code IsNot Nothing Then
                Return K.@Code
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property WinterK As String
        Get
            ' SMR comma decimals become dots, e.g. "1,2" becomes "1.2", the opposite direction
            ' from PKR and NKR.
            If K.@SMR IsNot Nothing Then
                Return K.@SMR.Replace(",", ".")
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

End Class
