' Reads values from the estimate held in XSmeta: the common index elements, lists of index, total
' and extra-cost items wrapped in CIndex and CItog, and the identifier and variable lists filled
' by GetIdfs and GetVars. Each list property rebuilds its result from the XML on every read, so
' document changes appear on the next read, and every setter discards what is assigned.
' SmetaRUFormula rewrites formula text using a list of replacement entries, and the three public
' formula methods choose the list and how many passes to make. Option Compare Text makes the
' string = comparisons below case-insensitive.
Option Compare Text
Imports <xmlns:VR="ToSmeta.xsd">
Imports System.IO.Compression

Partial Public Class CSmeta

    ''' <summary>
    ''' Returns the PC attribute with decimal commas turned into dots; if any element or the
    ''' attribute is missing, Replace throws on Nothing, the error is swallowed and 0 comes back as
    ''' the string "0".
    ''' </summary>
    Friend ReadOnly Property SmetaRUSP_OT_ZPM As String
        Get
            Try
                Return Me.XSmeta.Elements("Document").Elements("Parameters").Elements("MtsnNPZpm").@PC.Replace(",", ".")
            Catch
            End Try
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' SingleOrDefault sits outside the Try, so two CommonIndexA elements throw to the caller. With
    ''' no element, the attribute access throws and the Catch leads to returning Nothing. With no
    ''' Options attribute, Contains throws and the element is returned. Contains is case-sensitive
    ''' whatever Option Compare says. The B, B20 and R properties below follow the same rules.
    ''' </summary>
    Friend ReadOnly Property CommonIndexA As XElement
        Get
            Dim СИ As XElement = Me.XSmeta.Elements("Document").Elements("Indexes").Elements("CommonIndexA").SingleOrDefault
            Try
                If СИ.@Options.Contains("Disabled") Then
                    CommonIndexA = Nothing
                    Exit Property
                End If
            Catch

            End Try
            CommonIndexA = СИ
        End Get
    End Property

    Friend ReadOnly Property CommonIndexR As XElement
        Get
            Dim СИ As XElement = Me.XSmeta.Elements("Document").Elements("Indexes").Elements("CommonIndexR").SingleOrDefault
            Try
                If СИ.@Options.Contains("Disabled") Then
                    CommonIndexR = Nothing
                    Exit Property
                End If
            Catch

            End Try
            CommonIndexR = СИ
        End Get
    End Property
    Friend ReadOnly Property CommonIndexB As XElement
        Get
            Dim СИ As XElement = Me.XSmeta.Elements("Document").Elements("Indexes").Elements("CommonIndexB").SingleOrDefault
            Try
                If СИ.@Options.Contains("Disabled") Then
                    CommonIndexB = Nothing
                    Exit Property
                End If
            Catch

            End Try
            CommonIndexB = СИ
        End Get
    End Property
    Friend ReadOnly Property CommonIndexB20 As XElement
        Get
            Dim СИ As XElement = Me.XSmeta.Elements("Document").Elements("Indexes").Elements("CommonIndexB20").SingleOrDefault
            Try
                If СИ.@Options.Contains("Disabled") Then
                    CommonIndexB20 = Nothing
                    Exit Property
                End If
            Catch

            End Try
            CommonIndexB20 = СИ
        End Get
    End Property

    ''' <summary>
    ''' An IndexesMode of "None", in any letter case, yields an empty list; otherwise only Index
    ''' elements whose CIndex reports HasPositions are kept.
    ''' </summary>
    Friend Property Indexes As List(Of CIndex)
        Get
            Dim IDXList As New List(Of CIndex)
            If IndexesMode = "None" Then
                Indexes = IDXList
                Exit Property
            End If

            For Each Index As XElement In (From VR As XElement In XSmeta.Elements("Document").Elements("Indexes").Elements("IndexesPos").Elements("Index"))
                Dim CurIndex As New CIndex(Index)
                If CurIndex.HasPositions Then IDXList.Add(CurIndex)
            Next
            Indexes = IDXList
        End Get
        Set(value As List(Of CIndex))
        End Set
    End Property


    ''' <summary>
    ''' Unlike Indexes, every Index element under IndexesRes is kept and no mode is checked.
    ''' </summary>
    Friend Property IndexesRes As List(Of CIndex)
        Get
            Dim IDXList As New List(Of CIndex)
            For Each Index As XElement In (From VR As XElement In XSmeta.Elements("Document").Elements("Indexes").Elements("IndexesRes").Elements("Index"))
                IDXList.Add(New CIndex(Index))
            Next
            IndexesRes = IDXList
        End Get
        Set(value As List(Of CIndex))
        End Set
    End Property


    ''' <summary>
    ''' Result order is index A, index B, then each AddZatrGlava in document order. An index counts
    ''' only when it is enabled and has a Formula attribute. A group whose Glava is "15" gets index
    ''' B20 placed before its own items.
    ''' </summary>
    Friend Property Itogs As List(Of CItog)
        Get
            Dim IDXList As New List(Of CItog)
            If CommonIndexA IsNot Nothing Then
                If CommonIndexA.@Formula IsNot Nothing Then
                    IDXList.Add(New CItog(CommonIndexA))
                End If
            End If

            If CommonIndexB IsNot Nothing Then
                If CommonIndexB.@Formula IsNot Nothing Then
                    IDXList.Add(New CItog(CommonIndexB))
                End If
            End If

            For Each AddZatrGlava As XElement In (From VR As XElement In XSmeta.Elements("Document").Elements("AddZatrats").Elements("AddZatrGlava"))
                If AddZatrGlava.@Glava = "15" Then
                    If CommonIndexB20 IsNot Nothing Then
                        If CommonIndexB20.@Formula IsNot Nothing Then
                            IDXList.Add(New CItog(CommonIndexB20))
                        End If
                    End If
                End If
                ' Only extra-cost items that carry a Body child count as totals here; items with
                ' just BodyRes go to ItogsRes.
                For Each AddZatr As XElement In AddZatrGlava.Elements("AddZatr").Where(Function(VR) VR.Element("Body") IsNot Nothing).ToArray
                    IDXList.Add(New CItog(AddZatr))
                Next
            Next
            Itogs = IDXList
        End Get
        Set(value As List(Of CItog))

        End Set
    End Property


    ''' <summary>
    ''' Resource totals list the BodyRes items of all groups first and put index R last, the reverse
    ''' of the order used in Itogs.
    ''' </summary>
    Friend Property ItogsRes As List(Of CItog)
        Get
            Dim IDXList As New List(Of CItog)
            For Each AddZatr As XElement In XSmeta.Elements("Document").Elements("AddZatrats").Elements("AddZatrGlava").Elements("AddZatr").Where(Function(VR) VR.Element("BodyRes") IsNot Nothing).ToArray
                IDXList.Add(New CItog(AddZatr))
            Next
            If CommonIndexR IsNot Nothing Then
                If CommonIndexR.@Formula IsNot Nothing Then
                    IDXList.Add(New CItog(CommonIndexR))
                End If
            End If
            ItogsRes = IDXList
        End Get
        Set(value As List(Of CItog))

        End Set
    End Property
    ''' <summary>
    ''' Holds Nothing until GetIdfs has run, and callers receive the list itself, so their changes
    ''' affect it.
    ''' </summary>
    Friend ReadOnly Property Identifiers As List(Of CIdentifer)
        Get
            Return IdentifierList
        End Get
    End Property


    ''' <summary>
    ''' Rebuilds the identifier list from positions that have an Identifier. Each position adds an
    ''' entry holding its Quantity, then an entry per qualifying resource. An exception ends the
    ''' scan quietly and keeps the entries added so far.
    ''' </summary>
    Private Sub GetIdfs()
        IdentifierList = New List(Of CIdentifer)
        Try
            For Each Position As XElement In From VR As XElement In XSmeta.Elements("Document").Elements("Chapters").Elements("Chapter").Elements("Position") Where VR.Attribute("Identifier") IsNot Nothing
                Dim VID As String = GetId()
                Dim Pos As New CPosition(Position, New CChapter(Position.Parent))
                ' Identifiers are upper-cased so they match the upper-cased text that
                ' SmetaRUFormula splits.
                Dim Posid As New CIdentifer With {.GDFormula = Position.@Identifier.ToUpper, .GDValue = Position.@Quantity}
                IdentifierList.Add(Posid)

                ' A resource qualifies if it has an Identifier and at least one of the six listed
                ' child elements; its entry is named by joining identifiers, for example position
                ' "p1" with resource "m2" gives "P1.M2".
                For Each Resource As XElement In Position.Elements("Resources").Elements().Where(Function(VR) VR.Attribute("Identifier") IsNot Nothing AndAlso (VR.Element("Mch") IsNot Nothing OrElse VR.Element("MatF") IsNot Nothing OrElse VR.Element("MatG") IsNot Nothing OrElse VR.Element("Matu") IsNot Nothing OrElse VR.Element("Tzm") IsNot Nothing OrElse VR.Element("Tzr") IsNot Nothing))
                    ' The coefficient is chosen by the resource element's own name; any name other
                    ' than Tzr, Tzm or Mch keeps KMATN.
                    Dim ISVA As String = Pos.KMATN

                    Select Case Resource.Name.LocalName
                        Case "Tzr" : ISVA = Pos.KTZR
                        Case "Tzm" : ISVA = Pos.KTZM
                        Case "Mch" : ISVA = Pos.KEMMN
                    End Select
                    Dim KOEF As String = "0"
                    ' A resource without Quantity gets "0"; decimal commas become dots.
                    If Resource.@Quantity IsNot Nothing Then KOEF = Resource.@Quantity.Replace(",", ".")

                    IdentifierList.Add(New CIdentifer With {.GDFormula = $"{Position.@Identifier.ToUpper}.{Resource.@Identifier.ToUpper}", .Koefs = {KOEF, ISVA}, .Parent = Posid, .ResType = Resource.Name.LocalName})
                Next
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the list with one entry per Variable that has an Identifier, storing Value as
    ''' the formula.
    ''' </summary>
    Private Sub GetVars()
        VariableList.Clear()
        For Each Position In From VR As XElement In XSmeta.Elements("Document").Elements("Variables").Elements("Variable") Where VR.Attribute("Identifier") IsNot Nothing Select New With {.Identifier = VR.@Identifier.Replace(",", "."), .Caption = VR.@Caption, .Value = VR.@Value}
            Me.VariableList.Add(New CVariable With {.Variable = Position.Identifier, .Caption = Position.Caption, .GDFormula = Position.Value})
        Next
    End Sub

    ''' <summary>
    ''' Handles the last entry first, splits the upper-cased text on its Value and recurses on each
    ''' piece with the remaining entries. It joins the pieces with ReplaceValue, or with Formula
    ''' when AsFormula is set. Example: key "A" to "1" on "a+ab" splits "A+AB" into "", "+" and "B",
    ''' giving "1+1B". Inserted text is never rescanned within the same call.
    ''' </summary>
    Private Function SmetaRUFormula(Formula As String, Dict As List(Of ISRUReplace), Optional AsFormula As Boolean = False) As String
        ' Empty or Nothing text comes back unchanged, because Nothing = "" is True in VB.
        If Formula = "" Then Return Formula
        Formula = Formula.Replace(",", ".")
        Dim ret As String = ""
        Dim dict2 As New List(Of ISRUReplace)
        dict2.AddRange(Dict)

        If Dict.Count > 0 Then
            Dim i As ISRUReplace = dict2.Last
            Dim itm As String = i.ReplaceValue
            If AsFormula Then itm = i.Formula
            ' String.Split with a string array is ordinal, so keys must be upper-case to match.
            Dim Fsplit As String() = Formula.ToUpper.Split({i.Value}, StringSplitOptions.None)
            dict2.Remove(i)
            For ix As Integer = 0 To Fsplit.Length - 1
                If ix = 0 Then
                    ret = SmetaRUFormula(Fsplit(ix), dict2, AsFormula)
                Else
                    ret = $"{ret}{itm}{SmetaRUFormula(Fsplit(ix), dict2, AsFormula)}"
                End If
            Next
        Else
            Return Formula
        End If
        Return ret
    End Function
    Friend Function SmetaRUVFormula(Formula As String) As String
        Dim dict2 As New List(Of ISRUReplace)
        dict2.AddRange(SRUFormulaReplace)
        ' Nothing gives "", and braced text is stripped before replacement with plain values.
        If Formula Is Nothing Then Return ""
        Return SmetaRUFormula(ReplaceFiga(Formula), dict2)
    End Function
    ''' <summary>
    ''' Drops each "{...}" section. For example, "a{x}b" splits into "a" and "x}b", keeping "a" and
    ''' then "b" to give "ab". A piece with two or more "}" is dropped entirely, and text before a
    ''' stray "}" in the first piece is lost.
    ''' </summary>
    Private Function ReplaceFiga(Value As String) As String
        Dim sarr As String() = Value.Split("{"c)
        Dim ret As String = ""
        For cix As Integer = 0 To sarr.Length - 1

            Dim EndSplit As String() = sarr(cix).Split("}"c)
            If EndSplit.Length = 1 Then ret = $"{ret}{EndSplit(0)}"
            If EndSplit.Length = 2 Then ret = $"{ret}{EndSplit(1)}"
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Runs two passes with formulas as replacements, so keys that appear inside inserted formulas
    ''' are replaced once more. Keys nested deeper than that stay as text.
    ''' </summary>
    Friend Function SmetaRUMatFormula(Formula As String) As String
        Dim dict2 As New List(Of ISRUReplace)
        dict2.AddRange(SRUFormulaReplace)
        For i As Integer = 1 To 2
            Formula = SmetaRUFormula(Formula, dict2, True)
        Next

        Return Formula
    End Function


    ''' <summary>
    ''' Same two-pass rewrite as SmetaRUMatFormula, but using the limit replacement list.
    ''' </summary>
    Friend Function SmetaRULimitFormula(Formula As String) As String
        Dim dict2 As New List(Of ISRUReplace)
        dict2.AddRange(SRULimitReplace)
        For i As Integer = 1 To 2
            Formula = SmetaRUFormula(Formula, dict2, True)
        Next

        Return Formula
    End Function

End Class
