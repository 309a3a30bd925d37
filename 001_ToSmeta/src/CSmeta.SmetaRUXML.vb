' Builds the export XML for a cost estimate from a template, in two variants: one built from
' GetXMLTempl with Itogs, and one from GetXMLTempl with the Res suffix, which also uses ItogsRes
' and stamps the object name. Each build writes precision and overhead settings, then appends
' variables and chapters, then writes user totals twice, first to the structure-level Itogs and
' then to the object-level Itogs. GetIdfs and GetVars run before VariableList and IdentifierList are
' read, and SRUFormulaReplace must be filled before GetStandartItogs copies it. Option Compare
' Text makes the string comparisons below case-insensitive.
Option Compare Text


Partial Public Class CSmeta

    ''' <summary>
    ''' Reads are forwarded to AsSmetaRUXML; assignments are discarded.
    ''' </summary>
    Private Property AsAtomXML As XDocument
        Get
            Return AsSmetaRUXML
        End Get
        Set

        End Set
    End Property

    ''' <summary>
    ''' Reads are forwarded to AsSmetaRUXMLRes; assignments are discarded.
    ''' </summary>
    Private Property AsAtomXMLRes As XDocument
        Get
            Return AsSmetaRUXMLRes
        End Get
        Set

        End Set
    End Property

    ''' <summary>
    ''' Differs from AsSmetaRUXML only in template, name stamping, StructElemRRes chapters and
    ''' ItogsRes totals; its setter stores nothing.
    ''' </summary>
    Private Property AsSmetaRUXMLRes As XDocument
        Get
            If XSmetaSRU IsNot Nothing Then Return XSmetaSRU

            Dim ds As XDocument = GetXMLTemplRes()
            Dim SRObjs = ds.Elements("Document").Elements("Object") _
            .Select(Function(x) x)
            ' Single throws unless the template has exactly one Document/Object element.
            SRObjs.Single.SetAttributeValue("FullName", Name)
            Dim ObjStructs = SRObjs.Elements("ObjStructElems").Elements("ObjStructElemLS") _
               .Select(Function(X) X)
            ObjStructs.Single.SetAttributeValue("FULLNAME", Name)

            Dim StructElems = SRObjs.Elements("StructElems").Elements("StructElemLS") _
              .Select(Function(X) X)
            Dim Obj_Params = SRObjs.Elements("Obj_Params").Select(Function(FIO) FIO)

            ' RoundPos goes straight into the PRECIT precision field.
            Obj_Params.Elements("CalcParams").Elements("PRECIT").Single.Value = RoundPos

            ' Only the Mat and Smart block rounding modes produce a note; any other mode is
            ' carried over silently.
            Select Case BlockRoundMode
                Case "Mat"
                    Log = "Обработка погрешности округления ""Отностить разницу на материалы"" изменена на ""Всегда рассчитывать ПЗ через сумму составляющих"""
                Case "Smart"
                    Log = "Обработка погрешности округления ""Интеллектуальный алгоритм"" изменена на ""Всегда рассчитывать ПЗ через сумму составляющих"""
            End Select
            If "SignDigitsPreserveInt" = MatRoundMode Then
                Log = "Округление рассчитанного расхода материалов ""По количеству значащих цифр"" может давать существенное расхождение."
            End If


            ' Zero or negative values leave the template value; otherwise VALUE is set on the
            ' first VAR_ITOG of the first Var whose VARC matches NRSPOK.
            If SmetaRUNRSPOKR > 0 Then
                Obj_Params.Elements("TR").Elements("Vars").Elements("Var").Where(Function(x) x.Attribute("VARC").Value = "NRSPOK").First.Elements("VAR_ITOG").First.SetAttributeValue("VALUE", SmetaRUNRSPOKR)
            End If

            ' Entries of an earlier build are dropped first; the fixed text replacements stay.
            SRUFormulaReplace.RemoveAll(Function(r) TypeOf r IsNot CReplace)
            GetIdfs()
            GetVars()
            ' Variables and identifiers are pooled before sorting, so their final order follows
            ' ISRUReplace's comparison, not insertion order.
            SRUFormulaReplace.AddRange(VariableList)
            SRUFormulaReplace.AddRange(IdentifierList)
            SRUFormulaReplace.Sort()

            For Each var In VariableList
                StructElems.Single.Elements("LVars").Single.Add(var.AsSmetaRULVar)
            Next
            ' Each chapter is added to the object structure and to the structure elements in the
            ' same loop, so both keep the same chapter order.
            For Each Chapter In Chapters
                ObjStructs.Single.Add(Chapter.AsSmetaRUObjStructElemR)
                StructElems.Single.Add(Chapter.AsSmetaRUStructElemRRes)
            Next

            Dim Itogslist = ItogsRes

            SRULimitReplace.Clear()
            SRULimitReplace.AddRange(VariableList)
            SRULimitReplace.AddRange(SRUtoGStandardItogs)
            ' Standard totals come from the structure-level Itogs here and from the object-level
            ' Itogs in the second pass.
            SRULimitReplace.AddRange(GetStandartItogs(StructElems.Elements("Itogs").Single))
            ' Only totals with a non-null Value become replacement entries, but the loop below
            ' writes every total.
            SRULimitReplace.AddRange(Itogslist.Where(Function(Ci) Ci.Value IsNot Nothing).ToList)
            SRULimitReplace.Sort()

            For Each item In Itogslist
                item.AsSmetaRUUserItogs(StructElems.Elements("Itogs").Single)
            Next

            ' The list is cleared rather than appended to, so the second pass sees no standard
            ' totals left from the structure level.
            Itogslist = ItogsRes
            SRULimitReplace.Clear()
            SRULimitReplace.AddRange(VariableList)
            SRULimitReplace.AddRange(SRUtoGStandardItogs)
            SRULimitReplace.AddRange(GetStandartItogs(SRObjs.Elements("Itogs").Single))
            SRULimitReplace.AddRange(Itogslist.Where(Function(Ci) Ci.Value IsNot Nothing).ToList)
            SRULimitReplace.Sort()
            For Each item In Itogslist
                item.AsSmetaRUUserItogs(SRObjs.Elements("Itogs").Single)
            Next

            Return ds
        End Get

        Set(value As XDocument)

        End Set
    End Property

    Private Property AsSmetaRUXML As XDocument
        Get
            If XSmetaSRU IsNot Nothing Then Return XSmetaSRU

            Dim ds As XDocument = GetXMLTempl()
            Dim SRObjs = ds.Elements("Document").Elements("Object") _
                     .Select(Function(x) x)
            Dim ObjStructs = SRObjs.Elements("ObjStructElems").Elements("ObjStructElemLS") _
                   .Select(Function(X) X)
            Dim StructElems = SRObjs.Elements("StructElems").Elements("StructElemLS") _
                   .Select(Function(X) X)
            Dim Obj_Params = SRObjs.Elements("Obj_Params").Select(Function(FIO) FIO)

            Obj_Params.Elements("CalcParams").Elements("PRECIT").Single.Value = RoundPos

            Select Case BlockRoundMode
                Case "Mat"
                    Log = "Обработка погрешности округления ""Отностить разницу на материалы"" изменена на ""Всегда рассчитывать ПЗ через сумму составляющих"""
                Case "Smart"
                    Log = "Обработка погрешности округления ""Интеллектуальный алгоритм"" изменена на ""Всегда рассчитывать ПЗ через сумму составляющих"""
            End Select
            If "SignDigitsPreserveInt" = MatRoundMode Then
                Log = "Округление рассчитанного расхода материалов ""По количеству значащих цифр"" может давать существенное расхождение."
            End If


            If SmetaRUNRSPOKR > 0 Then
                Obj_Params.Elements("TR").Elements("Vars").Elements("Var").Where(Function(x) x.Attribute("VARC").Value = "NRSPOK").First.Elements("VAR_ITOG").First.SetAttributeValue("VALUE", SmetaRUNRSPOKR)
            End If

            ' Entries of an earlier build are dropped first; the fixed text replacements stay.
            SRUFormulaReplace.RemoveAll(Function(r) TypeOf r IsNot CReplace)
            GetIdfs()
            GetVars()
            SRUFormulaReplace.AddRange(VariableList)
            SRUFormulaReplace.AddRange(IdentifierList)
            SRUFormulaReplace.Sort()

            For Each var In VariableList
                StructElems.Single.Elements("LVars").Single.Add(var.AsSmetaRULVar)
            Next
            For Each Chapter In Chapters
                ObjStructs.Single.Add(Chapter.AsSmetaRUObjStructElemR)
                StructElems.Single.Add(Chapter.AsSmetaRUStructElemR)
            Next

            Dim Itogslist = Itogs

            SRULimitReplace.Clear()
            SRULimitReplace.AddRange(VariableList)
            SRULimitReplace.AddRange(SRUtoGStandardItogs)
            ' Same replacement order as the Res variant: variables, fixed standard-total
            ' replacements, then standard and user totals for this level.
            SRULimitReplace.AddRange(GetStandartItogs(StructElems.Elements("Itogs").Single))
            SRULimitReplace.AddRange(Itogslist.Where(Function(Ci) Ci.Value IsNot Nothing).ToList)
            SRULimitReplace.Sort()

            For Each item In Itogslist
                item.AsSmetaRUUserItogs(StructElems.Elements("Itogs").Single)
            Next

            Itogslist = Itogs
            SRULimitReplace.Clear()
            SRULimitReplace.AddRange(VariableList)
            SRULimitReplace.AddRange(SRUtoGStandardItogs)
            SRULimitReplace.AddRange(GetStandartItogs(SRObjs.Elements("Itogs").Single))
            SRULimitReplace.AddRange(Itogslist.Where(Function(Ci) Ci.Value IsNot Nothing).ToList)
            SRULimitReplace.Sort()
            For Each item In Itogslist
                item.AsSmetaRUUserItogs(SRObjs.Elements("Itogs").Single)
            Next

            Return ds
        End Get

        Set(value As XDocument)
            ' Once assigned, every later read of either export returns this document instead of
            ' building one.
            XSmetaSRU = value
        End Set
    End Property


    ''' <summary>
    ''' Copies SRUFormulaReplace, then adds one CReplace per StandartItog element, mapping its AVAR
    ''' to "{I" &amp; ID &amp; "}"; for example, ID 7 gives "{I7}". An Itogs element with no
    ''' StandartItog children returns just the copied formula entries.
    ''' </summary>
    Private Function GetStandartItogs(XItogs As XElement) As List(Of ISRUReplace)
        Dim vars As New List(Of ISRUReplace)
        vars.AddRange(SRUFormulaReplace)
        Dim itts = From t In XItogs.Elements("StandartItog") Select t.ToStandartItog
        For Each it In itts
            vars.Add(New CReplace With {
                .Value = it.AVAR,
                .ReplaceValue = "{I" & it.ID & "}"
            })
        Next

        Return vars

    End Function

    ''' <summary>
    ''' Returns one of two fixed codes, chosen by a case-insensitive match of GNrspFile against a
    ''' single method name; any other value gets the second code.
    ''' </summary>
    Friend ReadOnly Property SmetaRUVC As String
        Get
            If GNrspFile = "НРСП Методика 2020" Then
                Return "53818759"
            Else
                Return "38239216"
            End If
        End Get
    End Property
End Class
