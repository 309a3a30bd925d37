' Turns one estimate element (one of the four common indexes, or a chapter surcharge named
' AddZatr) into entries appended to a user-totals container. The constructor takes an ID from
' GetId and keeps the source element. AsSmetaRUUserItogs reads the last entry already in the
' container, numbers the new entries after it and writes formulas that refer to it as {I<id>}.
' Index-like elements yield one multiplying entry; the others yield a surcharge entry plus a
' running total. Option Compare Text makes the Select Case and = string tests case-insensitive,
' but not String.Contains.
Option Compare Text
Imports System.Xml.Linq

Class CItog
    Implements ISRUReplace
    Implements IComparable

    ''' <summary>
    ''' Source element whose attributes (Caption, Options, Value, Formula, Identifier) drive every
    ''' property below.
    ''' </summary>
    Private XObject As XElement
    Private Itogs As XElement
    ''' <summary>
    ''' Taken once in the constructor; it becomes the ID of the index or surcharge entry and the
    ''' {I&lt;id&gt;} token that other formulas use.
    ''' </summary>
    Private CurId As Object    'Идентификатор Подобъекта
    ''' <summary>
    ''' Set by AsSmetaRUUserItogs to the last entry's NUMBER plus one; it also feeds the default
    ''' AVAR in SmetaRUAVAR.
    ''' </summary>
    Private LastNumber As Integer
    Private Enum eCalcType
        eSumm
        ePercent
        eKf
        ePercentKf
    End Enum

    Public Sub New(XItog As XElement)
        CurId = GetId()
        XObject = XItog
    End Sub


    ''' <summary>
    ''' True for the four common indexes (Type 1 to 4) and for elements whose Options hold both
    ''' Percent and AsKf; such elements become a single multiplier entry.
    ''' </summary>
    ReadOnly Property AsIndex As Object
        Get
            If Type > ETypeItog.eNothing And Type < 5 Then
                Return True
            ElseIf CalcType = eCalcType.ePercentKf Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Sub AsSmetaRUUserItogs(XItogs As XElement)
        Dim LastUserItogs As XElement = XItogs.Nodes.Last    'Последний определённый подобъект
        Me.Itogs = XItogs
        ' The previous last entry is reset to a non-system entry with an empty NAME and DESCR,
        ' because the new entries added below carry the "Всего" marker.
        Dim Vid As XElement = LastUserItogs.Elements("VID").First
        Vid.SetElementValue("NAME", "")
        Vid.SetElementValue("DESCR", "")
        Vid.SetElementValue("IS_SYSTEM", "0")
        Vid.SetElementValue("FACTOR_TYPE", "0")
        ' Example: the last entry has ID 57 and NUMBER 3, so LastNumber is 4 and LastId is {I57}.
        LastNumber = CInt(LastUserItogs.Element("NUMBER").Value) + 1
        Dim LastId As String = "{I" & LastUserItogs.@ID & "}"
        Dim CostLevel_Itog_For_Index As XElement = Nothing
        ' In MtsnMode each new entry gets a second CostLevel_Itog; otherwise the Nothing embedded
        ' below adds no node.
        If Smeta.MtsnMode Then
            CostLevel_Itog_For_Index =
<CostLevel_Itog ID=<%= Smeta.SmetaRUVC2 %>>
    <ITOG><%= "0" %></ITOG>
    <CALC_INFO><%= "1" %></CALC_INFO>
</CostLevel_Itog>
        End If
        If AsIndex Then
            Dim IndexItog As XElement =
<UserItog ID=<%= CurId %> NAME=<%= $"{SmetaRUCaption} (с индексом к СМР {SmetaRUValue})" %> AVAR=<%= $"Индекс{LastNumber}" %>>
    <CostLevel_Itog ID=<%= Smeta.SmetaRUVC %>>
        <ITOG><%= "0" %></ITOG>
        <CALC_INFO><%= "1" %></CALC_INFO>
    </CostLevel_Itog>
    <%= CostLevel_Itog_For_Index %>
    <ATYPE><%= "212" %></ATYPE>
    <NUMBER><%= LastNumber %></NUMBER>
    <FORMULA><%= LastId & "*" & SmetaRUValue %></FORMULA>
    <VID>
        <NAME><%= "Всего" %></NAME>
        <DESCR><%= "Всего с НР и СП" %></DESCR>
        <IS_SYSTEM><%= "1" %></IS_SYSTEM>
        <FACTOR_TYPE><%= "0" %></FACTOR_TYPE>
    </VID>
    <APRINT><%= "0" %></APRINT>
    <NOTE/>
    <PRECIS><%= SmetaRUPRECIS() %></PRECIS>
</UserItog>
            XItogs.Add(IndexItog)
        Else
            Dim KodTip As Long = CurId
            ' Only the chapter 8 surcharge gets a base with the limit formula subtracted; the
            ' running total below still adds onto the unmodified {I<last id>}.
            If Type = ETypeItog.eGLava8 Then
                LastId = $"({LastId}-{Smeta.SmetaRULimitFormula("ОБ)")}"
            End If
            ' Continuing the example, a Percent element with Value "2,5" gives entry 4 with
            ' formula {I57}*2.5/100.
            Dim ZatrItog As XElement =
<UserItog ID=<%= KodTip %> NAME=<%= $"{SmetaRUCaption} {ValueCaption()}" %> AVAR=<%= SmetaRUAVAR %>>
    <CostLevel_Itog ID=<%= Smeta.SmetaRUVC %>>
        <ITOG><%= "0" %></ITOG>
        <CALC_INFO><%= "1" %></CALC_INFO>
    </CostLevel_Itog>
    <%= CostLevel_Itog_For_Index %>
    <ATYPE><%= "212" %></ATYPE>
    <NUMBER><%= LastNumber %></NUMBER>
    <FORMULA><%= Formula(LastId) %></FORMULA>
    <VID>
        <NAME/>
        <DESCR/>
        <IS_SYSTEM><%= "0" %></IS_SYSTEM>
        <FACTOR_TYPE><%= "0" %></FACTOR_TYPE>
    </VID>
    <APRINT><%= SmetaRUAPRINT %></APRINT>
    <NOTE/>
    <PRECIS><%= SmetaRUPRECIS() %></PRECIS>
</UserItog>
            XItogs.Add(ZatrItog)
            ' Running total numbered LastNumber+1 (5 in the example) that adds the new surcharge
            ' {I<CurId>} to the previous last entry; it takes a fresh GetId value as its own ID.
            Dim TotalItog As XElement =
<UserItog ID=<%= GetId() %> NAME=<%= $"Итого с {SmetaRUCaption}" %> AVAR=<%= $"Итог{LastNumber + 1}" %>>
    <CostLevel_Itog ID=<%= Smeta.SmetaRUVC %>>
        <ITOG><%= "0" %></ITOG>
        <CALC_INFO><%= "1" %></CALC_INFO>
    </CostLevel_Itog>
    <%= CostLevel_Itog_For_Index %>
    <ATYPE><%= "212" %></ATYPE>
    <NUMBER><%= LastNumber + 1 %></NUMBER>
    <FORMULA><%= "{I" & LastUserItogs.@ID & $"}}+{{I{KodTip}}}" %></FORMULA>
    <VID>
        <NAME><%= "Всего" %></NAME>
        <DESCR><%= "Всего с НР и СП" %></DESCR>
        <IS_SYSTEM><%= "1" %></IS_SYSTEM>
        <FACTOR_TYPE><%= "0" %></FACTOR_TYPE>
    </VID>
    <APRINT><%= SmetaRUAPRINT %></APRINT>
    <NOTE/>
    <PRECIS><%= SmetaRUPRECIS() %></PRECIS>
</UserItog>
            XItogs.Add(TotalItog)
        End If
    End Sub

    Private Function SmetaRUPRECIS() As Integer
        ' Chapter 15 entries always round to 2 places; every other entry uses the estimate-wide
        ' Smeta.RoundPos.
        If Type = ETypeItog.eGLava15 Then Return 2 Else Return Smeta.RoundPos
    End Function

    Enum ETypeItog
        eNothing            'Нет
        eCommonIndexA       'Общий Индекс А 
        eCommonIndexB       'Общий Индекс Б 
        eCommonIndexR       'Общий Индекс Р 
        eCommonIndexB20     'Общий Индекс повышающий на 20% 
        ''' <summary>
        ''' Chapter values start at 8, so 5 to 7 are never produced by the named elements; AsIndex
        ''' relies on indexes being below 5.
        ''' </summary>
        eGLava8 = 8         'Гл.8 Общеплощадочные работы 
        eGLava9             'Гл.9 Внеплощадочные работы 
        eGLava10            'Гл.10 Благоустройство и озеленение территории 
        eGLava11            'Гл.11 Временные здания и сооружения 
        eGLava12            'Гл.12 Прочие Работы и затраты 
        eGLava13            'Гл.13 Работы в зимнее время 
        eGLava14            'Гл.14 Содержание службы заказчика. строительный контроль 
        eGLava15            'Гл.15 Подготовка эксплуатационных кадров 
    End Enum

    Property Type As ETypeItog
        Get
            If XObject Is Nothing Then
                Return ETypeItog.eNothing
            Else
                Select Case XObject.Name.LocalName
                    Case "CommonIndexA"
                        Return ETypeItog.eCommonIndexA
                    Case "CommonIndexB"
                        Return ETypeItog.eCommonIndexB
                    Case "CommonIndexR"
                        Return ETypeItog.eCommonIndexR
                    Case "CommonIndexB20"
                        Return ETypeItog.eCommonIndexB20
                    Case "AddZatr"
                        ' AddZatr takes its chapter from the parent's Glava attribute, cast
                        ' straight to the enum without range checking.
                        Return CType(CInt(XObject.Parent.@Glava), ETypeItog)
                    Case Else
                        Return ETypeItog.eNothing
                End Select
            End If
        End Get
        Set(value As ETypeItog)

        End Set
    End Property

    ReadOnly Property Caption As String
        Get
            Try
                ' A missing attribute yields Nothing here; SmetaRUCaption then fails on Length and
                ' falls back to "".
                Return XObject.@Caption
            Catch
            End Try
            Return ""
        End Get
    End Property

    ReadOnly Property SmetaRUCaption As String
        Get
            Try
                ' Captions are cut to the first 250 characters.
                If Caption.Length < 250 Then
                    Return Caption
                Else
                    Return Caption.Substring(0, 250)
                End If
            Catch
            End Try
            Return ""
        End Get
    End Property

    Private ReadOnly Property CalcType As eCalcType
        Get
            Try
                ' Options is matched case-sensitively; a missing Options attribute throws inside
                ' Try, so the result is eSumm.
                If XObject.@Options.Contains("Percent") And XObject.@Options.Contains("AsKf") Then
                    Return eCalcType.ePercentKf
                ElseIf XObject.@Options.Contains("AsKf") Then
                    Return eCalcType.eKf
                ElseIf XObject.@Options.Contains("Percent") Then
                    Return eCalcType.ePercent
                End If
            Catch

            End Try
            Return eCalcType.eSumm
        End Get
    End Property

    Private Function Formula(LastId As String) As String
        Try
            ' Within AsSmetaRUUserItogs this is only called for elements that are not index-like.
            If Type = ETypeItog.eCommonIndexA Then
                Return XObject.@Formula.Replace(",", ".")
            Else
                ' A zero value means the element is defined by its Formula attribute, which is run
                ' through Smeta.SmetaRULimitFormula.
                If SmetaRUValue <> "0" Then
                    Dim KodTip As String = LastId
                    If CalcType = eCalcType.ePercent Then
                        Return $"{KodTip}*{SmetaRUValue}/100"
                    ElseIf CalcType = eCalcType.eKf Then
                        Return $"{KodTip}*{SmetaRUValue}"
                    Else
                        ' Reached for plain sums, where the fixed Value becomes the whole formula.
                        Return $"{XObject.@Value.Replace(",", ".")}"
                    End If
                Else
                    Return Smeta.SmetaRULimitFormula(XObject.@Formula).Replace(",", ".")
                End If
            End If
        Catch
        End Try
        Return ""
    End Function

    ReadOnly Property SmetaRUValue As String
        Get
            Try
                If AsIndex Then
                    ' Index-like elements prefer their Formula attribute as the multiplier;
                    ' without one they fall back to Value.
                    Dim result As String = XObject.@Formula
                    If result IsNot Nothing Then Return result.Replace(",", ".")
                End If
                If CalcType = eCalcType.ePercentKf Then
                    ' A percent coefficient becomes a multiplier: Value "20" gives 1.2. CDbl and
                    ' ToString use the current culture, so any decimal comma is turned into a dot
                    ' afterwards.
                    Return ((1 + CDbl(XObject.@Value) / 100).ToString).Replace(",", ".")
                Else
                    Return XObject.@Value.Replace(",", ".")
                End If
            Catch
            End Try
            ' Any failure, such as a missing Value, returns the integer 0, which the String
            ' property turns into "0"; Formula and ValueCaption treat that as "use the formula".
            Return 0
        End Get
    End Property

    Private ReadOnly Property SmetaRUAVAR As String
        Get
            If XObject.@Identifier IsNot Nothing Then
                Return XObject.@Identifier
            Else
                ' Without an Identifier the variable name is Нач followed by the entry number,
                ' e.g. Нач4.
                Return "Нач" & LastNumber
            End If
        End Get
    End Property

    Private ReadOnly Property SmetaRUAPRINT As Integer
        Get
            Try
                ' HideZero in Options sets APRINT to 1; anything else, including no Options, gives
                ' 0.
                If XObject.@Options.Contains("HideZero") Then
                    Return 1
                End If
            Catch
            End Try
            Return 0
        End Get
    End Property


    Property Value As String Implements ISRUReplace.Value
        Get
            Try
                ' Identifiers are upper-cased; a missing one makes ToUpper fail, so Nothing is
                ' returned.
                Return XObject.@Identifier.ToUpper
            Catch
            End Try
            Return Nothing
        End Get
        Set(value As String)
        End Set
    End Property

    Property ReplaceValue As String Implements ISRUReplace.ReplaceValue
        Get
            ' Same {I<CurId>} token form that AsSmetaRUUserItogs writes into its formulas.
            Return "{I" & CurId & "}"
        End Get
        Set(value As String)
        End Set
    End Property
    Private ReadOnly Property ISRUReplace_Formula() As String Implements ISRUReplace.Formula
        Get
            Return "{I" & CurId & "}"
        End Get
    End Property
    Private Function ValueCaption() As String
        ' With no usable value the raw Formula text is shown in the entry name; percents get a
        ' trailing % sign.
        If (SmetaRUValue = "" Or SmetaRUValue = "0") AndAlso XObject.@Formula IsNot Nothing Then
            Return XObject.@Formula
        ElseIf CalcType = eCalcType.ePercent Then
            Return $"{SmetaRUValue}%"
        Else
            Return $"{SmetaRUValue}"
        End If
    End Function
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim ISRUOther As ISRUReplace = DirectCast(obj, ISRUReplace)
        ' Orders by identifier length only, so both objects need a non-Nothing Value.
        Return Me.Value.Length.CompareTo(ISRUOther.Value.Length)
    End Function
End Class
