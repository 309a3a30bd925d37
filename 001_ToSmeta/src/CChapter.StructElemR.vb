' Builds a new StructElemR tree for the current chapter, keyed by ChID. The tree holds an empty
' Positions element, then an Itogs element with an empty DynamicItogs and 26 StandartItog rows
' whose ITOG and CALC_INFO amounts are all the text "0". The function reads Module1.Smeta.MtsnMode
' once and takes one of two branches. Both branches add the rows in the same order with the same
' NUMBER, AVAR and NAME values. In the MtsnMode branch each row gets two CostLevel_Itog children,
' keyed by SmetaRUVC and then SmetaRUVC2; in the other branch each row gets one, keyed by
' SmetaRUVC, and row IDs come from GetId in row order.
Imports System.Xml.Linq
Partial Class CChapter
  ''' <summary>
  ''' Takes no arguments and returns a new element that has no parent, so the caller must attach it.
  ''' Every node is created anew on each call, so two calls give independent trees and editing one
  ''' result cannot change another. The size of the result is fixed. With StructElemR, Positions,
  ''' Itogs and DynamicItogs as four skeleton elements, MtsnMode gives 26 rows of 17 elements plus
  ''' 4, which is 446 elements. The other mode gives 26 rows of 14 elements plus 4, which is 368.
  ''' </summary>
  Private Function GetSmetaRUStructElemR() As XElement ' станд итоги
    ' MtsnMode is read only here, so the whole tree follows one mode even if the flag changes
    ' later. In this branch a row has 8 direct children: two cost levels, ATYPE, NUMBER, VID,
    ' APRINT, NOTE and PRECIS. It has 17 elements in all: the row itself, 2 cost levels, their 4
    ' amount elements, the 6 later children and the 4 children of VID.
    If Module1.Smeta.MtsnMode Then
      ' ChID becomes the only attribute of StructElemR. The XAttribute constructor throws
      ' ArgumentNullException for a Nothing value, so if ChID is Nothing the call fails here
      ' before any row is built. The same holds for each GetId result and each cost-level ID read
      ' further down.
      Dim StructElemR = New XElement("StructElemR")
      StructElemR.Add(New XAttribute("ID", ChID))
      ' Positions is added empty and before Itogs. Add always appends, so the child order is
      ' Positions then Itogs, and moving this line below the With block would reverse that order
      ' in the output. Having no content, it serializes as a self-closing tag.
      StructElemR.Add(New XElement("Positions"))
      ' Inside this With, a leading dot means StructElemR, but the nested With Itogs, With si,
      ' With cl and With vid blocks each rebind it. Only the .Add(Itogs) after End With of Itogs
      ' reaches StructElemR. Any new line that starts with a dot lands in whichever element the
      ' innermost open With names.
      With StructElemR
        ' Itogs gets all of its rows first and is attached to StructElemR only at the end of this
        ' block. LINQ to XML nodes stay editable after they are attached, so attaching it earlier
        ' would produce the same tree.
        Dim Itogs = New XElement("Itogs")
        ' DynamicItogs goes in first and stays empty, which shifts every standard row by one. Row
        ' n sits at zero-based child index n of Itogs: row 1 is at index 1, row 26 is at index 26,
        ' and Itogs ends with 27 children.
        Itogs.Add(New XElement("DynamicItogs"))
        With Itogs
          ' si is declared once here and reassigned for each later row, while cl and vid are
          ' declared again inside every With si block. That is legal because each With block opens
          ' its own scope. Reassigning si after .Add(si) does not remove the earlier row from
          ' Itogs, because the tree holds its own reference to it.
          Dim si = New XElement("StandartItog")
          ' GetId is evaluated once per row, 26 times per call of this function, in row order 1 to
          ' 26, so the IDs the rows receive follow that order. Two rows share an ID only if GetId
          ' yields the same value twice.
          si.Add(New XAttribute("ID", GetId)) ' 1
          ' Attributes appear on the element in the order they are added: ID, then AVAR, then
          ' NAME. A reader that relies on attribute order in the serialized text sees exactly this
          ' sequence in every row of both branches.
          si.Add(New XAttribute("AVAR", "ПЗ"))
          si.Add(New XAttribute("NAME", "Прямые затраты"))
          With si
            ' The first cost level is keyed by SmetaRUVC. It is the one cost-level entry that both
            ' branches write, so a reader that looks only for the SmetaRUVC level finds it in
            ' either mode, always as the first child of the row.
            Dim cl = New XElement("CostLevel_Itog")
            ' SmetaRUVC is read afresh for each row, 26 times per call. All rows carry the same
            ' value because nothing in this function changes it between reads.
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              ' Both amounts are fixed strings, so every row starts at zero whatever the chapter
              ' contains, and no number formatting or culture setting affects the text. ITOG comes
              ' before CALC_INFO inside every cost level.
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            ' After End With of cl, the innermost open With is si, so this .Add puts the cost
            ' level into the row as its first child.
            .Add(cl)

            ' cl is reused for the second cost level. The first element is already held by si, so
            ' reassigning the variable does not detach it. New XElement gives two separate nodes,
            ' in the order SmetaRUVC, then SmetaRUVC2.
            cl = New XElement("CostLevel_Itog")
            ' SmetaRUVC2 is read only in this branch, once per row. Its value is used as given: if
            ' it equals SmetaRUVC, the row simply carries two CostLevel_Itog elements with equal
            ' ID attributes, which XML permits because the attributes sit on different elements.
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            ' ATYPE and NUMBER follow the cost levels. NUMBER restates the row position, here 1,
            ' but the ATYPE codes do not follow that position: row 2 has 202, row 3 has 222 and
            ' row 8 has 216. Neither value can be derived from the other, so both are literals
            ' that must be kept in step by hand.
            .Add(New XElement("ATYPE", "201"))
            .Add(New XElement("NUMBER", "1"))
            ' VID is built in full before it is appended after NUMBER. Its four children are NAME,
            ' DESCR, IS_SYSTEM and FACTOR_TYPE in that order in every row, and IS_SYSTEM is "1" in
            ' all 52 rows across both branches.
            Dim vid = New XElement("VID")
            With vid
              ' VID NAME repeats the row's AVAR code, and VID DESCR repeats its NAME attribute.
              ' These are separate literals typed twice, not values copied from the attributes, so
              ' editing one leaves the other unchanged.
              .Add(New XElement("NAME", "ПЗ"))
              .Add(New XElement("DESCR", "Прямые затраты"))
              .Add(New XElement("IS_SYSTEM", "1"))
              ' FACTOR_TYPE is "0" here and in every row except 21 and 22, which write "1" in both
              ' branches.
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            ' VID is appended after NUMBER and before APRINT, which makes it the fifth child of
            ' the row in this branch.
            .Add(vid)
            ' The closing children come in a fixed order: APRINT, then NOTE, then PRECIS. APRINT
            ' is "3" in every row of both branches.
            .Add(New XElement("APRINT", "3"))
            ' NOTE is created without content, so it serializes as a self-closing tag in every
            ' row.
            .Add(New XElement("NOTE"))
            ' PRECIS is the eighth and last child of the row here. It is "2" in every row except
            ' 21 and 22, where it is "-1".
            .Add(New XElement("PRECIS", "2"))
          End With
          ' Outside With si the dot refers to Itogs again, so this line appends the finished row
          ' as the next child. Without it the row would be built and then discarded, although
          ' GetId would still have been called for it.
          .Add(si)

          ' Each row runs from si = New XElement to .Add(si) and shares only the variable si with
          ' its neighbours, so a row can be moved or dropped as one block. NUMBER is a literal,
          ' though, so every later row would need renumbering, and the matching block in the other
          ' branch would have to change too.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 2
          si.Add(New XAttribute("AVAR", "СтМатОб"))
          si.Add(New XAttribute("NAME", "Стоимость материальных ресурсов (всего)"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "202"))
            .Add(New XElement("NUMBER", "2"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатОб"))
              .Add(New XElement("DESCR", "Стоимость материальных ресурсов (всего)"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 3 and 4 carry ATYPE 222 and 225. These fall outside the 201 to 211 run used by
          ' rows 1, 2, 11, 13, 14 and 20 to 25, another case where ATYPE order and row order are
          ' independent.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 3
          si.Add(New XAttribute("AVAR", "СтМатОбЗак"))
          si.Add(New XAttribute("NAME", "Стоимость материалов и оборудования заказчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "222"))
            .Add(New XElement("NUMBER", "3"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатОбЗак"))
              .Add(New XElement("DESCR", "Стоимость материалов и оборудования заказчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 4
          si.Add(New XAttribute("AVAR", "СтМатОбПод"))
          si.Add(New XAttribute("NAME", "Стоимость материалов и оборудования подрядчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "225"))
            .Add(New XElement("NUMBER", "4"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатОбПод"))
              .Add(New XElement("DESCR", "Стоимость материалов и оборудования подрядчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Going by their NAME attributes, rows 5 to 7 give a total, a customer share and a
          ' contractor share for materials alone, as rows 2 to 4 do for materials and equipment,
          ' and rows 8 to 10 do the same for equipment. Every one is an independent zero row: no
          ' sum is computed between them here.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 5
          si.Add(New XAttribute("AVAR", "СтМат"))
          si.Add(New XAttribute("NAME", "Стоимость материалов (всего)"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "226"))
            .Add(New XElement("NUMBER", "5"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМат"))
              .Add(New XElement("DESCR", "Стоимость материалов (всего)"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 6
          si.Add(New XAttribute("AVAR", "СтМатЗак"))
          si.Add(New XAttribute("NAME", "Стоимость материалов заказчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "227"))
            .Add(New XElement("NUMBER", "6"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатЗак"))
              .Add(New XElement("DESCR", "Стоимость материалов заказчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 7
          si.Add(New XAttribute("AVAR", "СтМатПод"))
          si.Add(New XAttribute("NAME", "Стоимость материалов подрядчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "228"))
            .Add(New XElement("NUMBER", "7"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатПод"))
              .Add(New XElement("DESCR", "Стоимость материалов подрядчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 8 carries ATYPE 216. That code falls between row 17's 215 and row 18's 217, so
          ' neighbouring codes can belong to rows far apart in the list.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 8
          si.Add(New XAttribute("AVAR", "Оборуд"))
          si.Add(New XAttribute("NAME", "Стоимость оборудования (всего)"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "216"))
            .Add(New XElement("NUMBER", "8"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Оборуд"))
              .Add(New XElement("DESCR", "Стоимость оборудования (всего)"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 9
          si.Add(New XAttribute("AVAR", "ОборудЗак"))
          si.Add(New XAttribute("NAME", "Стоимость оборудования заказчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "223"))
            .Add(New XElement("NUMBER", "9"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОборудЗак"))
              .Add(New XElement("DESCR", "Стоимость оборудования заказчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 10
          si.Add(New XAttribute("AVAR", "ОборудПод"))
          si.Add(New XAttribute("NAME", "Стоимость оборудования подрядчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "229"))
            .Add(New XElement("NUMBER", "10"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОборудПод"))
              .Add(New XElement("DESCR", "Стоимость оборудования подрядчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 11 writes different text to its NAME attribute and to its VID DESCR. They are
          ' separate literals, so a wording change has to be made in both places and again in the
          ' other branch. Rows 13, 14 and 23 follow the same pattern.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 11
          si.Add(New XAttribute("AVAR", "ЭММ"))
          si.Add(New XAttribute("NAME", "Эксплуатация машин"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            ' ATYPE 203 continues the 201 to 211 run that rows 1 and 2 begin. Row 13 takes 204 and
            ' row 14 takes 205.
            .Add(New XElement("ATYPE", "203"))
            .Add(New XElement("NUMBER", "11"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ЭММ"))
              .Add(New XElement("DESCR", "Эксплуатация машин и механизмов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 12, 15 and 19 cite ТСН-2001.16 in their names. They take ATYPE 231, 232 and 230,
          ' the three highest codes in the list, even though they sit in the middle of the row
          ' order.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 12
          si.Add(New XAttribute("AVAR", "ЭММсНРиСП"))
          si.Add(New XAttribute("NAME", "Эксплуатация машин по ТСН-2001.16"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "231"))
            .Add(New XElement("NUMBER", "12"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ЭММсНРиСП"))
              .Add(New XElement("DESCR", "Эксплуатация машин по ТСН-2001.16"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 13
          si.Add(New XAttribute("AVAR", "ЗПМ"))
          si.Add(New XAttribute("NAME", "ЗП машинистов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "204"))
            .Add(New XElement("NUMBER", "13"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ЗПМ"))
              .Add(New XElement("DESCR", "Зарплата машинистов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 14
          si.Add(New XAttribute("AVAR", "ОЗП"))
          si.Add(New XAttribute("NAME", "Основная ЗП рабочих"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "205"))
            .Add(New XElement("NUMBER", "14"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОЗП"))
              .Add(New XElement("DESCR", "Основная заработная плата"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 15
          si.Add(New XAttribute("AVAR", "ОЗПсНРиСП"))
          si.Add(New XAttribute("NAME", "Основная ЗП рабочих по ТСН-2001.16"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "232"))
            .Add(New XElement("NUMBER", "15"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОЗПсНРиСП"))
              .Add(New XElement("DESCR", "Основная ЗП рабочих по ТСН-2001.16"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 16, 17 and 18 are named as work totals that include НР and СП. They take ATYPE
          ' 214, 215 and 217 and NUMBER 16 to 18.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 16
          si.Add(New XAttribute("AVAR", "Строит"))
          si.Add(New XAttribute("NAME", "Строительные работы с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "214"))
            .Add(New XElement("NUMBER", "16"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Строит"))
              .Add(New XElement("DESCR", "Строительные работы с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 17
          si.Add(New XAttribute("AVAR", "Монтаж"))
          si.Add(New XAttribute("NAME", "Монтажные работы с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "215"))
            .Add(New XElement("NUMBER", "17"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Монтажн"))
              .Add(New XElement("DESCR", "Монтажные работы с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 18
          si.Add(New XAttribute("AVAR", "Прочие"))
          si.Add(New XAttribute("NAME", "Прочие работы с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "217"))
            .Add(New XElement("NUMBER", "18"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Прочие"))
              .Add(New XElement("DESCR", "Прочие работы с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 19
          si.Add(New XAttribute("AVAR", "ПрочиеЗатр"))
          si.Add(New XAttribute("NAME", "Прочие затраты по ТСН-2001.16"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            ' ATYPE 230 places row 19 with rows 12 and 15 among the three highest codes, although
            ' it is the nineteenth row.
            .Add(New XElement("ATYPE", "230"))
            .Add(New XElement("NUMBER", "19"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ПрочиеЗатр"))
              .Add(New XElement("DESCR", "Прочие затраты по ТСН-2001.16"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 20
          si.Add(New XAttribute("AVAR", "ВозврМат"))
          si.Add(New XAttribute("NAME", "Возврат материалов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            ' Row 20 takes ATYPE 206, the code right after row 14's 205, even though five rows lie
            ' between them in the list.
            .Add(New XElement("ATYPE", "206"))
            .Add(New XElement("NUMBER", "20"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ВозврМат"))
              .Add(New XElement("DESCR", "Возврат материалов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 21 is added with the same zero amounts as every other row. Together with row 22,
          ' it is one of the two rows whose VID FACTOR_TYPE is "1" and whose PRECIS is "-1".
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 21
          si.Add(New XAttribute("AVAR", "ТрудСтр"))
          si.Add(New XAttribute("NAME", "Трудозатраты строителей"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "207"))
            .Add(New XElement("NUMBER", "21"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ТрудСтр"))
              .Add(New XElement("DESCR", "Трудозатраты строителей"))
              .Add(New XElement("IS_SYSTEM", "1"))
              ' This is one of four FACTOR_TYPE "1" values in the function, two in each branch,
              ' all of them in rows 21 and 22.
              .Add(New XElement("FACTOR_TYPE", "1"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            ' "-1" is written as a string, like every other value here, so no numeric conversion
            ' or formatting happens. It appears as PRECIS only in rows 21 and 22.
            .Add(New XElement("PRECIS", "-1"))
          End With
          .Add(si)

          ' Row 22 pairs with row 21, keeping FACTOR_TYPE "1" and PRECIS "-1". If only one of the
          ' pair is edited, or the matching rows in the other branch are left unchanged, the rows
          ' stop matching.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 22
          si.Add(New XAttribute("AVAR", "ТрудМаш"))
          si.Add(New XAttribute("NAME", "Трудозатраты машинистов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "208"))
            .Add(New XElement("NUMBER", "22"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ТрудМаш"))
              .Add(New XElement("DESCR", "Трудозатраты машинистов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "1"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "-1"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 23
          si.Add(New XAttribute("AVAR", "ТранспМат"))
          si.Add(New XAttribute("NAME", "Транспорт материалов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "209"))
            .Add(New XElement("NUMBER", "23"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ТранспМат"))
              .Add(New XElement("DESCR", "Стоимость транспорта материалов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 24 and 25 are written as plain zero rows like the rest. Nothing here derives
          ' their amounts from row 14 or from any other row.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 24
          si.Add(New XAttribute("AVAR", "НР"))
          si.Add(New XAttribute("NAME", "Накладные расходы"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "210"))
            .Add(New XElement("NUMBER", "24"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "НР"))
              .Add(New XElement("DESCR", "Накладные расходы"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 25
          si.Add(New XAttribute("AVAR", "СмПриб"))
          si.Add(New XAttribute("NAME", "Сметная прибыль"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "211"))
            .Add(New XElement("NUMBER", "25"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СмПриб"))
              .Add(New XElement("DESCR", "Сметная прибыль"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 26 is the last child of Itogs, at index 26. Its ITOG is "0" as well, because no
          ' step in this function sums the other rows.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 26
          si.Add(New XAttribute("AVAR", "Всего"))
          si.Add(New XAttribute("NAME", "Всего с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC2))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            ' ATYPE 224 for row 26 sits among 222, 223 and 225, the codes of rows 3, 9 and 4.
            .Add(New XElement("ATYPE", "224"))
            ' NUMBER 26 equals the row count. A row added after this one would take NUMBER 27 in
            ' both branches.
            .Add(New XElement("NUMBER", "26"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Всего"))
              .Add(New XElement("DESCR", "Всего с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)
        End With
        ' This is the one .Add inside With StructElemR itself, so Itogs becomes the second and
        ' last child, after Positions.
        .Add(Itogs)
      End With
      ' Returning from inside the If ends the call, so the Else block runs only when MtsnMode is
      ' False.
      Return StructElemR
    Else
      ' This branch builds the same skeleton and the 26 rows in the same order, with matching
      ' NUMBER, AVAR and NAME values. Each row here has one CostLevel_Itog keyed by SmetaRUVC,
      ' which gives 7 direct children and 14 elements per row. SmetaRUVC2 is never read in this
      ' branch, so its value has no effect in this mode.
      Dim StructElemR = New XElement("StructElemR")
      ' As in the other branch, ChID is the only attribute of StructElemR, and a Nothing value
      ' would make the XAttribute constructor throw.
      StructElemR.Add(New XAttribute("ID", ChID))
      StructElemR.Add(New XElement("Positions"))
      With StructElemR
        Dim Itogs = New XElement("Itogs")
        ' DynamicItogs again comes first and empty, so row n is still at index n of Itogs and rows
        ' can be located by index in the same way in both modes.
        Itogs.Add(New XElement("DynamicItogs"))
        With Itogs
          ' si, cl and vid are scoped as in the first branch: si is reassigned for each row, while
          ' cl and vid are local to each With si block.
          Dim si = New XElement("StandartItog")
          ' GetId is again called once per row, so every call of this function calls GetId exactly
          ' 26 times, whichever branch runs.
          si.Add(New XAttribute("ID", GetId)) ' 1
          si.Add(New XAttribute("AVAR", "ПЗ"))
          si.Add(New XAttribute("NAME", "Прямые затраты"))
          With si
            ' The single cost level is keyed by SmetaRUVC, matching the first of the two levels
            ' that the other branch writes for each row.
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            ' With no second cost level, ATYPE follows this one directly, making it the row's
            ' second child here but its third in the other branch.
            .Add(cl)

            .Add(New XElement("ATYPE", "201"))
            .Add(New XElement("NUMBER", "1"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ПЗ"))
              .Add(New XElement("DESCR", "Прямые затраты"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            ' VID is the fourth child of the row in this branch, one position earlier than in the
            ' MtsnMode rows.
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            ' PRECIS is the seventh and last child of each row in this branch.
            .Add(New XElement("PRECIS", "2"))
          End With
          ' Once With si closes, .Add(si) appends to Itogs, as in the first branch.
          .Add(si)

          ' Each row from here on repeats the row-1 block with a single cost level. The branches
          ' share no helper, so any change to a row in the first branch needs the matching change
          ' here.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 2
          si.Add(New XAttribute("AVAR", "СтМатОб"))
          si.Add(New XAttribute("NAME", "Стоимость материальных ресурсов (всего)"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "202"))
            .Add(New XElement("NUMBER", "2"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатОб"))
              .Add(New XElement("DESCR", "Стоимость материальных ресурсов (всего)"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 3
          si.Add(New XAttribute("AVAR", "СтМатОбЗак"))
          si.Add(New XAttribute("NAME", "Стоимость материалов и оборудования заказчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "222"))
            .Add(New XElement("NUMBER", "3"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатОбЗак"))
              .Add(New XElement("DESCR", "Стоимость материалов и оборудования заказчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 4
          si.Add(New XAttribute("AVAR", "СтМатОбПод"))
          si.Add(New XAttribute("NAME", "Стоимость материалов и оборудования подрядчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "225"))
            .Add(New XElement("NUMBER", "4"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатОбПод"))
              .Add(New XElement("DESCR", "Стоимость материалов и оборудования подрядчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 5 to 10 follow the same split as in the first branch, with NUMBER 5 to 10 and
          ' ATYPE 226, 227, 228, 216, 223 and 229.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 5
          si.Add(New XAttribute("AVAR", "СтМат"))
          si.Add(New XAttribute("NAME", "Стоимость материалов (всего)"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "226"))
            .Add(New XElement("NUMBER", "5"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМат"))
              .Add(New XElement("DESCR", "Стоимость материалов (всего)"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 6
          si.Add(New XAttribute("AVAR", "СтМатЗак"))
          si.Add(New XAttribute("NAME", "Стоимость материалов заказчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "227"))
            .Add(New XElement("NUMBER", "6"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатЗак"))
              .Add(New XElement("DESCR", "Стоимость материалов заказчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 7
          si.Add(New XAttribute("AVAR", "СтМатПод"))
          si.Add(New XAttribute("NAME", "Стоимость материалов подрядчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "228"))
            .Add(New XElement("NUMBER", "7"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СтМатПод"))
              .Add(New XElement("DESCR", "Стоимость материалов подрядчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 8
          si.Add(New XAttribute("AVAR", "Оборуд"))
          si.Add(New XAttribute("NAME", "Стоимость оборудования (всего)"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "216"))
            .Add(New XElement("NUMBER", "8"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Оборуд"))
              .Add(New XElement("DESCR", "Стоимость оборудования (всего)"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 9
          si.Add(New XAttribute("AVAR", "ОборудЗак"))
          si.Add(New XAttribute("NAME", "Стоимость оборудования заказчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "223"))
            .Add(New XElement("NUMBER", "9"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОборудЗак"))
              .Add(New XElement("DESCR", "Стоимость оборудования заказчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 10
          si.Add(New XAttribute("AVAR", "ОборудПод"))
          si.Add(New XAttribute("NAME", "Стоимость оборудования подрядчика"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "229"))
            .Add(New XElement("NUMBER", "10"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОборудПод"))
              .Add(New XElement("DESCR", "Стоимость оборудования подрядчика"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 11's NAME attribute and VID DESCR differ here as well, since both are again
          ' separate literals.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 11
          si.Add(New XAttribute("AVAR", "ЭММ"))
          si.Add(New XAttribute("NAME", "Эксплуатация машин"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "203"))
            .Add(New XElement("NUMBER", "11"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ЭММ"))
              .Add(New XElement("DESCR", "Эксплуатация машин и механизмов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 12
          si.Add(New XAttribute("AVAR", "ЭММсНРиСП"))
          si.Add(New XAttribute("NAME", "Эксплуатация машин по ТСН-2001.16"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "231"))
            .Add(New XElement("NUMBER", "12"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ЭММсНРиСП"))
              .Add(New XElement("DESCR", "Эксплуатация машин по ТСН-2001.16"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 13 and 14 keep ATYPE 204 and 205, and their NAME attributes again differ from
          ' their VID DESCR texts.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 13
          si.Add(New XAttribute("AVAR", "ЗПМ"))
          si.Add(New XAttribute("NAME", "ЗП машинистов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "204"))
            .Add(New XElement("NUMBER", "13"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ЗПМ"))
              .Add(New XElement("DESCR", "Зарплата машинистов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 14
          si.Add(New XAttribute("AVAR", "ОЗП"))
          si.Add(New XAttribute("NAME", "Основная ЗП рабочих"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "205"))
            .Add(New XElement("NUMBER", "14"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОЗП"))
              .Add(New XElement("DESCR", "Основная заработная плата"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 15
          si.Add(New XAttribute("AVAR", "ОЗПсНРиСП"))
          si.Add(New XAttribute("NAME", "Основная ЗП рабочих по ТСН-2001.16"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "232"))
            .Add(New XElement("NUMBER", "15"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ОЗПсНРиСП"))
              .Add(New XElement("DESCR", "Основная ЗП рабочих по ТСН-2001.16"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 16 to 18 keep ATYPE 214, 215 and 217 and NUMBER 16 to 18, as in the first branch.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 16
          si.Add(New XAttribute("AVAR", "Строит"))
          si.Add(New XAttribute("NAME", "Строительные работы с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "214"))
            .Add(New XElement("NUMBER", "16"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Строит"))
              .Add(New XElement("DESCR", "Строительные работы с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 17
          si.Add(New XAttribute("AVAR", "Монтаж"))
          si.Add(New XAttribute("NAME", "Монтажные работы с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "215"))
            .Add(New XElement("NUMBER", "17"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Монтажн"))
              .Add(New XElement("DESCR", "Монтажные работы с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 18
          si.Add(New XAttribute("AVAR", "Прочие"))
          si.Add(New XAttribute("NAME", "Прочие работы с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "217"))
            .Add(New XElement("NUMBER", "18"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Прочие"))
              .Add(New XElement("DESCR", "Прочие работы с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 19 keeps ATYPE 230 and NUMBER 19. With rows 12 and 15 it still holds the three
          ' highest ATYPE codes.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 19
          si.Add(New XAttribute("AVAR", "ПрочиеЗатр"))
          si.Add(New XAttribute("NAME", "Прочие затраты по ТСН-2001.16"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "230"))
            .Add(New XElement("NUMBER", "19"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ПрочиеЗатр"))
              .Add(New XElement("DESCR", "Прочие затраты по ТСН-2001.16"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 20 keeps ATYPE 206 and NUMBER 20, with the same zero amount as its neighbours.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 20
          si.Add(New XAttribute("AVAR", "ВозврМат"))
          si.Add(New XAttribute("NAME", "Возврат материалов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "206"))
            .Add(New XElement("NUMBER", "20"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ВозврМат"))
              .Add(New XElement("DESCR", "Возврат материалов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 21 keeps FACTOR_TYPE "1" and PRECIS "-1" in this branch too, so the two labour
          ' rows differ from the rest in the same way in both modes.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 21
          si.Add(New XAttribute("AVAR", "ТрудСтр"))
          si.Add(New XAttribute("NAME", "Трудозатраты строителей"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "207"))
            .Add(New XElement("NUMBER", "21"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ТрудСтр"))
              .Add(New XElement("DESCR", "Трудозатраты строителей"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "1"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "-1"))
          End With
          .Add(si)

          ' Row 22 is the second of the pair. In this branch, row 21 and row 22 are the only rows
          ' with FACTOR_TYPE "1" and PRECIS "-1".
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 22
          si.Add(New XAttribute("AVAR", "ТрудМаш"))
          si.Add(New XAttribute("NAME", "Трудозатраты машинистов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "208"))
            .Add(New XElement("NUMBER", "22"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ТрудМаш"))
              .Add(New XElement("DESCR", "Трудозатраты машинистов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "1"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "-1"))
          End With
          .Add(si)

          ' Row 23's NAME attribute and VID DESCR differ here too, as in the first branch.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 23
          si.Add(New XAttribute("AVAR", "ТранспМат"))
          si.Add(New XAttribute("NAME", "Транспорт материалов"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "209"))
            .Add(New XElement("NUMBER", "23"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "ТранспМат"))
              .Add(New XElement("DESCR", "Стоимость транспорта материалов"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Rows 24 and 25 are again plain zero rows, not derived from any other row.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 24
          si.Add(New XAttribute("AVAR", "НР"))
          si.Add(New XAttribute("NAME", "Накладные расходы"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "210"))
            .Add(New XElement("NUMBER", "24"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "НР"))
              .Add(New XElement("DESCR", "Накладные расходы"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 25
          si.Add(New XAttribute("AVAR", "СмПриб"))
          si.Add(New XAttribute("NAME", "Сметная прибыль"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            .Add(New XElement("ATYPE", "211"))
            .Add(New XElement("NUMBER", "25"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "СмПриб"))
              .Add(New XElement("DESCR", "Сметная прибыль"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)

          ' Row 26 again closes the list, at index 26 of Itogs, with NUMBER 26.
          si = New XElement("StandartItog")
          si.Add(New XAttribute("ID", GetId)) ' 26
          si.Add(New XAttribute("AVAR", "Всего"))
          si.Add(New XAttribute("NAME", "Всего с НР и СП"))
          With si
            Dim cl = New XElement("CostLevel_Itog")
            cl.Add(New XAttribute("ID", Module1.Smeta.SmetaRUVC))
            With cl
              .Add(New XElement("ITOG", "0"))
              .Add(New XElement("CALC_INFO", "0"))
            End With
            .Add(cl)

            ' ATYPE 224 and NUMBER 26 repeat the first branch's values for the last row.
            .Add(New XElement("ATYPE", "224"))
            .Add(New XElement("NUMBER", "26"))
            Dim vid = New XElement("VID")
            With vid
              .Add(New XElement("NAME", "Всего"))
              .Add(New XElement("DESCR", "Всего с НР и СП"))
              .Add(New XElement("IS_SYSTEM", "1"))
              .Add(New XElement("FACTOR_TYPE", "0"))
            End With
            .Add(vid)
            .Add(New XElement("APRINT", "3"))
            .Add(New XElement("NOTE"))
            .Add(New XElement("PRECIS", "2"))
          End With
          .Add(si)
        End With
        ' This attaches the filled Itogs after Positions, giving StructElemR the same two children
        ' as in the other branch.
        .Add(Itogs)
      End With
      ' The returned tree holds 368 elements in this mode. That is 78 fewer than in MtsnMode,
      ' because each of the 26 rows lacks one cost level and its 2 amount children.
      Return StructElemR
    End If
  End Function
End Class
