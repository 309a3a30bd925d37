' Wraps one price-index element and returns its attributes and AddOn children as strings that use
' a dot as the decimal point. Most values come in pairs. The property ending in 2 reads the XML
' and falls back to 1 when data is missing or unreadable (0 for the NR and SP percentages). Its
' unsuffixed partner returns a fixed value when the shared Smeta.MtsnMode flag is set. The shared
' Smeta.IndexesMode and Smeta.WinterMode settings also redirect results, and VR, Category and
' HasPositions search the shared Smeta.XSmeta document for positions whose IndexCode matches Code.
Option Compare Text

Class CIndex
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used. Code, Caption and the index
    ''' getters test for that, while the AddOn getters rely on their Try blocks to swallow the
    ''' resulting exception.
    ''' </summary>
    Private ReadOnly XObject As XElement

    Public Sub New(ByVal XIndex As XElement)
        Me.XObject = XIndex
    End Sub


    ''' <summary>
    ''' With no element, Code and Caption return Nothing, SmetaRUTAB returns "", the EM/ZM/OZ/MT/SMR
    ''' getters return "1", and the NR/SP surcharge getters return "0".
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property VR As String
        Get
            ' Only direct Position elements are searched, not transportation items. Under Option
            ' Compare Text the match is case-insensitive, and VB string equality treats Nothing as
            ' "", so a missing IndexCode matches a Nothing Code. With no match the result is
            ' Nothing.
            Return (From Position In Smeta.XSmeta.Elements("Document").Elements("Chapters").Elements("Chapter").Elements("Position") Where Position.@IndexCode = Me.Code Select Position.@Vr2001).FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property Category As String
        Get
            ' VR is re-evaluated for every CVR tested, so each element of Vids_Rab triggers a
            ' fresh scan of the XML.
            Return (From value As CVR In Smeta.Vids_Rab Where value.ID = VR Select value.Cat).FirstOrDefault
        End Get
    End Property


    Public ReadOnly Property HasPositions As Boolean
        Get
            If (From Position In Smeta.XSmeta.Elements("Document").Elements("Chapters").Elements("Chapter").Elements("Position") Where Position.@IndexCode = Me.Code Select Position.@Code).Count > 0 Then
                Return True
            Else
                ' Reached only when no position matches directly, so transportation items under
                ' positions are searched second.
                If (From Position In Smeta.XSmeta.Elements("Document").Elements("Chapters").Elements("Chapter").Elements("Position").Elements("Transportation").Elements("Item") Where Position.@IndexCode = Me.Code Select Position.@Code).Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property Code As String
        Get
            If XObject Is Nothing Then Return Nothing
            If (XObject.@Code) IsNot Nothing Then
                Return (XObject.@Code)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            If XObject Is Nothing Then Return Nothing
            If (XObject.@Caption) IsNot Nothing Then
                Return (XObject.@Caption)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property NROZP2 As String
        Get
            Try
                ' Takes the OZ attribute of the first AddOn of type NR, converts it with the
                ' current culture and scales it to a percentage: OZ "0.25" gives "25". A missing
                ' AddOn makes First throw, so the getter returns "0".
                Return (CDbl((From K In Me.XObject.Elements("IndexesAddOns").Elements("AddOn") Where K.@Type = "NR" Select K.@OZ).First) * 100).ToString.Replace(",", ".")
            Catch

            End Try

            Return 0
        End Get
    End Property
    Public ReadOnly Property NROZP As String
        Get
            ' In Mtsn mode this percentage becomes 0, whereas SPOZP falls back to 1.
            If Smeta.MtsnMode Then
                Return (0)
            Else
                Return (NROZP2)
            End If
        End Get
    End Property
    Public ReadOnly Property SPOZP2 As String
        Get

            Try
                Return (CDbl((From K In Me.XObject.Elements("IndexesAddOns").Elements("AddOn") Where K.@Type = "SP" Select K.@OZ).First) * 100).ToString.Replace(",", ".")
            Catch

            End Try

            Return 0
        End Get
    End Property

    Public ReadOnly Property SPOZP As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (SPOZP2)
            End If
        End Get
    End Property
    Public ReadOnly Property NRZPM As String
        Get
            Try
                ' Same as NROZP2 but reads ZM, and has no Mtsn-mode partner.
                Return (CDbl((From K In Me.XObject.Elements("IndexesAddOns").Elements("AddOn") Where K.@Type = "NR" Select K.@ZM).First) * 100).ToString.Replace(",", ".")
            Catch

            End Try

            Return 0
        End Get
    End Property

    Public ReadOnly Property SPZPM As String
        Get
            Try
                Return (CDbl((From K In Me.XObject.Elements("IndexesAddOns").Elements("AddOn") Where K.@Type = "SP" Select K.@ZM).First) * 100).ToString.Replace(",", ".")

            Catch

            End Try

            Return 0
        End Get
    End Property

    Public ReadOnly Property ZUR2 As String
        Get
            Try
                ' A WinterMode of "None", compared case-insensitively, disables the winter
                ' surcharge factor. Otherwise the ZU AddOn's OZ is returned unscaled, so "1,02"
                ' becomes "1.02".
                If Smeta.WinterMode="None" then Return (1)

                Return (From K In Me.XObject.Elements("IndexesAddOns").Elements("AddOn") Where K.@Type = "ZU" Select K.@OZ).First.Replace(",", ".")
            Catch

            End Try

            Return (1)
        End Get
    End Property

    Public ReadOnly Property ZUR As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (ZUR2)
            End If
        End Get
    End Property

    Public ReadOnly Property ZUM2 As String
        Get
            Try
                If Smeta.WinterMode="None" then Return (1)
                ' A ZU AddOn without MT yields Nothing, so Replace throws and the getter returns
                ' "1".
                Return (From K In Me.XObject.Elements("IndexesAddOns").Elements("AddOn") Where K.@Type = "ZU" Select K.@MT).First.Replace(",", ".")
            Catch

            End Try

            Return (1)
        End Get
    End Property

    Public ReadOnly Property ZUM As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (ZUM2)
            End If
        End Get
    End Property
    Public Property SmetaRUTAB As String
        Get
            If Me.Code IsNot Nothing Then
                ' Regex matching ignores Option Compare Text and stays case-sensitive. The longer
                ' alternative is listed first so it wins: "ФЕРр" is removed whole rather than
                ' leaving "р". For example, "ФЕР01-01-001-01" becomes "01-01-001-01".
                Dim Value As String = Text.RegularExpressions.Regex.Replace(Me.Code, "^ФЕРр|^ФЕР|^ФССЦ-|^СЦМ-|^ТЕРр|^ТЕР|^ТССЦ-", "")
                ' Runs on the result of the first pass, where the hyphenated ФССЦ-/ТССЦ- forms
                ' were already stripped. Here ФССЦпг01-01-01-001 becomes т01-01-01-001.
                Value = Text.RegularExpressions.Regex.Replace(Value, "^ФССЦпгт|^ФССЦпг|^ТССЦпгт|^ТССЦпг", "т")

                ' Keeps the first 42 characters.
                If Value.Length > 42 Then Value = Value.Substring(0, 42)
                Return Value
            Else
                Return ""
            End If
        End Get
        Set

        End Set
    End Property

    Public ReadOnly Property EM2 As String
        Get
            ' In Smr mode every component index is replaced by the single SMR value, which itself
            ' honours Mtsn mode.
            If Smeta.IndexesMode = "Smr" Then Return SMR

            If Not XObject Is Nothing Then
                If (XObject.@EM) IsNot Nothing Then
                    If (XObject.@EM) = "" Then
                        ' Under implicit conversion the integer becomes the string "1". A missing
                        ' or empty attribute both end up as "1".
                        Return 1
                    Else
                        Return (XObject.@EM).Replace(",", ".")
                    End If
                End If
            End If
            Return 1
        End Get
    End Property

    Public ReadOnly Property EM As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (EM2)
            End If
        End Get
    End Property
    

    Public ReadOnly Property ZM2 As String
        Get
            If Smeta.IndexesMode = "Smr" Then Return SMR

            If Not XObject Is Nothing Then
                If (XObject.@ZM) IsNot Nothing Then
                    If (XObject.@ZM) = "" Then
                        Return 1
                    Else
                        Return (XObject.@ZM).Replace(",", ".")
                    End If
                End If
            End If
            Return 1
        End Get
    End Property

    Public ReadOnly Property ZM As String

        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (ZM2)
            End If
        End Get
    End Property

    Public ReadOnly Property OZ2 As String
        Get

            If Smeta.IndexesMode = "Smr" Then Return SMR
            If Not XObject Is Nothing Then
                If (XObject.@OZ) IsNot Nothing Then
                    If (XObject.@OZ) = "" Then
                        Return 1
                    Else
                        Return (XObject.@OZ).Replace(",", ".")
                    End If
                End If
            End If
            Return 1
        End Get
    End Property

    Public ReadOnly Property OZ As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (OZ2)
            End If
        End Get
    End Property
    Public ReadOnly Property MT2 As String
        Get
            If Smeta.IndexesMode = "Smr" Then Return SMR

            If Not XObject Is Nothing Then
                If (XObject.@MT) IsNot Nothing Then
                    If (XObject.@MT) = "" Then
                        Return 1
                    Else
                        Return (XObject.@MT).Replace(",", ".")
                    End If
                End If
            End If
            Return 1
        End Get
    End Property

    Public ReadOnly Property MT As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (MT2)
            End If
        End Get
    End Property
    Public ReadOnly Property SMR2 As String
        Get
            If Not XObject Is Nothing Then
                If (XObject.@SMR) IsNot Nothing Then
                    If (XObject.@SMR) = "" Then
                        Return 1
                    ElseIf Smeta.IndexesMode = "Smr" Then
                        Return (XObject.@SMR).Replace(",", ".")
                    End If
                End If
            End If
            Return (1)
        End Get
    End Property

    Public ReadOnly Property SMR As String
        Get
            If Smeta.MtsnMode Then
                Return (1)
            Else
                Return (SMR2)
            End If
        End Get
    End Property

    Public ReadOnly Property SeparEM As Boolean
        Get
            Try

                ' String.Contains is ordinal, so "SeparEm" must match case exactly. A missing
                ' Options attribute throws inside the Try, and the getter returns False.
                Return (XObject.@Options.Contains("SeparEm"))
            Catch

            End Try

            Return False
        End Get
    End Property
End Class
