' Builds the exchange-format position records for one resource and for the resources nested under
' it, returning them all as one flat array. The getter fills a single Position element from this
' resource's own values, the numbering, formulas and correction factors of its Parent line, and
' the cost-level id held by Smeta. It then appends whatever the same property yields on each
' nested resource, so nesting is handled by recursion. Reading the property changes state, because
' this resource's Podstroka_Count grows by one for every nested record appended. The array holds
' this resource's record first, then nested records in the order of Resources.
Imports System.Xml.Linq

Partial Friend Class CResource

    ''' <summary>
    ''' The setter has an empty body, so an assigned array is discarded and the next read rebuilds
    ''' every record from the current state. Each read returns a new array and never Nothing. The
    ''' array is empty when Transportation is not True and PRes is Nothing.
    ''' </summary>
    Property AsSmetaRUPodstrokaRes As XElement()
        Get
            ' Collects records in output order. When the condition below fails it stays empty, so
            ' the caller gets a zero-length array rather than Nothing.
            Dim L As New List(Of XElement)
            ' This gates the whole record set. With Transportation not True and PRes Nothing, no
            ' Position is built and the nested Resources are not visited, so a nested resource's
            ' own records are left out too.
            If Me.Transportation = True Or Me.PRes IsNot Nothing Then
                ' Both values are embedded below as children of PositionCosts and Indexes. LINQ to
                ' XML adds no content for an embedded Nothing, so in that case those containers
                ' hold only their CostLevel element.
                Dim TransportationXElement = Nothing
                Dim PResXElement As XElement = Nothing

                ' This is the third numbering level. It stays 0 when there is no PRes and
                ' otherwise copies the PRes counter as it stands now. For example, a
                ' PRes.Podstroka_Count of 4 writes 4 into both VIEW_NUMBER3 and NUMBER3, and a
                ' missing PRes writes 0 into both.
                Dim PResPodstroka_Count As Integer = 0
                If Me.PRes IsNot Nothing Then
                    PResPodstroka_Count = Me.PRes.Podstroka_Count
                End If

                ' Embedded expressions are evaluated here, so the Parent values and the PRes count
                ' are captured before the loop below raises this resource's own counter. Numbering
                ' comes from Parent.SmetaRuViewNumber or SmetaRuNumber, then
                ' Parent.Podstroka_Count, then PResPodstroka_Count. Smeta.SmetaRUVC labels both
                ' CostLevel_Pos and CostLevel_Index. BB to BE appear twice, SmetaRUB_ITOGO fills
                ' B_ITOGO and C_ITOGO, and SmetaRUIndex fills MA, MM, DA and DM while the other
                ' multipliers stay 1. Formulas, KJ and KK come from Parent, and KB comes from this
                ' resource.
                Dim Position = <Position ID=<%= Me.ResPodstrokaId %> NAME=<%= Me.Caption %> ATYPE=<%= Me.SmetaRUATYPE %> EDIZM_NAME=<%= Me.Units %> KOLL=<%= Me.SmetaRUKOLL %> TAB=<%= Me.Code %>>
                                   <Obj_Position_Params>
                                       <VIEW_NUMBER1><%= Parent.SmetaRuViewNumber %></VIEW_NUMBER1>
                                       <VIEW_NUMBER2><%= Parent.Podstroka_Count %></VIEW_NUMBER2>
                                       <VIEW_NUMBER3><%= PResPodstroka_Count %></VIEW_NUMBER3>
                                       <NUMBER1><%= Parent.SmetaRuNumber %></NUMBER1>
                                       <NUMBER2><%= Parent.Podstroka_Count %></NUMBER2>
                                       <NUMBER3><%= PResPodstroka_Count %></NUMBER3>
                                       <RABMAT><%= Me.SmetaRURABMAT %></RABMAT>
                                       <EDIZM_FULLNAME><%= Me.Units %></EDIZM_FULLNAME>
                                       <EDIZM_RELATION>1</EDIZM_RELATION>
                                       <SKOLL><%= Me.SmetaRUSKOLL %></SKOLL>
                                       <NORMARASH><%= Me.SmetaRUPodstrokaRashod %></NORMARASH>
                                       <VRPZ><%= Me.SmetaRUVRPZ %></VRPZ>
                                       <ALTTAB><%= Me.Code %></ALTTAB>
                                       <TIPRAB><%= Me.SmetaRUTIPRAB %></TIPRAB>
                                       <NORM_GUID/>
                                       <KODIR_GROUP_NAME>Сметные нормы списания</KODIR_GROUP_NAME>
                                       <KODIR_PODGROUP_NAME><%= Me.SmetaRUKODIR_GROUP_NAME %></KODIR_PODGROUP_NAME>
                                       <ISGROUPOKP>0</ISGROUPOKP>
                                       <VIDRAB><%= Me.SmetaRUVIDRAB %></VIDRAB>
                                       <UTV>0</UTV>
                                       <CLCMODE>0</CLCMODE>
                                       <TYPE_TRUD><%= Me.SmetaRUTYPE_TRUD %></TYPE_TRUD>
                                       <ID_S_RES><%= Me.ResId %></ID_S_RES>
                                       <BA>0</BA>
                                       <BB><%= Me.SmetaRUBMAT %></BB>
                                       <BC><%= Me.SmetaRUBEMM %></BC>
                                       <BD><%= Me.SmetaRUBZPM %></BD>
                                       <BE><%= Me.SmetaRUBOZP %></BE>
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
                                           <BB><%= Me.SmetaRUBMAT %></BB>
                                           <BC><%= Me.SmetaRUBEMM %></BC>
                                           <BD><%= Me.SmetaRUBZPM %></BD>
                                           <BE><%= Me.SmetaRUBOZP %></BE>
                                           <BF>0</BF>
                                           <BG>0</BG>
                                           <BH>0</BH>
                                           <BI>0</BI>
                                           <BJ>0</BJ>
                                           <BN>0</BN>
                                           <BO>0</BO>
                                           <B_ITOGO><%= Me.SmetaRUB_ITOGO %></B_ITOGO>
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
                                           <C_ITOGO><%= Me.SmetaRUB_ITOGO %></C_ITOGO>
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
                                           <ITOGO><%= Me.SmetaRUB_ITOGO %></ITOGO>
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
                                       <%= TransportationXElement %>
                                   </PositionCosts>
                                   <Indexes>
                                       <CostLevel_Index ID=<%= Smeta.SmetaRUVC %>>
                                           <INDEX_GUID/>
                                           <ID_LEVEL_INDEX>0</ID_LEVEL_INDEX>
                                           <PUNKTIND/>
                                           <MA><%= Me.SmetaRUIndex %></MA>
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
                                           <MM><%= Me.SmetaRUIndex %></MM>
                                           <M_PR>1</M_PR>
                                           <DA><%= Me.SmetaRUIndex %></DA>
                                           <DB>1</DB>
                                           <DC>1</DC>
                                           <DD>1</DD>
                                           <DE>1</DE>
                                           <DJ>1</DJ>
                                           <DK>1</DK>
                                           <DL>1</DL>
                                           <DM><%= Me.SmetaRUIndex %></DM>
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
                                       <%= PResXElement %>
                                   </Indexes>
                                   <Formuls>
                                       <SEA>Eb+Ec+Ee</SEA>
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
                                       <KB><%= Me.SmetaRUCorr %></KB>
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

                ' The XML literal already yields an XElement. Giving the type explicitly only
                ' makes the element added to L plainly typed.
                Dim asPosition As XElement = Position
                ' This resource's own record always goes in first, ahead of every record produced
                ' by its nested resources.
                L.Add(asPosition)

                ' Nested resources become sibling records in the same flat array and are not
                ' placed inside the empty Resources element of the Position. Each child applies
                ' the same gate. A child with Transportation not True and no PRes contributes
                ' nothing, and its own children are skipped with it.
                For Each r In Me.Resources
                    ' The recursion follows the nesting of Resources, so records from deeper
                    ' levels come right after their ancestor's record, depth first, before the
                    ' next sibling's records.
                    For Each xe In r.AsSmetaRUPodstrokaRes
                        ' This counts every record a child returns, including records from that
                        ' child's own descendants, and it counts each one after the record has
                        ' been built. For example, two children returning 1 and 3 records raise
                        ' this counter by 4 and leave L with 5 elements. The getter never resets
                        ' the counter, so each further read adds the same amount again.
                        Me.Podstroka_Count += 1
                        L.Add(xe)
                    Next

                Next
            End If
            ' ToArray copies the list into a new array. Changes to that array therefore do not
            ' affect any later read, which builds its records again from scratch.
            Return L.ToArray
        End Get
        Set(value As XElement())

        End Set
    End Property
End Class
