' Reads estimate settings straight from the XDocument held in XSmeta. Every property re-runs its
' LINQ to XML query each time it is read; nothing is cached. Most getters catch a missing,
' repeated or malformed element and return a fallback: "None", Nothing, False or an empty list.
' Koefs, WinterKoefs and SmetaRUIndexMode depend on IndexesMode, Mode2020 and WinterMode, so those
' flags decide which coefficients come out. Option Compare Text makes every "=", "<>" and Select
' Case string test here case-insensitive, but String.Contains stays case-sensitive.
Option Compare Text
Imports System.Xml.Linq

Partial Public Class CSmeta

    Friend ReadOnly Property RegionalK As CK
        Get
            Try
                ' SingleOrDefault throws when more than one coefficient has Main = 1, and the
                ' Catch then makes the result Nothing. A non-numeric Main also throws, because the
                ' string is converted for comparison with 1.
                Dim CRMain = (From K In XSmeta.Elements("Document").Elements("RegionalK")).SingleOrDefault(Function(K) K.@Main = 1)
                If CRMain IsNot Nothing AndAlso CRMain.@Value IsNot Nothing Then
                    Return New CK(CRMain)
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The regional coefficient comes first, then the catalog coefficients. Each catalog
    ''' coefficient gets its position after filtering. Example: with IndexesMode "None", Mode2020 on
    ''' and K elements A(Main=1, KType=10), B(Main=1, KType=2) and C(Main=0), only B survives, with
    ''' Idx 0.
    ''' </summary>
    Friend Property Koefs As List(Of CK)
        Get
            Dim Out As New List(Of CK)
            If RegionalK IsNot Nothing Then Out.Add(RegionalK)
            Dim XKs = From K In XSmeta.Elements("Document").Elements("Koefficients").Elements("K") Select K
            ' IndexesMode uses First without a Try, so a document without an Indexes element makes
            ' this getter throw.
            If IndexesMode = "None" Then XKs = XKs.Where(Function(K) K.@Main = 1)
            If Mode2020 Then
                ' A K with no KType attribute compares as an empty string, so it is kept.
                XKs = XKs.Where(Function(K) K.@KType <> "10")
            End If
            For Idx = 0 To XKs.Count - 1
                ' Indexing a query re-enumerates it, so Idx counts positions in the filtered
                ' sequence, not in the XML.
                Dim XK = XKs(Idx)
                Out.Add(New CK(XK, Idx))
            Next
            Return Out
        End Get
        Set(value As List(Of CK))

        End Set
    End Property

    Friend Property WinterKoefs As List(Of CWinterK)
        Get
            Dim Out As New List(Of CWinterK)
            ' WinterMode also yields "None" when WinterCatalog is missing or repeated, so the list
            ' is empty then too. A catalog lacking the attribute returns Nothing, which is not
            ' equal to "None", so its coefficients are read.
            If WinterMode = "None" Then Return Out
            Dim XWinterKs = From WK In XSmeta.Elements("Document").Elements("WinterCatalog").Elements("WinterK") Select WK
            For Each XWK In XWinterKs
                Out.Add(New CWinterK(XWK))
            Next
            Return Out
        End Get
        Set(value As List(Of CWinterK))

        End Set
    End Property

    Friend ReadOnly Property WinterMode As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("WinterCatalog").Single.@WinterMode
            Catch ex As Exception
                Return "None"
            End Try
        End Get
    End Property

    Public ReadOnly Property RegionID As String
        Get
            Try
                ' "None" here means RegionInfo is absent or appears more than once. A present
                ' element without the attribute gives Nothing instead.
                Return XSmeta.Elements("Document").Elements("RegionInfo").Single.@RegionID
            Catch ex As Exception
                Return "None"
            End Try
        End Get
    End Property
    Public ReadOnly Property RegionName As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("RegionInfo").Single.@RegionName
            Catch ex As Exception
                Return "None"
            End Try
        End Get
    End Property
    Public ReadOnly Property AdmRegionZone As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("RegionInfo").Single.@AdmRegionZone
            Catch ex As Exception
                Return "None"
            End Try
        End Get
    End Property
    Public ReadOnly Property AdmRegionCode As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("RegionInfo").Single.@AdmRegionCode
            Catch
                Return "None"
            End Try
        End Get
    End Property
    Public ReadOnly Property RegNumber As String
        Get
            Try
                ' Unlike the region properties, the fallback here is Nothing rather than "None".
                Return XSmeta.Elements("Document").Elements("FRSN_Info").Single.@RegNumber
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Mode2020 As Boolean
        Get
            Try
                ' Contains is a substring test on the whole Options value, so several flags can
                ' share one attribute. A missing Options attribute makes Contains throw on
                ' Nothing, which gives False.
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("2020Mode")
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property Mode2022 As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("2022Mode")
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property Variation2020 As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("2020Variation")
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property ZpmK2020 As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("2020ZpmK")
            Catch
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property NoRound2020 As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("2020NoRound")
            Catch
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property MtsnMode As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("MtsnMode")
            Catch
                Return False
            End Try
        End Get
    End Property


    Friend Property Chapters As List(Of CChapter)
        Get
            Dim Out As New List(Of CChapter)
            Dim XChs = From ChSrc In XSmeta.Elements("Document").Elements("Chapters").Elements("Chapter") Select ChSrc
            For Each XCh In XChs
                Dim Ch = New CChapter(XCh)
                Out.Add(Ch)
            Next
            Return Out
        End Get
        Set(value As List(Of CChapter))

        End Set
    End Property
    Friend ReadOnly Property Vids_Rab As List(Of CVR)

        Get
            Dim Out As New List(Of CVR)
            Dim XVRs = From VR In XSmeta.Elements("Document").Elements("VidRab_Catalog").Elements("Vids_Rab").Elements("VidRab_Group").Elements("Vid_Rab") Select VR
            For Each XVR In XVRs
                Out.Add(New CVR(XVR))
            Next
            Return Out
        End Get
    End Property
    Friend ReadOnly Property IndexesMode As String
        Get
            ' Gives Nothing when the attribute is absent. It throws when there is no Indexes
            ' element.
            Return XSmeta.Elements("Document").Elements("Indexes").First.@IndexesMode
        End Get

    End Property
    Friend ReadOnly Property SmetaRUIndexMode As Integer
        Get
            ' Assigning to the property name sets the return value. Only "Smr", in any case, gives
            ' 1; every other value, Nothing included, gives 2.
            If IndexesMode = "Smr" Then SmetaRUIndexMode = 1 Else SmetaRUIndexMode = 2
        End Get

    End Property
    Friend ReadOnly Property SmetaRURegion As XElement
        Get
            Select Case AdmRegionCode
                ' Under VB string comparison an empty code also matches Nothing. Example: code
                ' "77" gives <REGION>77</REGION>.
                Case "None", Nothing
                    Return Nothing
                Case Else
                    Dim XR = New XElement("REGION")
                    XR.Add(AdmRegionCode)
                    Return XR
            End Select
        End Get
    End Property
    Friend ReadOnly Property SmetaRUSUBREGION As XElement
        Get
            Select Case AdmRegionZone
                Case "None"
                    Return Nothing
                Case Else
                    ' A missing AdmRegionZone attribute gives Nothing, which is not "None". Adding
                    ' Nothing to an XElement adds no content, so an empty SUBREGION element
                    ' results.
                    Dim XR = New XElement("SUBREGION")
                    XR.Add(AdmRegionZone)
                    Return XR
            End Select
        End Get
    End Property
    Friend ReadOnly Property SmetaRUOpisanie As String
        Get
            Dim Out = ""
            Try
                Dim GsDocSignatures = From Value In XSmeta.Elements("Document").Elements("GsDocSignatures").Elements("Item") Select Value
                For Each GsDocSignature In GsDocSignatures
                    ' Each signature with a non-empty Value adds a space, a line break and
                    ' "Caption:Value", so a non-empty result begins with " " and CRLF.
                    If GsDocSignature.@Value IsNot Nothing AndAlso GsDocSignature.@Value.Length > 0 Then Out = $"{Out} {vbCrLf}{GsDocSignature.@Caption}:{GsDocSignature.@Value}"
                Next
                ' This local string shadows the SmetaRURegion property. Several RegionInfo
                ' elements make SingleOrDefault throw, and the text built so far is returned
                ' without the region.
                Dim SmetaRURegion = (From R In XSmeta.Elements("Document").Elements("RegionInfo") Select R.@RegionName).SingleOrDefault
                If SmetaRURegion IsNot Nothing Then Out = $"{Out} {vbCrLf}Регион:{SmetaRURegion}"
            Catch ex As Exception

            End Try

            Return Out
        End Get
    End Property
    Friend ReadOnly Property SmetaRUMODE_KOMPNS_ST As String
        Get
            ' Picks one of two fixed codes, depending only on whether IndexesRes has any items.
            If IndexesRes.Count > 0 Then Return "403177480" Else Return "524296"
        End Get
    End Property
    Friend ReadOnly Property SmetaRUIndex As CSRUIndex
        Get
            Dim Out = New CSRUIndex
            ' Reads indexes from Module1.Smeta, not from this instance's XSmeta. The main index is
            ' the first one whose category is Construction, Mounting or Restoration, or is
            ' missing.
            Dim IndexMain = Module1.Smeta.Indexes.FirstOrDefault(Function(Index) Index.Category = "Construction" Or Index.Category = "Mounting" Or Index.Category = "Restoration" Or Index.Category Is Nothing)
            If IndexMain IsNot Nothing Then
                Out.Note = IndexMain.Caption
                Out.EMM = IndexMain.EM
                Out.OZP = IndexMain.OZ
                Out.ZPM = IndexMain.ZM
                Out.MAT = IndexMain.MT
                ' Puskonal and Perevoz start from the main index. The Commissioning and Transp
                ' indexes below overwrite them when present. With no main index, all fields keep
                ' the CSRUIndex defaults.
                Out.Puskonal = IndexMain.OZ
                Out.Perevoz = IndexMain.EM
                Out.Oborud = IndexMain.MT
                Out.Other = IndexMain.MT
                Out.OtherZatr = IndexMain.MT
                Out.SMRSC = IndexMain.MT
            End If
            Dim IndexPK = Module1.Smeta.Indexes.FirstOrDefault(Function(Index) Index.Category = "Commissioning")
            If IndexPK IsNot Nothing Then
                Out.Puskonal = IndexPK.OZ
            End If
            Dim IndexT = Module1.Smeta.Indexes.FirstOrDefault(Function(Index) Index.Category = "Transp")
            If IndexT IsNot Nothing Then
                Out.Perevoz = IndexT.EM
            End If
            Return Out
        End Get
    End Property
    Friend ReadOnly Property NaklByIndex As Boolean
        Get
            Try
                ' Without Single, the attribute is taken from the first Parameters element, so
                ' repeated Parameters do not force False as they do in Mode2020.
                Return XSmeta.Elements("Document").Elements("Parameters").@Options.Contains("NaklByIndex")
            Catch
                Return False
            End Try
        End Get
    End Property
    Friend ReadOnly Property PlanByIndex As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").@Options.Contains("PlanByIndex")
            Catch
                Return False
            End Try
        End Get
    End Property
    Friend ReadOnly Property SmetaRUNR_OT_ZPM As String
        Get
            Try
                ' Reads NC from the first MtsnNPZpm element and swaps the decimal comma for a
                ' point, so "1,5" becomes "1.5". Any failure returns 0, converted to the string
                ' "0".
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("MtsnNPZpm").@NC.Replace(",", ".")
            Catch
                Return 0
            End Try
        End Get
    End Property
    Friend ReadOnly Property SmetaRUISCLCRes As String
        Get
            ' The integer result is converted to the string "7" or "3".
            Return If(IndexesRes.Count > 0, 7, 3)
        End Get
    End Property

End Class
