' Builds one resource position as a new, detached XElement tree and raises the shared position
' counter on Smeta as a side effect, so each call counts a position whether or not the result is
' used. The Position element gets identifying attributes, then seven child blocks in the order
' they are added: parameters, costs, indexes, formulas, corrections, resources and the works list.
' Values come from this instance's SmetaRU fields, from SmetaRUIndex and from the shared Smeta
' object, and the remaining slots are literal constants or empty elements. A new GUID is drawn on
' every call, so two exports of the same position never match exactly.
Friend Partial Class CPosition
    ''' <summary>
    ''' A fresh tree is built on every call and nothing is cached, so changes to a returned element
    ''' never carry into later calls. SmetaRUIndex is read member by member below, so it must be set
    ''' before the call or it fails with a NullReferenceException.
    ''' </summary>
    Private Function GetSmetaRUPositionRes() As XElement
        ' The counter is raised before anything is built, so a failure further down still leaves
        ' this position counted; with PosNumber at 4 on entry it is 5 afterwards.
        Smeta.PosNumber += 1

        Dim Position As New XElement("Position")
        ' XAttribute throws ArgumentNullException for a Nothing value, so every attribute source
        ' here must be set, unlike the child elements below, where Nothing just yields an empty
        ' element.
        Position.Add(New XAttribute("ID", PosId))
        Position.Add(New XAttribute("ATYPE", SmetaRUATYPE))
        Position.Add(New XAttribute("NAME", Caption))
        Position.Add(New XAttribute("TAB", SmetaRUTAB))
        ' KOLL takes SmetaRUQuantityResult, while SKOLL in the parameter block takes
        ' SmetaRUQuantity; the two fields are written separately and not reconciled here.
        Position.Add(New XAttribute("KOLL", SmetaRUQuantityResult))
        Position.Add(New XAttribute("EDIZM_NAME", Units))

        'собираем конструкцию
        Dim Obj_Position_Params As New XElement("Obj_Position_Params")
        ' Slots 1 and 2 of the VIEW_NUMBER and NUMBER triples come from fields, with NUMBER2
        ' reusing the VIEW_NUMBER2 value, while the third slots are fixed at -1 and 0.
        Obj_Position_Params.Add(New XElement("VIEW_NUMBER1", SmetaRuViewNumber))
        Obj_Position_Params.Add(New XElement("VIEW_NUMBER2", SmetaRUVIEW_NUMBER2))
        Obj_Position_Params.Add(New XElement("VIEW_NUMBER3", "-1"))
        Obj_Position_Params.Add(New XElement("NUMBER1", SmetaRuNumber))
        Obj_Position_Params.Add(New XElement("NUMBER2", SmetaRUVIEW_NUMBER2))
        Obj_Position_Params.Add(New XElement("NUMBER3", "0"))
        Obj_Position_Params.Add(New XElement("RABMAT", SmetaRURABMAT))
        ' Same Units value as the EDIZM_NAME attribute, paired with a fixed relation of 1.
        Obj_Position_Params.Add(New XElement("EDIZM_FULLNAME", Units))
        Obj_Position_Params.Add(New XElement("EDIZM_RELATION", "1"))
        Obj_Position_Params.Add(New XElement("SKOLL", SmetaRUQuantity))
        Obj_Position_Params.Add(New XElement("NORMARASH", SmetaRUNORMARASH))
        Obj_Position_Params.Add(New XElement("VRPZ", SmetaRUF))
        Obj_Position_Params.Add(New XElement("ALTTAB", SmetaRUAltTAB))
        Obj_Position_Params.Add(New XElement("TIPRAB", SmetaRUVR))

        ' The GUID is random per call, so re-exporting the same position writes a different
        ' NORM_GUID each time.
        Dim NewGuid As Guid = Guid.NewGuid()
        Obj_Position_Params.Add(New XElement("NORM_GUID", NewGuid))

        ' Fixed group and subgroup names, written unchanged for every position.
        Obj_Position_Params.Add(New XElement("KODIR_GROUP_NAME", "Сметные нормы списания"))
        Obj_Position_Params.Add(New XElement("KODIR_PODGROUP_NAME", "Коды ценников"))
        Obj_Position_Params.Add(New XElement("ISGROUPOKP", "0"))
        Obj_Position_Params.Add(New XElement("VIDRAB", SmetaRUTR))
        Obj_Position_Params.Add(New XElement("UTV", "0"))
        Obj_Position_Params.Add(New XElement("CLCMODE", SmetaRUInactive))
        Obj_Position_Params.Add(New XElement("TYPE_TRUD", SmetaRUTYPE_TRUD))

        'конец собираем конструкцию
        Obj_Position_Params.Add(New XElement("ID_S_RES", "0"))
        Obj_Position_Params.Add(New XElement("BA", "0"))
        Obj_Position_Params.Add(New XElement("BB", "0"))
        Obj_Position_Params.Add(New XElement("BC", "0"))
        Obj_Position_Params.Add(New XElement("BD", "0"))
        Obj_Position_Params.Add(New XElement("BE", "0"))
        Obj_Position_Params.Add(New XElement("BF", "0"))
        Obj_Position_Params.Add(New XElement("BG", "0"))
        Obj_Position_Params.Add(New XElement("BH", "0"))
        Obj_Position_Params.Add(New XElement("BI", "0"))
        Obj_Position_Params.Add(New XElement("BJ", "0"))
        Obj_Position_Params.Add(New XElement("B_PR", "0"))
        Obj_Position_Params.Add(New XElement("TAB_LONG"))

        Position.Add(Obj_Position_Params)

        Dim PositionCosts As New XElement("PositionCosts")
        ' The cost level and the index level below both take their ID from Smeta.SmetaRUVC, so
        ' they always carry the same level ID. BB uses SmetaRUBMATRes but CB uses SmetaRUBMAT; BC
        ' to BE and CC to CE share fields, SmetaRUNRRes and SmetaRUSPRes feed both EJ/EK and
        ' PA/PB, and SmetaRUBMATCurr feeds both price slots. SmetaRUNDS is added last as raw
        ' content, and if it is Nothing LINQ to XML adds nothing.
        PositionCosts.Add(
        New XElement("CostLevel_Pos",
            New XAttribute("ID", Smeta.SmetaRUVC),
            New XElement("ZONE_NAME"),
            New XElement("ID_LEVEL_VC", "0"),
            New XElement("BA", "0"),
            New XElement("BB", SmetaRUBMATRes),
            New XElement("BC", SmetaRUBEMM),
            New XElement("BD", SmetaRUBZPM),
            New XElement("BE", SmetaRUBOZP),
            New XElement("BF", SmetaRUBVozvratM),
            New XElement("BG", SmetaRUBTZ),
            New XElement("BH", SmetaRUBTZM),
            New XElement("BI", "0"),
            New XElement("BJ", "0"),
            New XElement("BN", "0"),
            New XElement("BO", "0"),
            New XElement("B_ITOGO", SmetaRUBPZRes),
            New XElement("B_PR", "0"),
            New XElement("CA", "0"),
            New XElement("CB", SmetaRUBMAT),
            New XElement("CC", SmetaRUBEMM),
            New XElement("CD", SmetaRUBZPM),
            New XElement("CE", SmetaRUBOZP),
            New XElement("CF", "0"),
            New XElement("CG", "0"),
            New XElement("CH", "0"),
            New XElement("CI", "0"),
            New XElement("CJ", "0"),
            New XElement("C_ITOGO", "0"),
            New XElement("C_PR", "0"),
            New XElement("EA", "0"),
            New XElement("EB", "0"),
            New XElement("EC", "0"),
            New XElement("ED", "0"),
            New XElement("EE", "0"),
            New XElement("EF", "0"),
            New XElement("EG", "0"),
            New XElement("EH", "0"),
            New XElement("EI", "0"),
            New XElement("EJ", SmetaRUNRRes),
            New XElement("EK", SmetaRUSPRes),
            New XElement("EN", "0"),
            New XElement("EO", "0"),
            New XElement("E_ITOGO", "0"),
            New XElement("E_PR", "0"),
            New XElement("RA", "0"),
            New XElement("RB", "0"),
            New XElement("RC", "0"),
            New XElement("RD", "0"),
            New XElement("RE", "0"),
            New XElement("RF", "0"),
            New XElement("RG", "0"),
            New XElement("RH", "0"),
            New XElement("RI", "0"),
            New XElement("RJ", "0"),
            New XElement("RK", "0"),
            New XElement("RL", "0"),
            New XElement("RM", "0"),
            New XElement("PA", SmetaRUNRRes),
            New XElement("PB", SmetaRUSPRes),
            New XElement("PC", "1"),
            New XElement("PD", "1"),
            New XElement("ITOGO", "0"),
            New XElement("R_PR", "0"),
            New XElement("RC_16", "0"),
            New XElement("RE_16", "0"),
            New XElement("CALCBMASK", SmetaRUCALCBMASKRes),
            New XElement("BASE_INFO", "0"),
            New XElement("CURR_CENA", SmetaRUBMATCurr),
            New XElement("BASE_CALC_INFO", SmetaRUBASE_CALC_INFORes),
            New XElement("SOURCE_LEVEL_ID", "0"),
            New XElement("CURR_CENA_INFO", SmetaRUCURR_CENA_INFORes),
            New XElement("ID_VALUTE", "1"),
            New XElement("VALUTE_CODE", "RUB"),
            New XElement("VALUTE_CURS", "0"),
            New XElement("VALUTE_DATE"),
            New XElement("TRANSP", "0"),
            New XElement("ZAG_SKL", "0"),
            New XElement("ZAPCHAST", "0"),
            New XElement("TARA", "0"),
            New XElement("NACEN", "0"),
            New XElement("COMPLECT", "0"),
            New XElement("BB_STORE", "0"),
            New XElement("CB_STORE", "0"),
            New XElement("CURR_CENA_STORE", SmetaRUBMATCurr),
            New XElement("KOEFF_TYPE", "0"),
            SmetaRUNDS
            )
        )

        Position.Add(PositionCosts)

        Dim Indexes As New XElement("Indexes")
        ' The M and D rows mirror each other: SMR goes to MA/DA, MT to MB/DB, MJ, MK, DJ, DK and
        ' M_PR, EM to MC/DC and MM/DM, OZ to ME/DE and ML/DL, ZM to MD/DD. MF and MG are 0, MH and
        ' MI are 1, and the NM and ND slots stay empty. PUNKTIND reads SmetaRUTAB from
        ' SmetaRUIndex, not this position's own field.
        Indexes.Add(
        New XElement("CostLevel_Index",
            New XAttribute("ID", Smeta.SmetaRUVC),
            New XElement("INDEX_GUID"),
            New XElement("ID_LEVEL_INDEX", "0"),
            New XElement("PUNKTIND", SmetaRUIndex.SmetaRUTAB),
            New XElement("MA", SmetaRUIndex.SMR),
            New XElement("MB", SmetaRUIndex.MT),
            New XElement("MC", SmetaRUIndex.EM),
            New XElement("MD", SmetaRUIndex.ZM),
            New XElement("ME", SmetaRUIndex.OZ),
            New XElement("MF", "0"),
            New XElement("MG", "0"),
            New XElement("MH", "1"),
            New XElement("MI", "1"),
            New XElement("MJ", SmetaRUIndex.MT),
            New XElement("MK", SmetaRUIndex.MT),
            New XElement("ML", SmetaRUIndex.OZ),
            New XElement("MM", SmetaRUIndex.EM),
            New XElement("M_PR", SmetaRUIndex.MT),
            New XElement("DA", SmetaRUIndex.SMR),
            New XElement("DB", SmetaRUIndex.MT),
            New XElement("DC", SmetaRUIndex.EM),
            New XElement("DD", SmetaRUIndex.ZM),
            New XElement("DE", SmetaRUIndex.OZ),
            New XElement("DJ", SmetaRUIndex.MT),
            New XElement("DK", SmetaRUIndex.MT),
            New XElement("DL", SmetaRUIndex.OZ),
            New XElement("DM", SmetaRUIndex.EM),
            New XElement("INDEX_SPOSOBRASCH", Smeta.SmetaRUIndexMode),
            New XElement("INDEX_INFO", SmetaRUIndexInfo),
            New XElement("NMA"),
            New XElement("NMB"),
            New XElement("NMC"),
            New XElement("NMD"),
            New XElement("NME"),
            New XElement("NMF"),
            New XElement("NMG"),
            New XElement("NMH"),
            New XElement("NMI"),
            New XElement("NMJ"),
            New XElement("NMK"),
            New XElement("NML"),
            New XElement("NMM"),
            New XElement("NM_PR"),
            New XElement("NDA"),
            New XElement("NDB"),
            New XElement("NDC"),
            New XElement("NDD"),
            New XElement("NDE"),
            New XElement("NDJ"),
            New XElement("NDK"),
            New XElement("NDL"),
            New XElement("NDM")
             )
        )
        Position.Add(Indexes)

        Dim Formuls As New XElement("Formuls")
        ' SEA, SEF to SEI, SRF, SRH and SRI are literal formula text written as is, the other
        ' slots come from SmetaRUFormula fields, and SEN, SEO, SRL and SRM stay empty.
        Formuls.Add(New XElement("SEA", "Eb+Ec+Ee"))
        Formuls.Add(New XElement("SEB", SmetaRUFormulaBMAT))
        Formuls.Add(New XElement("SEC", SmetaRUFormulaBEMM))
        Formuls.Add(New XElement("SED", SmetaRUFormulaBZM))
        Formuls.Add(New XElement("SEE", SmetaRUFormulaBOZP))
        Formuls.Add(New XElement("SEF", "Bf"))
        Formuls.Add(New XElement("SEG", "Bg"))
        Formuls.Add(New XElement("SEH", "Bh"))
        Formuls.Add(New XElement("SEI", "Bi"))
        Formuls.Add(New XElement("SEJ", SmetaRUFormulaENRP))
        Formuls.Add(New XElement("SEK", SmetaRUFormulaESPP))
        Formuls.Add(New XElement("SEN"))
        Formuls.Add(New XElement("SEO"))
        Formuls.Add(New XElement("SRA", SmetaRUFormulaIPZ))
        Formuls.Add(New XElement("SRB", SmetaRUFormulaIMAT))
        Formuls.Add(New XElement("SRC", SmetaRUFormulaIEMM))
        Formuls.Add(New XElement("SRD", SmetaRUFormulaIZM))
        Formuls.Add(New XElement("SRE", SmetaRUFormulaIOZP))
        Formuls.Add(New XElement("SRF", "Ef"))
        Formuls.Add(New XElement("SRG", SmetaRUFormulaITZR))
        Formuls.Add(New XElement("SRH", "Eh"))
        Formuls.Add(New XElement("SRI", "Ei"))
        Formuls.Add(New XElement("SRJ", SmetaRUFormulaINR))
        Formuls.Add(New XElement("SRK", SmetaRUFormulaISP))
        Formuls.Add(New XElement("SRL"))
        Formuls.Add(New XElement("SRM"))
        Formuls.Add(New XElement("SRN", SmetaRUFormulaINRP))
        Formuls.Add(New XElement("SRO", SmetaRUFormulaISPP))
        Formuls.Add(New XElement("NUMBER_VR_NAME", SmetaRUNUMBER_VR_NAME))

        Position.Add(Formuls)

        Dim Position_Corrections As New XElement("Position_Corrections")
        ' KA, KF, KI, K_ITOGO and K_PR are always empty; the other slots come from correction
        ' fields, and any that are Nothing become empty elements rather than failing.
        Position_Corrections.Add(New XElement("KA"))
        Position_Corrections.Add(New XElement("KB", SmetaRUCorrMATRes))
        Position_Corrections.Add(New XElement("KC", SmetaRUCorrEMMRes))
        Position_Corrections.Add(New XElement("KD", SmetaRUCorrZPM))
        Position_Corrections.Add(New XElement("KE", SmetaRUCorrOZP))
        Position_Corrections.Add(New XElement("KF"))
        Position_Corrections.Add(New XElement("KG", SmetaRUCorrTZR))
        Position_Corrections.Add(New XElement("KH", SmetaRUCorrTZM))
        Position_Corrections.Add(New XElement("KI"))
        Position_Corrections.Add(New XElement("KJ", SmetaRUCorrNRRes))
        Position_Corrections.Add(New XElement("KK", SmetaRUCorrSPRes))
        Position_Corrections.Add(New XElement("KL", SmetaRUCorrMATN))
        Position_Corrections.Add(New XElement("KM", SmetaRUCorrEMMN))
        Position_Corrections.Add(New XElement("K_ITOGO"))
        Position_Corrections.Add(New XElement("K_PR"))
        Position_Corrections.Add(New XElement("CORRECTNODE", SmetaRUCorrName))
        Position_Corrections.Add(New XElement("CORRECTNODE_1", SmetaRUCorrCode))

        Position.Add(Position_Corrections)

        ' Both resource lists are always written empty by this method.
        Dim Resources As New XElement("Resources")
        Resources.Add(New XElement("SmetaResources"))
        Resources.Add(New XElement("EtalonResources"))
        Position.Add(Resources)

        Dim WorksList As New XElement("WorksList")
        ' CONTENTS is always written with an empty value, so the works list appears with no
        ' entries.
        WorksList.Add(New XAttribute("CONTENTS", ""))
        Position.Add(WorksList)

        ' The element has no parent yet; the caller has to attach it for it to appear in the
        ' export.
        Return Position
    End Function

End Class
