' Builds additional-cost entries for an estimate's grand totals from its UserItog elements and
' groups them by chapter. The constructor walks the user totals in document order and pairs each
' one with the total that follows it. From those two formulas, SRFormula and SRValue decide
' whether the total becomes a formula entry, a percentage entry or nothing. _BeforeId carries the
' previous total's ID from one iteration to the next. AsGrandXML then spreads the collected
' entries over chapters 8 to 15 by caption, and Option Compare Text makes the = string
' comparisons, such as the name lookup, ignore case.
Option Compare Text
Public Class GItog
    Inherits GElement
    Private ReadOnly _Itogs As New List(Of XElement)
    Public CommonIndexB20 As XElement
    Private _BeforeId As String
    Private _CurId As String
    ''' <summary>
    ''' Maps standard total names to short codes; the constructor matches each Name against the NAME
    ''' attribute of the StandartItog elements.
    ''' </summary>
    Private ReadOnly StoG As XElement = <StoG>
                                            <Item Name="Прямые затраты" Id="ПЗ"></Item>
                                            <Item Name="Основная ЗП рабочих" Id="ОЗП"></Item>
                                            <Item Name="Эксплуатация машин" Id="ЭМ"></Item>
                                            <Item Name="ЗП машинистов" Id="ЗПМ"></Item>
                                            <Item Name="Стоимость материальных ресурсов (всего)" Id="МАТ"></Item>
                                            <Item Name="Накладные расходы" Id="НРВСЕГО"></Item>
                                            <Item Name="Сметная прибыль" Id="СПВСЕГО"></Item>
                                            <Item Name="Строительные работы с НР и СП" Id="С"></Item>
                                            <Item Name="Монтажные работы с НР и СП" Id="М"></Item>
                                            <Item Name="Стоимость оборудования (всего)" Id="О"></Item>
                                            <Item Name="Прочие работы с НР и СП" Id="П"></Item>
                                            <Item Name="Стоимость материалов заказчика" Id="МАТЗАК"></Item>
                                            <Item Name="Стоимость оборудования заказчика" Id="ОБЗАК"></Item>
                                            <Item Name="Возврат материалов" Id="ВОЗВРАТ"></Item>
                                            <Item Name="Всего с НР и СП" Id="ВСЕГО"></Item>
                                        </StoG>
    Private ReadOnly _Idfs As New List(Of XElement)
    Public Sub New(Obj As XElement)
        XObject = Obj
        Dim UserItogs = (From item In XObject.Descendants("UserItog") Select item).ToList
        If UserItogs.Count > 0 Then
            Dim StItogs = (From item In XObject.Descendants("StandartItog") Select item).ToList

            'Коды конечных итогов
            For Each Itog In StoG.Elements("Item")
                ' SingleOrDefault gives Nothing when no standard total has this name and throws
                ' when two have it; the = comparison ignores case because of Option Compare Text.
                Dim SRI = StItogs.Where(Function(item) item.@NAME = Itog.@Name).SingleOrDefault
                If SRI IsNot Nothing Then
                    _Idfs.Add(<Idf ID=<%= Itog.@Id %> Code=<%= SRI.@ID %>></Idf>)
                End If
            Next
            ' Counts only emitted entries, so Level runs 1, 2, 3 without gaps for totals that
            ' produce nothing.
            Dim ItInd As Integer = 0

            ' Seeds the chain with the last standard total, so the first user total's formula is
            ' tested against that ID.
            _BeforeId = GetValue("ID", StItogs(StItogs.Count - 1), "")
            For i = 0 To UserItogs.Count - 1
                Dim ia As XElement = Nothing
                ' The last total keeps ia as Nothing, since it has no follower whose formula could
                ' reference it.
                If Not i = UserItogs.Count - 1 Then
                    ia = UserItogs(i + 1)
                End If
                Dim SR = SRFormula(UserItogs(i), ia)
                ' A formula entry takes precedence; a total is tried as a percentage only when
                ' SRFormula returns an empty string.
                If Not SR = "" Then
                    ItInd += 1
                    _Itogs.Add(<AddZatr
                                   Caption=<%= GetValue("NAME", UserItogs(i), "") %>
                                   Formula=<%= SR %>
                                   Options=" HideZero"
                                   Level=<%= ItInd %>></AddZatr>)
                Else
                    Dim Sv = SRValue(UserItogs(i), ia)
                    If Not Sv = "" Then
                        ItInd += 1
                        Dim Nm = GetValue("NAME", UserItogs(i), "")
                        Dim nds As String = ""
                        ' String.Contains is ordinal, so this test stays case-sensitive despite
                        ' Option Compare Text; every non-VAT percentage gets the AsKf option.
                        If Not Nm.Contains("НДС") Then
                            nds = "AsKf"
                        End If
                        _Itogs.Add(<AddZatr
                                       Caption=<%= Nm %>
                                       Value=<%= Sv %>
                                       Options=<%= "Percent HideFx HideZero " & nds %>
                                       Level=<%= ItInd %>></AddZatr>)
                    End If
                End If
                ' Updated even when nothing was emitted, so the next total is always compared with
                ' its immediate predecessor.
                _BeforeId = GetValue("ID", UserItogs(i), "")

            Next
        End If
    End Sub
    Public ReadOnly Property AsGrandXML As XElement
        Get
            Dim Glava As String = "14"
            Dim AddZa As XElement = <AddZatrats>
                                        <AddZatrGlava Glava="8"></AddZatrGlava>
                                        <AddZatrGlava Glava="9"></AddZatrGlava>
                                        <AddZatrGlava Glava="10"></AddZatrGlava>
                                        <AddZatrGlava Glava="11"></AddZatrGlava>
                                        <AddZatrGlava Glava="12"></AddZatrGlava>
                                        <AddZatrGlava Glava="13"></AddZatrGlava>
                                        <AddZatrGlava Glava="14"></AddZatrGlava>
                                        <AddZatrGlava Glava="15"></AddZatrGlava>
                                    </AddZatrats>
            ' Glava starts at 14. A VAT caption moves it to 15, and it stays there for all later
            ' entries. A caption with "Временные" sends only that entry to 8 and then resets to
            ' 14. For example, captions A, Временные, B, НДС, C land in chapters 14, 8, 14, 15,
            ' 15.
            For Each It In _Itogs
                If It.@Caption.Contains("НДС") Then
                    Glava = "15"
                ElseIf It.@Caption.Contains("Временные") Then
                    Glava = "8"
                End If
                ' Single relies on each chapter number appearing exactly once in AddZa.
                AddZa.Elements("AddZatrGlava").Single(Function(AZ) AZ.@Glava = Glava).Add(It)
                If It.@Caption.Contains("Временные") Then
                    Glava = "14"
                End If
            Next


            Return AddZa
        End Get

    End Property
    Private Function SRFormula(Itog As XElement, ItogAfter As XElement) As String
        Dim fr As String
        Dim fa As String
        fr = GetValue("FORMULA", Itog, "")
        fa = GetValue("FORMULA", ItogAfter, "")
        Dim CurId As String = GetValue("ID", Itog, "")
        Try
            ' A total whose own formula references no other total, but whose follower's formula
            ' references it, is passed through unchanged as a formula. And evaluates both
            ' operands.
            If (Not fr.Contains("{I") And fa.Contains("{I" & CurId & "}")) Then
                Return fr
            ElseIf fr.Split("*"c).Count = 2 And fr.Contains("{I" & _BeforeId & "}") Then
                Return ""
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    Private Function SRValue(Itog As XElement, ItogAfter As XElement) As String
        Dim fr As String
        Dim Nam As String
        Dim fa As String
        fr = GetValue("FORMULA", Itog, "")
        Nam = GetValue("NAME", Itog, "")
        fa = GetValue("FORMULA", ItogAfter, "")
        Dim CurId As String = GetValue("ID", Itog, "")
        Try

            ' Applies only to a formula of the form previous total times coefficient, with exactly
            ' one '*'. Removing the '*' and the reference leaves the bare coefficient text.
            If fr.Contains("{I" & _BeforeId & "}") And fr.Split("*"c).Count = 2 Then
                fr = fr.Replace("*", "")
                fr = fr.Replace("{I" & _BeforeId & "}", "")
                ' When the follower references this total, the coefficient is read as a share to
                ' add: 0.5 gives (1 + 0.5) * 100 = 150. VAT names return 20 whatever the
                ' coefficient is.
                If fa.Contains("{I" & CurId & "}") Then
                    If Text.RegularExpressions.Regex.IsMatch(fr, "\d+[.,]*") Then
                        If Nam.Contains("НДС") Then
                            Return CStr(20)
                        Else
                            Return CStr((1 + CDbl(fr)) * 100)
                        End If
                    End If
                Else
                    ' Otherwise the coefficient is a multiplier: 1.5 gives (1.5 - 1) * 100 = 50.
                    ' The regex only checks that a digit is present; CDbl parses with the current
                    ' culture, and a failed conversion is caught and gives an empty result.
                    If Text.RegularExpressions.Regex.IsMatch(fr, "\d+[.,]*") Then
                        Return CStr((CDbl(fr) - 1) * 100)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function
End Class
