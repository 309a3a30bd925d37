' Builds the XML position records that an estimating application imports for a resource sub-line
' that is replaced, deleted, transported, or added while MTSN mode is on. The only member, a
' read-only-in-practice property getter, first walks the Resources tree depth-first, so the
' records of nested sub-resources come before the record of this resource. It then assembles one
' Position element from this resource's own values, the shared Smeta settings and the Parent
' line's numbers, formulas and corrections. When Smeta.MtsnMode is on, a second cost level and a
' second index block are added under a second level ID. The result is a flat array, and Position
' elements are never nested inside one another.
Imports System.Xml.Linq
Partial Friend Class CResource
    ''' <summary>
    ''' Returns every Position element produced for this resource and its qualifying descendants, in
    ''' output order. An empty array means that neither this resource nor anything below it is
    ''' written. Each read rebuilds all elements from the current property values, so a caller that
    ''' reads it twice gets two separate sets of XElement objects. GetId() is also called once per
    ''' produced record on every read.
    ''' </summary>
    Public Property AsSmetaRUPodstroka As XElement()
        Get
            ' Collects child records first and this resource's own record last, so the array ends
            ' with the element built here. If the condition below fails, the array stays empty and
            ' ToArray returns a zero-length array rather than Nothing.
            Dim l As New List(Of XElement)
            ' Added only counts in MTSN mode: with Added True, MtsnMode False and the other three
            ' flags False, the getter returns an empty array. VB's Or and And on Booleans evaluate
            ' both sides, so every flag property is read each time, whichever flag is set. A
            ' resource that fails this test also hides its whole subtree, because its children are
            ' only visited from inside this branch.
            If Replaced Or Deleted Or (Smeta.MtsnMode And Added) Or Transportation Then
                ' Recursion happens only through the child's own getter, so each child applies the
                ' same flag test for itself. For example, suppose this resource is Replaced and
                ' has children A (Deleted, with a Transportation child C) and B (no flags). Then
                ' the list becomes C, A, this resource, and B adds nothing. Children are taken in
                ' the order that the Resources collection yields them.
                For Each z In Resources
                    ' Each child's array already holds its descendants followed by itself, so
                    ' appending it whole keeps the depth-first, children-before-parent order
                    ' through every level.
                    For Each y In z.AsSmetaRUPodstroka
                        ' Elements are added as they are, not copied. Each one is built fresh by
                        ' the child's getter, so it has no parent element yet.
                        l.Add(y)
                    Next
                Next
                ' Read once and used for both VIEW_NUMBER2 and NUMBER2, so the two fields always
                ' carry the same value within one record. Parent must be set before this getter
                ' runs, because it is dereferenced here and in many fields below.
                Dim PodNumber As String = Me.Parent.PodNumber
                ' This variable receives the extra CostLevel_Index block and is
                ' placed under Indexes. It stays Nothing outside MTSN mode.
                Dim CostLevel_Index2 As XElement = Nothing
                ' This variable receives the extra CostLevel_Pos block and is
                ' placed under PositionCosts. It stays Nothing outside MTSN mode, and LINQ to XML
                ' skips null embedded content, so the Position then has exactly one cost level and
                ' one index block.
                Dim CostLevel_Pos2 As Object = Nothing
                ' Only in MTSN mode does each record get a second cost level and index keyed by
                ' Smeta.SmetaRUVC2, next to the base pair keyed by Smeta.SmetaRUVC.
                ' SmetaRUIndexRes and Parent.SmetaRUIndex are read only inside this branch, so
                ' they need to be set only when the mode is on.
                If Smeta.MtsnMode Then
                    ' This cost level matches the base CostLevel_Pos built below field for field,
                    ' with the same BB to BE values taken from SmetaRUBMAT, SmetaRUBEMM,
                    ' SmetaRUBZPM and SmetaRUBOZP, PA and PB from the Parent, and the same
                    ' constants. Only the ID differs, SmetaRUVC2 instead of SmetaRUVC. A change to
                    ' the constant fields of one block therefore has to be copied into the other
                    ' to keep them alike.
                    CostLevel_Pos2 = <CostLevel_Pos ID=<%= Smeta.SmetaRUVC2 %>>
                                         <ZONE_NAME/>
                                         <ID_LEVEL_VC>0</ID_LEVEL_VC>
                                         <BA>0</BA>
                                         <BB><%= SmetaRUBMAT %></BB>
                                         <BC><%= SmetaRUBEMM %></BC>
                                         <BD><%= SmetaRUBZPM %></BD>
                                         <BE><%= SmetaRUBOZP %></BE>
                                         <BF>0</BF>
                                         <BG>0</BG>
                                         <BH>0</BH>
                                         <BI>0</BI>
                                         <BJ>0</BJ>
                                         <BN>0</BN>
                                         <BO>0</BO>
                                         <B_ITOGO>0</B_ITOGO>
                                         <B_PR>0</B_PR>
                                         <CA>0</CA>
                                         <CB>0</CB>
                                         <CC>0</CC>
                                         <CD>0</CD>
                                         <CE>0</CE>
                                         <CF>0</CF>
                                         <CG>0</CG>
                                         <CH>0</CH>
                                         <CI>0</CI>
                                         <CJ>0</CJ>
                                         <C_ITOGO>0</C_ITOGO>
                                         <C_PR>0</C_PR>
                                         <EA>0</EA>
                                         <EB>0</EB>
                                         <EC>0</EC>
                                         <ED>0</ED>
                                         <EE>0</EE>
                                         <EF>0</EF>
                                         <EG>0</EG>
                                         <EH>0</EH>
                                         <EI>0</EI>
                                         <EJ>0</EJ>
                                         <EK>0</EK>
                                         <EN>0</EN>
                                         <EO>0</EO>
                                         <E_ITOGO>0</E_ITOGO>
                                         <E_PR>0</E_PR>
                                         <RA>0</RA>
                                         <RB>0</RB>
                                         <RC>0</RC>
                                         <RD>0</RD>
                                         <RE>0</RE>
                                         <RF>0</RF>
                                         <RG>0</RG>
                                         <RH>0</RH>
                                         <RI>0</RI>
                                         <RJ>0</RJ>
                                         <RK>0</RK>
                                         <RL>0</RL>
                                         <RM>0</RM>
                                         <PA><%= Parent.SmetaRUNR %></PA>
                                         <PB><%= Parent.SmetaRUSP %></PB>
                                         <PC>1</PC>
                                         <PD>1</PD>
                                         <ITOGO>0</ITOGO>
                                         <R_PR>0</R_PR>
                                         <RC_16>0</RC_16>
                                         <RE_16>0</RE_16>
                                         <CALCBMASK>1</CALCBMASK>
                                         <BASE_INFO>1</BASE_INFO>
                                         <CURR_CENA>0</CURR_CENA>
                                         <BASE_CALC_INFO>15</BASE_CALC_INFO>
                                         <SOURCE_LEVEL_ID>0</SOURCE_LEVEL_ID>
                                         <CURR_CENA_INFO>0</CURR_CENA_INFO>
                                         <ID_VALUTE>1</ID_VALUTE>
                                         <VALUTE_CODE>RUB</VALUTE_CODE>
                                         <VALUTE_CURS>0</VALUTE_CURS>
                                         <VALUTE_DATE/>
                                         <TRANSP>0</TRANSP>
                                         <ZAG_SKL>0</ZAG_SKL>
                                         <ZAPCHAST>0</ZAPCHAST>
                                         <TARA>0</TARA>
                                         <NACEN>0</NACEN>
                                         <COMPLECT>0</COMPLECT>
                                         <BB_STORE>0</BB_STORE>
                                         <CB_STORE>0</CB_STORE>
                                         <CURR_CENA_STORE>0</CURR_CENA_STORE>
                                         <KOEFF_TYPE>0</KOEFF_TYPE>
                                     </CostLevel_Pos>
                    ' Unlike the base index block, whose coefficients are mostly the constant 1,
                    ' this block takes its coefficients from SmetaRUIndexRes. MA and DA get SMR2;
                    ' MB, MJ, M_PR, DB and DJ get MT2; MC, MM, DC and DM get EM2; MD and DD get
                    ' ZM2; ME, ML, DE and DL get OZ2; and MH gets ZUR2. MI alone comes from
                    ' Parent.SmetaRUIndex.ZUM2, not from this resource. PUNKTIND carries
                    ' SmetaRUIndexRes.SmetaRUTAB, and the calculation mode comes from
                    ' Smeta.SmetaRUIndexMode rather than the fixed 1 used in the base block.
                    CostLevel_Index2 = <CostLevel_Index ID=<%= Smeta.SmetaRUVC2 %>>
                                        <INDEX_GUID/>
                                        <ID_LEVEL_INDEX>0</ID_LEVEL_INDEX>
                                        <PUNKTIND><%= SmetaRUIndexRes.SmetaRUTAB %></PUNKTIND>
                                        <MA><%= SmetaRUIndexRes.SMR2 %></MA>
                                        <MB><%= SmetaRUIndexRes.MT2 %></MB>
                                        <MC><%= SmetaRUIndexRes.EM2 %></MC>
                                        <MD><%= SmetaRUIndexRes.ZM2 %></MD>
                                        <ME><%= SmetaRUIndexRes.OZ2 %></ME>
                                        <MF>0</MF>
                                        <MG>0</MG>
                                        <MH><%= SmetaRUIndexRes.ZUR2 %></MH>
                                        <MI><%= Parent.SmetaRUIndex.ZUM2 %></MI>
                                        <MJ><%= SmetaRUIndexRes.MT2 %></MJ>
                                        <MK>1</MK>
                                        <ML><%= SmetaRUIndexRes.OZ2 %></ML>
                                        <MM><%= SmetaRUIndexRes.EM2 %></MM>
                                        <M_PR><%= SmetaRUIndexRes.MT2 %></M_PR>
                                        <DA><%= SmetaRUIndexRes.SMR2 %></DA>
                                        <DB><%= SmetaRUIndexRes.MT2 %></DB>
                                        <DC><%= SmetaRUIndexRes.EM2 %></DC>
                                        <DD><%= SmetaRUIndexRes.ZM2 %></DD>
                                        <DE><%= SmetaRUIndexRes.OZ2 %></DE>
                                        <DJ><%= SmetaRUIndexRes.MT2 %></DJ>
                                        <DK>1</DK>
                                        <DL><%= SmetaRUIndexRes.OZ2 %></DL>
                                        <DM><%= SmetaRUIndexRes.EM2 %></DM>
                                        <INDEX_SPOSOBRASCH><%= Smeta.SmetaRUIndexMode %></INDEX_SPOSOBRASCH>
                                        <INDEX_INFO>-2</INDEX_INFO>
                                        <NMA/>
                                        <NMB/>
                                        <NMC/>
                                        <NMD/>
                                        <NME/>
                                        <NMF/>
                                        <NMG/>
                                        <NMH/>
                                        <NMI/>
                                        <NMJ/>
                                        <NMK/>
                                        <NML/>
                                        <NMM/>
                                        <NM_PR/>
                                        <NDA/>
                                        <NDB/>
                                        <NDC/>
                                        <NDD/>
                                        <NDE/>
                                        <NDJ/>
                                        <NDK/>
                                        <NDL/>
                                        <NDM/>
                                    </CostLevel_Index>
                End If
                ' The record for this resource itself. Its identity comes from GetId(), Caption,
                ' SmetaRUATYPE, Units and Code, and KOLL is fixed to "0". Code is written both as
                ' the TAB attribute and as ALTTAB, and Units both as EDIZM_NAME and
                ' EDIZM_FULLNAME. The BB to BE values appear three times, in the params, in the
                ' base cost level and, in MTSN mode, in the extra cost level, all from the same
                ' four properties. The base index block sets MA, MM, DA and DM to SmetaRUIndex and
                ' almost every other multiplier to 1, with MF and MG at 0. SEA is the fixed string
                ' "Eb+Ec+Ee", while the other formulas and the KJ and KK corrections come from the
                ' Parent line, and KB comes from this resource's SmetaRUCorr. Resources and
                ' WorksList are written empty, because the sub-resources are emitted as separate
                ' sibling records in the returned array rather than nested here.
                Dim Position = <Position ID=<%= GetId() %> NAME=<%= Caption %> ATYPE=<%= SmetaRUATYPE %> EDIZM_NAME=<%= Units %> KOLL="0" TAB=<%= Code %>>
                                   <Obj_Position_Params>
                                       <VIEW_NUMBER1><%= Parent.SmetaRuViewNumber %></VIEW_NUMBER1>
                                       <VIEW_NUMBER2><%= PodNumber %></VIEW_NUMBER2>
                                       <VIEW_NUMBER3>-1</VIEW_NUMBER3>
                                       <NUMBER1><%= Parent.SmetaRuNumber %></NUMBER1>
                                       <NUMBER2><%= PodNumber %></NUMBER2>
                                       <NUMBER3>0</NUMBER3>
                                       <RABMAT><%= SmetaRURABMAT %></RABMAT>
                                       <EDIZM_FULLNAME><%= Units %></EDIZM_FULLNAME>
                                       <EDIZM_RELATION>1</EDIZM_RELATION>
                                       <SKOLL/>
                                       <NORMARASH><%= SmetaRUPodstrokaRashod %></NORMARASH>
                                       <VRPZ><%= Parent.SmetaRUF %></VRPZ>
                                       <ALTTAB><%= Code %></ALTTAB>
                                       <TIPRAB><%= Parent.SmetaRUVR %></TIPRAB>
                                       <NORM_GUID/>
                                       <KODIR_GROUP_NAME>Сметные нормы списания</KODIR_GROUP_NAME>
                                       <KODIR_PODGROUP_NAME><%= SmetaRUKODIR_GROUP_NAME %></KODIR_PODGROUP_NAME>
                                       <ISGROUPOKP>0</ISGROUPOKP>
                                       <VIDRAB><%= Parent.SmetaRUTR %></VIDRAB>
                                       <UTV>0</UTV>
                                       <CLCMODE>0</CLCMODE>
                                       <TYPE_TRUD><%= SmetaRUTYPE_TRUD %></TYPE_TRUD>
                                       <ID_S_RES><%= ResId %></ID_S_RES>
                                       <BA>0</BA>
                                       <BB><%= SmetaRUBMAT %></BB>
                                       <BC><%= SmetaRUBEMM %></BC>
                                       <BD><%= SmetaRUBZPM %></BD>
                                       <BE><%= SmetaRUBOZP %></BE>
                                       <BF>0</BF>
                                       <BG>0</BG>
                                       <BH>0</BH>
                                       <BI>0</BI>
                                       <BJ>0</BJ>
                                       <B_PR>0</B_PR>
                                       <TAB_LONG/>
                                   </Obj_Position_Params>
                                   <PositionCosts>
                                       <CostLevel_Pos ID=<%= Smeta.SmetaRUVC %>>
                                           <ZONE_NAME/>
                                           <ID_LEVEL_VC>0</ID_LEVEL_VC>
                                           <BA>0</BA>
                                           <BB><%= SmetaRUBMAT %></BB>
                                           <BC><%= SmetaRUBEMM %></BC>
                                           <BD><%= SmetaRUBZPM %></BD>
                                           <BE><%= SmetaRUBOZP %></BE>
                                           <BF>0</BF>
                                           <BG>0</BG>
                                           <BH>0</BH>
                                           <BI>0</BI>
                                           <BJ>0</BJ>
                                           <BN>0</BN>
                                           <BO>0</BO>
                                           <B_ITOGO>0</B_ITOGO>
                                           <B_PR>0</B_PR>
                                           <CA>0</CA>
                                           <CB>0</CB>
                                           <CC>0</CC>
                                           <CD>0</CD>
                                           <CE>0</CE>
                                           <CF>0</CF>
                                           <CG>0</CG>
                                           <CH>0</CH>
                                           <CI>0</CI>
                                           <CJ>0</CJ>
                                           <C_ITOGO>0</C_ITOGO>
                                           <C_PR>0</C_PR>
                                           <EA>0</EA>
                                           <EB>0</EB>
                                           <EC>0</EC>
                                           <ED>0</ED>
                                           <EE>0</EE>
                                           <EF>0</EF>
                                           <EG>0</EG>
                                           <EH>0</EH>
                                           <EI>0</EI>
                                           <EJ>0</EJ>
                                           <EK>0</EK>
                                           <EN>0</EN>
                                           <EO>0</EO>
                                           <E_ITOGO>0</E_ITOGO>
                                           <E_PR>0</E_PR>
                                           <RA>0</RA>
                                           <RB>0</RB>
                                           <RC>0</RC>
                                           <RD>0</RD>
                                           <RE>0</RE>
                                           <RF>0</RF>
                                           <RG>0</RG>
                                           <RH>0</RH>
                                           <RI>0</RI>
                                           <RJ>0</RJ>
                                           <RK>0</RK>
                                           <RL>0</RL>
                                           <RM>0</RM>
                                           <PA><%= Parent.SmetaRUNR %></PA>
                                           <PB><%= Parent.SmetaRUSP %></PB>
                                           <PC>1</PC>
                                           <PD>1</PD>
                                           <ITOGO>0</ITOGO>
                                           <R_PR>0</R_PR>
                                           <RC_16>0</RC_16>
                                           <RE_16>0</RE_16>
                                           <CALCBMASK>1</CALCBMASK>
                                           <BASE_INFO>1</BASE_INFO>
                                           <CURR_CENA>0</CURR_CENA>
                                           <BASE_CALC_INFO>15</BASE_CALC_INFO>
                                           <SOURCE_LEVEL_ID>0</SOURCE_LEVEL_ID>
                                           <CURR_CENA_INFO>0</CURR_CENA_INFO>
                                           <ID_VALUTE>1</ID_VALUTE>
                                           <VALUTE_CODE>RUB</VALUTE_CODE>
                                           <VALUTE_CURS>0</VALUTE_CURS>
                                           <VALUTE_DATE/>
                                           <TRANSP>0</TRANSP>
                                           <ZAG_SKL>0</ZAG_SKL>
                                           <ZAPCHAST>0</ZAPCHAST>
                                           <TARA>0</TARA>
                                           <NACEN>0</NACEN>
                                           <COMPLECT>0</COMPLECT>
                                           <BB_STORE>0</BB_STORE>
                                           <CB_STORE>0</CB_STORE>
                                           <CURR_CENA_STORE>0</CURR_CENA_STORE>
                                           <KOEFF_TYPE>0</KOEFF_TYPE>
                                       </CostLevel_Pos>
                                       <%= CostLevel_Pos2 %>
                                   </PositionCosts>
                                   <Indexes>
                                       <CostLevel_Index ID=<%= Smeta.SmetaRUVC %>>
                                           <INDEX_GUID/>
                                           <ID_LEVEL_INDEX>0</ID_LEVEL_INDEX>
                                           <PUNKTIND/>
                                           <MA><%= SmetaRUIndex %></MA>
                                           <MB>1</MB>
                                           <MC>1</MC>
                                           <MD>1</MD>
                                           <ME>1</ME>
                                           <MF>0</MF>
                                           <MG>0</MG>
                                           <MH>1</MH>
                                           <MI>1</MI>
                                           <MJ>1</MJ>
                                           <MK>1</MK>
                                           <ML>1</ML>
                                           <MM><%= SmetaRUIndex %></MM>
                                           <M_PR>1</M_PR>
                                           <DA><%= SmetaRUIndex %></DA>
                                           <DB>1</DB>
                                           <DC>1</DC>
                                           <DD>1</DD>
                                           <DE>1</DE>
                                           <DJ>1</DJ>
                                           <DK>1</DK>
                                           <DL>1</DL>
                                           <DM><%= SmetaRUIndex %></DM>
                                           <INDEX_SPOSOBRASCH>1</INDEX_SPOSOBRASCH>
                                           <INDEX_INFO>-2</INDEX_INFO>
                                           <NMA/>
                                           <NMB/>
                                           <NMC/>
                                           <NMD/>
                                           <NME/>
                                           <NMF/>
                                           <NMG/>
                                           <NMH/>
                                           <NMI/>
                                           <NMJ/>
                                           <NMK/>
                                           <NML/>
                                           <NMM/>
                                           <NM_PR/>
                                           <NDA/>
                                           <NDB/>
                                           <NDC/>
                                           <NDD/>
                                           <NDE/>
                                           <NDJ/>
                                           <NDK/>
                                           <NDL/>
                                           <NDM/>
                                       </CostLevel_Index>
                                       <%= CostLevel_Index2 %>
                                   </Indexes>
                                   <Formuls>
                                       <SEA><%= "Eb+Ec+Ee" %></SEA>
                                       <SEB><%= Parent.SmetaRUFormulaBMAT %></SEB>
                                       <SEC><%= Parent.SmetaRUFormulaBEMM %></SEC>
                                       <SED><%= Parent.SmetaRUFormulaBZM %></SED>
                                       <SEE><%= Parent.SmetaRUFormulaBOZP %></SEE>
                                       <SEF>Bf</SEF>
                                       <SEG>Bg</SEG>
                                       <SEH>Bh</SEH>
                                       <SEI>Bi</SEI>
                                       <SEJ><%= Parent.SmetaRUFormulaENRP %></SEJ>
                                       <SEK><%= Parent.SmetaRUFormulaESPP %></SEK>
                                       <SEN/>
                                       <SEO/>
                                       <SRA><%= Parent.SmetaRUFormulaIPZ %></SRA>
                                       <SRB><%= Parent.SmetaRUFormulaIMAT %></SRB>
                                       <SRC><%= Parent.SmetaRUFormulaIEMM %></SRC>
                                       <SRD><%= Parent.SmetaRUFormulaIZM %></SRD>
                                       <SRE><%= Parent.SmetaRUFormulaIOZP %></SRE>
                                       <SRF>Ef</SRF>
                                       <SRG><%= Parent.SmetaRUFormulaITZR %></SRG>
                                       <SRH>Eh</SRH>
                                       <SRI>Ei</SRI>
                                       <SRJ><%= Parent.SmetaRUFormulaINR %></SRJ>
                                       <SRK><%= Parent.SmetaRUFormulaISP %></SRK>
                                       <SRL/>
                                       <SRM/>
                                       <SRN><%= Parent.SmetaRUFormulaINRP %></SRN>
                                       <SRO><%= Parent.SmetaRUFormulaISPP %></SRO>
                                   </Formuls>
                                   <Position_Corrections>
                                       <KA/>
                                       <KB><%= SmetaRUCorr %></KB>
                                       <KC/>
                                       <KD/>
                                       <KE/>
                                       <KF/>
                                       <KG/>
                                       <KH/>
                                       <KI/>
                                       <KJ><%= Parent.SmetaRUCorrNR %></KJ>
                                       <KK><%= Parent.SmetaRUCorrSP %></KK>
                                       <KL/>
                                       <KM/>
                                       <K_ITOGO/>
                                       <K_PR/>
                                       <CORRECTNODE/>
                                       <CORRECTNODE_1/>
                                   </Position_Corrections>
                                   <Resources>
                                       <SmetaResources/>
                                       <EtalonResources/>
                                   </Resources>
                                   <WorksList CONTENTS=""/>
                               </Position>
                ' Appended after all descendant records, so callers that write the array in order
                ' place this resource after everything beneath it.
                l.Add(Position)
            End If
            ' Returns a fresh array each time. Modifying it or its elements does not change the
            ' resource.
            Return l.ToArray
        End Get
        Set(ByVal value As XElement())

        End Set
    End Property
End Class
