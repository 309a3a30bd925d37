' Assembles one Position XML element for an estimate export from values already held on the
' CPosition instance and on its shared Smeta object. The single function does no arithmetic beyond
' advancing Smeta.PosNumber. It appends its child blocks in a fixed sequence: attributes,
' Obj_Position_Params, PositionCosts, Indexes, Formuls, Position_Corrections, Resources and
' WorksList. When Smeta.MtsnMode is set, a second CostLevel_Pos and CostLevel_Index keyed by
' Smeta.SmetaRUVC2 are built first and appended later, after the main level keyed by
' Smeta.SmetaRUVC. The caller must fill the instance fields before calling, and should call once
' per position because the shared counter advances on each qualifying call.
Partial Friend Class CPosition

    ''' <summary>
    ''' Returns a new, parentless XElement on every call, so the caller decides where it is
    ''' attached. Side effects: Smeta.PosNumber may be advanced, and a new GUID is generated.
    ''' Preconditions: the values used as attributes must not be Nothing, and SmetaRUIndex must be
    ''' set, because its members are read even when MtsnMode is off.
    ''' </summary>
    Private Function GetSmetaRUPosition() As XElement

        ' Root of the returned tree. LINQ to XML keeps children in insertion order, so the
        ' sequence of Add calls below is exactly the sequence of elements in the output, and
        ' reordering them changes the exported document.
        Dim SmetaRUPosition As New XElement(XName.Get("Position", ""))
        ' Remains Nothing unless MtsnMode is on. The later Add into PositionCosts relies on LINQ
        ' to XML silently ignoring Nothing content, so no second mode check is needed there.
        Dim SmetaRUPositionSPRAV As XElement = Nothing
        ' Same pattern as the cost level above: built only in MtsnMode and otherwise passed as
        ' Nothing to the Indexes block, where Add skips it.
        Dim SmetaRUIndexSPRAV As XElement = Nothing

        ' Smeta.PosNumber is shared across all positions and advances only when SmetaRUATYPE
        ' equals 17; any other type leaves it untouched. Example: with PosNumber at 4, a type-17
        ' position moves it to 5 and the next non-17 position keeps 5. Calling this function twice
        ' for the same position therefore counts it twice.
        If SmetaRUATYPE = 17 Then Smeta.PosNumber += 1

        ' The second price level is built before the main position so it can be appended after the
        ' main level in both PositionCosts and Indexes. It mirrors the main level's element list
        ' but fills several entries with fixed values instead of fields.
        If Smeta.MtsnMode Then
            SmetaRUPositionSPRAV = New XElement(XName.Get("CostLevel_Pos", ""))
            ' The ID attribute is the only thing that tells the two CostLevel_Pos siblings apart:
            ' this one takes Smeta.SmetaRUVC2, and the main level takes Smeta.SmetaRUVC.
            SmetaRUPositionSPRAV.Add(New XAttribute(XName.Get("ID", ""), Smeta.SmetaRUVC2))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ZONE_NAME", "")))
            ' Elements built with an explicit Value carry that literal text. Elements built from a
            ' field use LINQ to XML's content conversion: numbers and booleans become text through
            ' XmlConvert, so decimals get a dot regardless of the current culture, and a Nothing
            ' field leaves the element empty rather than failing.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ID_LEVEL_VC", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BA", "")) With {.Value = "0"})
            ' BB–BE and CB–CE read the same four fields (SmetaRUBMAT, SmetaRUBEMM, SmetaRUBZPM,
            ' SmetaRUBOZP), so both column groups carry identical values; the main level repeats
            ' this pairing.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BB", ""), SmetaRUBMAT))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BC", ""), SmetaRUBEMM))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BD", ""), SmetaRUBZPM))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BE", ""), SmetaRUBOZP))
            ' Written as 0 here, whereas the main level fills BF from SmetaRUBVozvratM. This is
            ' one of the places where the two levels diverge.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BF", "")) With {.Value = "0"})
            ' BG, BH and B_ITOGO take the same fields as the main level, so those totals match
            ' between the two levels.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BG", ""), SmetaRUBTZ))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BH", ""), SmetaRUBTZM))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BI", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BJ", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BN", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BO", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("B_ITOGO", ""), SmetaRUBPZ))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("B_PR", "")) With {.Value = "0"})
            ' CA and CF–C_PR stay 0 in both levels; only CB–CE carry values in the C group.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CA", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CB", ""), SmetaRUBMAT))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CC", ""), SmetaRUBEMM))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CD", ""), SmetaRUBZPM))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CE", ""), SmetaRUBOZP))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CF", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CG", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CH", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CI", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CJ", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("C_ITOGO", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("C_PR", "")) With {.Value = "0"})
            ' The whole E group is 0 here except EJ and EK, which take SmetaRUNR and SmetaRUSP
            ' just as the main level does.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EA", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EB", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EC", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ED", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EE", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EF", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EG", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EH", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EI", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EJ", ""), SmetaRUNR))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EK", ""), SmetaRUSP))
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EN", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("EO", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("E_ITOGO", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("E_PR", "")) With {.Value = "0"})
            ' The R group, RA through RM, is all zero in both levels; no field feeds it anywhere
            ' in this function.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RA", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RB", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RC", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RD", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RE", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RF", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RG", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RH", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RI", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RJ", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RK", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RL", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RM", "")) With {.Value = "0"})
            ' PA and PB are 0 here. The main level writes SmetaRUNR and SmetaRUSP into them, so
            ' those two fields appear twice in the main level but only once in this level.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("PA", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("PB", "")) With {.Value = "0"})
            ' PC and PD are the literal 1 in both levels.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("PC", "")) With {.Value = "1"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("PD", "")) With {.Value = "1"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ITOGO", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("R_PR", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RC_16", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("RE_16", "")) With {.Value = "0"})
            ' From CALCBMASK through CURR_CENA_INFO this level uses constants: 0 for CALCBMASK,
            ' BASE_INFO, CURR_CENA, SOURCE_LEVEL_ID and CURR_CENA_INFO, and 3 for BASE_CALC_INFO.
            ' The main level instead reads SmetaRUCALCBMASK, SmetaRUBMATCurr,
            ' SmetaRUBASE_CALC_INFO and SmetaRUCURR_CENA_INFO.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CALCBMASK", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BASE_INFO", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CURR_CENA", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BASE_CALC_INFO", "")) With {.Value = "3"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("SOURCE_LEVEL_ID", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CURR_CENA_INFO", "")) With {.Value = "0"})
            ' Currency is hard-coded in both levels: ID_VALUTE 1, code RUB, rate 0 and an empty
            ' VALUTE_DATE. No field here can change it.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ID_VALUTE", "")) With {.Value = "1"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("VALUTE_CODE", "")) With {.Value = "RUB"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("VALUTE_CURS", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("VALUTE_DATE", "")))
            ' The elements from TRANSP through CB_STORE are 0 in both levels. CURR_CENA_STORE is 0
            ' here but SmetaRUBMATCurr in the main level.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("TRANSP", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ZAG_SKL", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("ZAPCHAST", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("TARA", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("NACEN", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("COMPLECT", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("BB_STORE", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CB_STORE", "")) With {.Value = "0"})
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("CURR_CENA_STORE", "")) With {.Value = "0"})
            ' The text here is a line feed followed by a run of spaces and then 0, not the bare 0
            ' the main level writes, and LINQ to XML serializes those characters as part of the
            ' element content. Unlike the main level, nothing follows KOEFF_TYPE: SmetaRUNDS is
            ' not appended to this level.
            SmetaRUPositionSPRAV.Add(New XElement(XName.Get("KOEFF_TYPE", "")) With {.Value = vbLf & "            0"})

            ' The second index level takes its values from the SmetaRUIndex members ending in 2,
            ' plus two instance fields. Several sources feed more than one element: MT2 goes to
            ' MB, MJ, M_PR, DB and DJ; OZ2 to ME, ML, DE and DL; EM2 to MC, MM, DC and DM.
            SmetaRUIndexSPRAV = New XElement(XName.Get("CostLevel_Index", ""))
            ' The ID attribute again uses SmetaRUVC2, pairing this index level with the second
            ' cost level built above.
            SmetaRUIndexSPRAV.Add(New XAttribute(XName.Get("ID", ""), Smeta.SmetaRUVC2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("INDEX_GUID", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("ID_LEVEL_INDEX", "")) With {.Value = "0"})
            ' PUNKTIND reads SmetaRUIndex.SmetaRUTAB in both index levels, so the two levels
            ' always show the same value. A Nothing SmetaRUIndex would throw here, and also at the
            ' main level regardless of mode.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("PUNKTIND", ""), SmetaRUIndex.SmetaRUTAB))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MA", ""), SmetaRUIndex.SMR2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MB", ""), SmetaRUIndex.MT2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MC", ""), SmetaRUIndex.EM2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MD", ""), SmetaRUIndex.ZM2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("ME", ""), SmetaRUIndex.OZ2))
            ' MF and MG are the only index entries in this level that come from instance fields
            ' (SmetaRUNROZP2 and SmetaRUSPOZP2) rather than from SmetaRUIndex. The main level
            ' writes 0 for both.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MF", ""), SmetaRUNROZP2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MG", ""), SmetaRUSPOZP2))
            ' MH and MI take ZUR2 and ZUM2 here, while the main level writes the literal 1 into
            ' both.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MH", ""), SmetaRUIndex.ZUR2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MI", ""), SmetaRUIndex.ZUM2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MJ", ""), SmetaRUIndex.MT2))
            ' MK and DK are the literal 1 in this level. The main level reads SmetaRUIndexMK and
            ' SmetaRUIndexDK instead.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MK", "")) With {.Value = "1"})
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("ML", ""), SmetaRUIndex.OZ2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("MM", ""), SmetaRUIndex.EM2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("M_PR", ""), SmetaRUIndex.MT2))
            ' DA–DE repeat exactly the sources of MA–ME, so in this level the D columns duplicate
            ' the M columns one for one.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DA", ""), SmetaRUIndex.SMR2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DB", ""), SmetaRUIndex.MT2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DC", ""), SmetaRUIndex.EM2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DD", ""), SmetaRUIndex.ZM2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DE", ""), SmetaRUIndex.OZ2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DJ", ""), SmetaRUIndex.MT2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DK", "")) With {.Value = "1"})
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DL", ""), SmetaRUIndex.OZ2))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("DM", ""), SmetaRUIndex.EM2))
            ' INDEX_SPOSOBRASCH and INDEX_INFO take the same Smeta.SmetaRUIndexMode and
            ' SmetaRUIndexInfo as the main index level, so those two entries never differ between
            ' the levels.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("INDEX_SPOSOBRASCH", ""), Smeta.SmetaRUIndexMode))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("INDEX_INFO", ""), SmetaRUIndexInfo))
            ' These 23 NM and ND elements are written empty, matching the same empty list in the
            ' main index level.
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMA", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMB", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMC", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMD", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NME", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMF", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMG", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMH", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMI", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMJ", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMK", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NML", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NMM", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NM_PR", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDA", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDB", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDC", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDD", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDE", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDJ", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDK", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDL", "")))
            SmetaRUIndexSPRAV.Add(New XElement(XName.Get("NDM", "")))

        End If

        ' XAttribute throws ArgumentNullException when given a Nothing value, so PosId,
        ' SmetaRUATYPE, Caption, SmetaRUTAB, SmetaRUQuantityResult and Units must all be set. An
        ' empty string is accepted.
        SmetaRUPosition.Add(New XAttribute(XName.Get("ID", ""), PosId))
        SmetaRUPosition.Add(New XAttribute(XName.Get("ATYPE", ""), SmetaRUATYPE))
        SmetaRUPosition.Add(New XAttribute(XName.Get("NAME", ""), Caption))
        SmetaRUPosition.Add(New XAttribute(XName.Get("TAB", ""), SmetaRUTAB))
        ' KOLL uses SmetaRUQuantityResult, while SKOLL in the params block uses SmetaRUQuantity;
        ' the two quantities come from separate fields and can differ.
        SmetaRUPosition.Add(New XAttribute(XName.Get("KOLL", ""), SmetaRUQuantityResult))
        ' The unit name goes only into this attribute. EDIZM_FULLNAME inside the params block is
        ' left empty.
        SmetaRUPosition.Add(New XAttribute(XName.Get("EDIZM_NAME", ""), Units))

        ' The parameters block is filled completely and then attached to the root. Its order
        ' follows its Add calls, just like the root's.
        Dim SmetaRUPositionParamsObj_Position_Params As New XElement(XName.Get("Obj_Position_Params", ""))

        ' The VIEW_NUMBER triple and the NUMBER triple share their second and third sources. Only
        ' the first entries differ: VIEW_NUMBER1 reads SmetaRuViewNumber and NUMBER1 reads
        ' SmetaRuNumber. Example: if the view number is 7 and the number is 12, with 1 and 2 in
        ' the shared fields, the output is 7/1/2 and 12/1/2.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("VIEW_NUMBER1", ""), SmetaRuViewNumber))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("VIEW_NUMBER2", ""), SmetaRUVIEW_NUMBER2))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("VIEW_NUMBER3", ""), SmetaRUVIEW_NUMBER3))

        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("NUMBER1", ""), SmetaRuNumber))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("NUMBER2", ""), SmetaRUVIEW_NUMBER2))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("NUMBER3", ""), SmetaRUVIEW_NUMBER3))

        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("RABMAT", ""), SmetaRURABMAT))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("EDIZM_FULLNAME", "")))
        ' EDIZM_RELATION is fixed at 0.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("EDIZM_RELATION", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("SKOLL", ""), SmetaRUQuantity))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("NORMARASH", ""), SmetaRUNORMARASH))
        ' The element names and the fields feeding them do not match here: VRPZ takes SmetaRUF,
        ' TIPRAB takes SmetaRUVR and VIDRAB takes SmetaRUTR.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("VRPZ", ""), SmetaRUF))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("ALTTAB", ""), SmetaRUAltTAB))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("TIPRAB", ""), SmetaRUVR))
        ' A fresh GUID is generated on every call, so exporting the same position twice yields
        ' different NORM_GUID values. Any comparison of two exports must ignore this element.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("NORM_GUID", ""), System.Guid.NewGuid()))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("KODIR_GROUP_NAME", "")))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("KODIR_PODGROUP_NAME", "")))
        ' ISGROUPOKP, UTV and ID_S_RES are fixed at 0, and the two KODIR name elements above stay
        ' empty.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("ISGROUPOKP", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("VIDRAB", ""), SmetaRUTR))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("UTV", "")) With {.Value = "0"})
        ' CLCMODE is filled from SmetaRUInactive and TYPE_TRUD from SmetaRUTYPE_TRUD.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("CLCMODE", ""), SmetaRUInactive))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("TYPE_TRUD", ""), SmetaRUTYPE_TRUD))
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("ID_S_RES", "")) With {.Value = "0"})
        ' These B elements belong to the params block and are all 0. They are separate from the B
        ' elements of the cost levels, which carry values, so changing one set does not affect the
        ' other.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BA", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BB", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BC", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BD", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BE", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BF", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BG", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BH", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BI", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("BJ", "")) With {.Value = "0"})
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("B_PR", "")) With {.Value = "0"})
        ' TAB_LONG is empty, while the table reference goes into the TAB attribute on the root.
        SmetaRUPositionParamsObj_Position_Params.Add(New XElement(XName.Get("TAB_LONG", "")))

        ' The params block is attached only after it is complete. Attaching earlier would give the
        ' same output, since LINQ to XML adds by reference here.
        SmetaRUPosition.Add(SmetaRUPositionParamsObj_Position_Params)

        ' PositionCosts receives the main level first and the optional second level after it. With
        ' MtsnMode on it has two CostLevel_Pos children (IDs SmetaRUVC, then SmetaRUVC2); with it
        ' off, only one.
        Dim SmetaRUPositionCostsPositionCosts As New XElement(XName.Get("PositionCosts", ""))

        ' The main cost level reads more fields than the second level: BF, PA, PB, CALCBMASK,
        ' CURR_CENA, BASE_CALC_INFO, CURR_CENA_INFO and CURR_CENA_STORE all come from instance
        ' members here.
        Dim SmetaRUPositionCostsPositionCosts_CostLevel_Pos As New XElement(XName.Get("CostLevel_Pos", ""))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XAttribute(XName.Get("ID", ""), Smeta.SmetaRUVC))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ZONE_NAME", "")))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ID_LEVEL_VC", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BA", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BB", ""), SmetaRUBMAT))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BC", ""), SmetaRUBEMM))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BD", ""), SmetaRUBZPM))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BE", ""), SmetaRUBOZP))
        ' BF takes SmetaRUBVozvratM only in this level.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BF", ""), SmetaRUBVozvratM))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BG", ""), SmetaRUBTZ))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BH", ""), SmetaRUBTZM))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BI", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BJ", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BN", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BO", "")) With {.Value = "0"})
        ' B_ITOGO takes SmetaRUBPZ, the same source as in the second level.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("B_ITOGO", ""), SmetaRUBPZ))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("B_PR", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CA", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CB", ""), SmetaRUBMAT))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CC", ""), SmetaRUBEMM))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CD", ""), SmetaRUBZPM))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CE", ""), SmetaRUBOZP))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CF", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CG", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CH", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CI", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CJ", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("C_ITOGO", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("C_PR", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EA", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EB", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EC", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ED", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EE", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EF", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EG", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EH", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EI", "")) With {.Value = "0"})
        ' EJ and EK read SmetaRUNR and SmetaRUSP, and PA and PB below read them again, so each of
        ' those fields appears twice in this level.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EJ", ""), SmetaRUNR))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EK", ""), SmetaRUSP))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EN", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("EO", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("E_ITOGO", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("E_PR", "")) With {.Value = "0"})
        ' The R group RA through RM, together with ITOGO, R_PR, RC_16 and RE_16, is written as
        ' constants 0 in this level too.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RA", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RB", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RC", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RD", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RE", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RF", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RG", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RH", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RI", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RJ", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RK", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RL", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RM", "")) With {.Value = "0"})
        ' PA and PB duplicate EJ and EK in this level, whereas the second level writes 0 into
        ' them.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("PA", ""), SmetaRUNR))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("PB", ""), SmetaRUSP))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("PC", "")) With {.Value = "1"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("PD", "")) With {.Value = "1"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ITOGO", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("R_PR", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RC_16", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("RE_16", "")) With {.Value = "0"})
        ' CALCBMASK, BASE_CALC_INFO and CURR_CENA_INFO are taken from fields here, where the
        ' second level fixes them at 0, 3 and 0.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CALCBMASK", ""), SmetaRUCALCBMASK))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BASE_INFO", "")) With {.Value = "0"})
        ' SmetaRUBMATCurr feeds both CURR_CENA and CURR_CENA_STORE, so those two elements always
        ' hold the same value in this level.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CURR_CENA", ""), SmetaRUBMATCurr))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BASE_CALC_INFO", ""), SmetaRUBASE_CALC_INFO))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("SOURCE_LEVEL_ID", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CURR_CENA_INFO", ""), SmetaRUCURR_CENA_INFO))
        ' The currency settings match the second level exactly: ID 1, RUB, rate 0 and an empty
        ' date.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ID_VALUTE", "")) With {.Value = "1"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("VALUTE_CODE", "")) With {.Value = "RUB"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("VALUTE_CURS", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("VALUTE_DATE", "")))
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("TRANSP", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ZAG_SKL", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("ZAPCHAST", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("TARA", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("NACEN", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("COMPLECT", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("BB_STORE", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CB_STORE", "")) With {.Value = "0"})
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("CURR_CENA_STORE", ""), SmetaRUBMATCurr))
        ' KOEFF_TYPE is a plain 0 here, without the leading line feed and spaces used in the
        ' second level.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(New XElement(XName.Get("KOEFF_TYPE", "")) With {.Value = "0"})
        ' SmetaRUNDS is added as the last content of the main level only, in whatever form it
        ' holds. If it is Nothing, nothing is appended and KOEFF_TYPE stays the last child.
        SmetaRUPositionCostsPositionCosts_CostLevel_Pos.Add(SmetaRUNDS)

        SmetaRUPositionCostsPositionCosts.Add(SmetaRUPositionCostsPositionCosts_CostLevel_Pos)
        ' With MtsnMode off this argument is Nothing and Add ignores it, leaving PositionCosts
        ' with the single main level.
        SmetaRUPositionCostsPositionCosts.Add(SmetaRUPositionSPRAV)

        ' The costs block is attached after the params block, so it follows Obj_Position_Params in
        ' the output.
        SmetaRUPosition.Add(SmetaRUPositionCostsPositionCosts)

        ' Indexes mirrors PositionCosts: the main CostLevel_Index comes first, then the optional
        ' second one.
        Dim SmetaRUPositionIndexesPositionIndexes As New XElement(XName.Get("Indexes", ""))

        Dim SmetaRUPositionIndexesPositionIndexes_CostLevel_Index As New XElement(XName.Get("CostLevel_Index", ""))
        ' The ID comes from Smeta.SmetaRUVC, the same ID as the main CostLevel_Pos, so each cost
        ' level and its index level share an ID.
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XAttribute(XName.Get("ID", ""), Smeta.SmetaRUVC))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("INDEX_GUID", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("ID_LEVEL_INDEX", "")) With {.Value = "0"})
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("PUNKTIND", ""), SmetaRUIndex.SmetaRUTAB))
        ' MA–ME and the remaining filled entries each come from their own SmetaRUIndex-prefixed
        ' instance field. No single field feeds two index elements here, unlike in the second
        ' level.
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MA", ""), SmetaRUIndexMA))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MB", ""), SmetaRUIndexMB))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MC", ""), SmetaRUIndexMC))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MD", ""), SmetaRUIndexMD))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("ME", ""), SmetaRUIndexME))
        ' MF and MG are 0, and MH and MI are 1, in this level. In the second level these four come
        ' from SmetaRUNROZP2, SmetaRUSPOZP2, ZUR2 and ZUM2.
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MF", "")) With {.Value = "0"})
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MG", "")) With {.Value = "0"})
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MH", "")) With {.Value = "1"})
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MI", "")) With {.Value = "1"})
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MJ", ""), SmetaRUIndexMJ))
        ' MK and DK read SmetaRUIndexMK and SmetaRUIndexDK here, where the second level writes the
        ' literal 1.
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MK", ""), SmetaRUIndexMK))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("ML", ""), SmetaRUIndexML))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("MM", ""), SmetaRUIndexMM))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("M_PR", ""), SmetaRUIndexM_PR))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DA", ""), SmetaRUIndexDA))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DB", ""), SmetaRUIndexDB))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DC", ""), SmetaRUIndexDC))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DD", ""), SmetaRUIndexDD))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DE", ""), SmetaRUIndexDE))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DJ", ""), SmetaRUIndexDJ))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DK", ""), SmetaRUIndexDK))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DL", ""), SmetaRUIndexDL))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("DM", ""), SmetaRUIndexDM))
        ' INDEX_SPOSOBRASCH and INDEX_INFO use the same sources as in the second level.
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("INDEX_SPOSOBRASCH", ""), Smeta.SmetaRUIndexMode))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("INDEX_INFO", ""), SmetaRUIndexInfo))
        ' These 23 empty NM and ND elements match the second index level one for one.
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMA", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMB", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMC", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMD", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NME", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMF", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMG", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMH", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMI", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMJ", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMK", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NML", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NMM", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NM_PR", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDA", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDB", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDC", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDD", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDE", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDJ", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDK", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDL", "")))
        SmetaRUPositionIndexesPositionIndexes_CostLevel_Index.Add(New XElement(XName.Get("NDM", "")))

        SmetaRUPositionIndexesPositionIndexes.Add(SmetaRUPositionIndexesPositionIndexes_CostLevel_Index)
        ' Nothing when MtsnMode is off, in which case Indexes holds only the main CostLevel_Index.
        SmetaRUPositionIndexesPositionIndexes.Add(SmetaRUIndexSPRAV)

        SmetaRUPosition.Add(SmetaRUPositionIndexesPositionIndexes)

        ' Formuls mixes literal strings with formula text taken from fields. SEA is a fixed
        ' expression, and SEF–SEI, SRF, SRH and SRI are fixed single references written as plain
        ' text. Everything else comes from SmetaRUFormula fields, or is left empty.
        Dim SmetaRUPositionFormuls As New XElement(XName.Get("Formuls", ""))
        ' The sum is literal text; nothing here evaluates it or checks that it agrees with the
        ' numeric values in the cost levels.
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEA", "")) With {.Value = "Eb+Ec+Ee"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEB", ""), SmetaRUFormulaBMAT))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEC", ""), SmetaRUFormulaBEMM))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SED", ""), SmetaRUFormulaBZM))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEE", ""), SmetaRUFormulaBOZP))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEF", "")) With {.Value = "Bf"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEG", "")) With {.Value = "Bg"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEH", "")) With {.Value = "Bh"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEI", "")) With {.Value = "Bi"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEJ", ""), SmetaRUFormulaENRP))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEK", ""), SmetaRUFormulaESPP))
        ' SEN and SEO are written empty, as are SRL and SRM further down.
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEN", "")))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SEO", "")))
        ' The SR group takes its formulas from the SmetaRUFormulaI fields, except for the fixed
        ' references in SRF, SRH and SRI.
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRA", ""), SmetaRUFormulaIPZ))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRB", ""), SmetaRUFormulaIMAT))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRC", ""), SmetaRUFormulaIEMM))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRD", ""), SmetaRUFormulaIZM))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRE", ""), SmetaRUFormulaIOZP))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRF", "")) With {.Value = "Ef"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRG", ""), SmetaRUFormulaITZR))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRH", "")) With {.Value = "Eh"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRI", "")) With {.Value = "Ei"})
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRJ", ""), SmetaRUFormulaINR))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRK", ""), SmetaRUFormulaISP))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRL", "")))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRM", "")))
        ' SRN and SRO come after the two empty elements SRL and SRM and take SmetaRUFormulaINRP
        ' and SmetaRUFormulaISPP.
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRN", ""), SmetaRUFormulaINRP))
        SmetaRUPositionFormuls.Add(New XElement(XName.Get("SRO", ""), SmetaRUFormulaISPP))
        SmetaRUPosition.Add(SmetaRUPositionFormuls)

        ' Corrections are stored per cost component. KA, KF, KI, K_ITOGO and K_PR stay empty, and
        ' the remaining K elements take the SmetaRUCorr fields. A Nothing field simply yields an
        ' empty element.
        Dim SmetaRUPositionCorrectsPosition_Corrections As New XElement(XName.Get("Position_Corrections", ""))

        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KA", "")))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KB", ""), SmetaRUCorrMAT))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KC", ""), SmetaRUCorrEMM))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KD", ""), SmetaRUCorrZPM))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KE", ""), SmetaRUCorrOZP))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KF", "")))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KG", ""), SmetaRUCorrTZR))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KH", ""), SmetaRUCorrTZM))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KI", "")))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KJ", ""), SmetaRUCorrNR))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KK", ""), SmetaRUCorrSP))
        ' KL and KM take SmetaRUCorrMATN and SmetaRUCorrEMMN, which are separate fields from
        ' SmetaRUCorrMAT and SmetaRUCorrEMM used by KB and KC.
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KL", ""), SmetaRUCorrMATN))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("KM", ""), SmetaRUCorrEMMN))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("K_ITOGO", "")))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("K_PR", "")))
        ' CORRECTNODE and CORRECTNODE_1 carry SmetaRUCorrName and SmetaRUCorrCode.
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("CORRECTNODE", ""), SmetaRUCorrName))
        SmetaRUPositionCorrectsPosition_Corrections.Add(New XElement(XName.Get("CORRECTNODE_1", ""), SmetaRUCorrCode))
        SmetaRUPosition.Add(SmetaRUPositionCorrectsPosition_Corrections)

        ' Resources is emitted on every call with two empty child containers; this function never
        ' adds resource entries to them.
        Dim SmetaRUPositionResources As New XElement(XName.Get("Resources", ""))
        SmetaRUPositionResources.Add(New XElement(XName.Get("SmetaResources", "")))
        SmetaRUPositionResources.Add(New XElement(XName.Get("EtalonResources", "")))
        SmetaRUPosition.Add(SmetaRUPositionResources)

        Dim SmetaRUPositionWorksList As New XElement(XName.Get("WorksList", ""))
        ' WorksList carries a CONTENTS attribute with no text and has no child elements.
        SmetaRUPositionWorksList.Add(New XAttribute(XName.Get("CONTENTS", ""), ""))
        SmetaRUPosition.Add(SmetaRUPositionWorksList)

        ' The returned tree is parentless, so adding it to a parent attaches this instance
        ' directly. Every call builds a new tree, so no elements are shared between positions.
        Return SmetaRUPosition

    End Function

End Class
