' Builds one transport-cost sub-row of an estimate as a LINQ to XML Position element, using a
' source element and its parent position. The constructor stores the source element and the parent
' and takes an id. The attribute properties read the source and fall back to an empty string. The
' Smeta* properties reformat those values into the forms the output expects. AsSmetaRUPodstroka
' ties everything together: it first asks the parent for sub-row numbering, then embeds names,
' quantity, price, coefficient and the looked-up index around fixed field values, with shared
' Smeta data supplying the index list and cost-level id.
Option Compare Text

''' <summary>
''' Apart from PosId, no output is stored; every property recomputes its value from the source
''' element or the parent on each read.
''' </summary>
Class CTransportation
    ''' <summary>
    ''' Source element whose Caption, Units, Code, PriceBase, KB and IndexCode attributes feed the
    ''' properties below; nothing here modifies it.
    ''' </summary>
    Private ReadOnly XObject As Xml.Linq.XElement
    ''' <summary>
    ''' Supplies mass, quantity, numbering, work type and index info; it must not be Nothing when
    ''' AsSmetaRUPodstroka is read.
    ''' </summary>
    Private ReadOnly Parent As CPosition
    Private Shared PosNumber As Integer

    ''' <summary>
    ''' Set once from GetId in the constructor; the emitted Position element takes its own separate
    ''' GetId value.
    ''' </summary>
    Public PosId As Integer

    Sub New(XMLItem As Xml.Linq.XElement, ParentPos As CPosition)
        PosId = GetId()
        XObject = XMLItem
        Parent = ParentPos
    End Sub

    ReadOnly Property Caption() As String
        Get
            ' Each attribute property below returns "" when its attribute is absent, so callers
            ' never get Nothing from them.
            If XObject.@Caption IsNot Nothing Then
                Return XObject.@Caption
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property Units() As String
        Get
            If XObject.@Units IsNot Nothing Then
                Return XObject.@Units
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property Code() As String
        Get
            If XObject.@Code IsNot Nothing Then
                Return XObject.@Code
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property PriceBase() As String
        Get
            If XObject.@PriceBase IsNot Nothing Then
                Return XObject.@PriceBase
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property KB() As String
        Get
            If XObject.@KB IsNot Nothing Then
                Return XObject.@KB
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property IndexCode() As String
        Get
            If XObject.@IndexCode IsNot Nothing Then
                Return XObject.@IndexCode
            Else
                Return ""
            End If
        End Get
    End Property

    ReadOnly Property SmetaRUIndex() As CIndex
        Get
            ' Codes are compared with the = operator, which ignores case under Option Compare
            ' Text, so "abc" matches "ABC". Count and First each run the query, and every read of
            ' this property searches again.
            Dim L = From K In Smeta.Indexes Where K.Code = IndexCode
            If L.Count > 0 Then
                Return L.First
            Else
                ' When nothing matches, a default CIndex is returned, so the index fields in the
                ' output come from its defaults instead of failing.
                Return New CIndex
            End If
        End Get
    End Property

    'RUB_TOTAL
    ReadOnly Property SmetaRUB_ITOGO As String
        Get
            ' Turns a decimal comma into a dot, e.g. "1234,56" becomes "1234.56"; a missing price
            ' gives an empty B_ITOGO.
            Return PriceBase.Replace(",", ".")
        End Get
    End Property

    'RUk_TOTAL
    ReadOnly Property SmetaRUK_ITOGO As String
        Get
            ' Prefixes the coefficient with "*" as a multiplier, e.g. KB "1,15" gives "*1,15" with
            ' the comma kept; with no KB, Nothing leaves K_ITOGO as an empty element.
            If KB.Length > 0 Then
                Return $"*{KB}"
            Else
                Return Nothing
            End If
        End Get
    End Property

    'RUTAB
    ReadOnly Property SmetaRUTAB As String
        Get
            If Code IsNot Nothing Then
                Dim T As String
                ' Swaps a leading code prefix for "т". The pattern needs Ф or Т, then С, an
                ' optional second С, then Ц, п, г, an optional т and an optional hyphen. So
                ' "ФССЦпг-03-21-01-010" becomes "т03-21-01-010". The regex is case-sensitive,
                ' since Option Compare Text does not apply to it.
                T = Text.RegularExpressions.Regex.Replace(Code, "^[ФТ]СС?Цпгт?-?", "т")
                ' Keeps at most 42 characters; the unshortened code still goes into ALTTAB in
                ' full.
                If T.Length > 42 Then T = T.Substring(0, 42)
                Return T
            Else
                Return ""
            End If
        End Get
    End Property

    'RUKOLL
    ReadOnly Property SmetaRUKOLL As String
        Get
            Try
                ' Quantity is parent mass times parent quantity divided by 1000, rounded to 5
                ' decimals through Decimal. Dots become the current culture's decimal separator
                ' before CDbl, and the result is turned back into dot form. Mass "2.5" and
                ' quantity "12" give 2.5*12/1000 = "0.03".
                Dim Sep = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
                Return CStr(Math.Round(CDec(CDbl(Parent.Mass.Replace(".", Sep)) * CDbl(Parent.SmetaRUQuantity.Replace(".", Sep)) / 1000), 5)).Replace(",", ".")
            Catch Ex As Exception
                ' Any failure, such as a missing or non-numeric mass or quantity, a null parent or
                ' an overflow, yields "0" instead of an exception.
                Return "0"
            End Try
        End Get
    End Property

    'RUPODSTROKA
    ReadOnly Property AsSmetaRUPodstroka As Xml.Linq.XElement
        Get
            ' Runs before the element is built, so whatever it updates on Parent is in place when
            ' Podstroka_Count is read for VIEW_NUMBER3 and NUMBER3. Each read of this property
            ' repeats this call and the GetId call.
            Parent.PodNumber()
            ' The ID comes from a new GetId call, not PosId. The variable parts are the name,
            ' unit, quantity (KOLL), shortened code (TAB) with the full code in ALTTAB, parent
            ' numbering and work type, base price in B_ITOGO, the matched index's SmetaRUTAB and
            ' EM in PUNKTIND, MM and DM, the parent's index info and the coefficient in K_ITOGO.
            ' Smeta.SmetaRUVC is the ID of both the cost level and the index level, and every
            ' other field is a fixed value.
            Dim XP =
<Position ID=<%= GetId() %> NAME=<%= Caption %> ATYPE="21" EDIZM_NAME=<%= Units %> KOLL=<%= SmetaRUKOLL %> TAB=<%= SmetaRUTAB %>>
    <Obj_Position_Params>
        <VIEW_NUMBER1><%= Parent.SmetaRuViewNumber %></VIEW_NUMBER1>

        <VIEW_NUMBER2>0</VIEW_NUMBER2>
        <VIEW_NUMBER3><%= Parent.Podstroka_Count %></VIEW_NUMBER3>
        <NUMBER1><%= Parent.SmetaRuNumber %></NUMBER1>

        <NUMBER2>0</NUMBER2>
        <NUMBER3><%= Parent.Podstroka_Count %></NUMBER3>
        <RABMAT>0</RABMAT>
        <EDIZM_FULLNAME><%= Units %></EDIZM_FULLNAME>
        <EDIZM_RELATION>1</EDIZM_RELATION>
        <SKOLL/>
        <NORMARASH>0</NORMARASH>
        <VRPZ>700008</VRPZ>
        <ALTTAB><%= Code %></ALTTAB>
        <TIPRAB><%= Parent.SmetaRUVR %></TIPRAB>
        <NORM_GUID/>
        <KODIR_GROUP_NAME>Сметные нормы списания</KODIR_GROUP_NAME>
        <KODIR_PODGROUP_NAME>Коды ценников</KODIR_PODGROUP_NAME>
        <ISGROUPOKP>0</ISGROUPOKP>
        <VIDRAB>10</VIDRAB>
        <UTV>0</UTV>
        <CLCMODE>134217728</CLCMODE>
        <TYPE_TRUD>0</TYPE_TRUD>
        <ID_S_RES>0</ID_S_RES>
        <BA>0</BA>
        <BB>0</BB>
        <BC>0</BC>
        <BD>0</BD>
        <BE>0</BE>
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
            <BB>0</BB>
            <BC>0</BC>
            <BD>0</BD>
            <BE>0</BE>
            <BF>0</BF>
            <BG>0</BG>
            <BH>0</BH>
            <BI>0</BI>
            <BJ>0</BJ>
            <BN>0</BN>
            <BO>0</BO>
            <B_ITOGO><%= SmetaRUB_ITOGO %></B_ITOGO>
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
            <PA>0</PA>
            <PB>0</PB>
            <PC>1</PC>
            <PD>1</PD>
            <ITOGO>0</ITOGO>
            <R_PR>0</R_PR>
            <RC_16>0</RC_16>
            <RE_16>0</RE_16>
            <CALCBMASK>0</CALCBMASK>
            <BASE_INFO>2</BASE_INFO>
            <CURR_CENA>0</CURR_CENA>
            <BASE_CALC_INFO>8</BASE_CALC_INFO>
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
    </PositionCosts>
    <Indexes>
        <CostLevel_Index ID=<%= Smeta.SmetaRUVC %>>
            <INDEX_GUID/>
            <ID_LEVEL_INDEX>0</ID_LEVEL_INDEX>
            <PUNKTIND><%= SmetaRUIndex.SmetaRUTAB %></PUNKTIND>
            <MA>1</MA>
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
            <MM><%= SmetaRUIndex.EM %></MM>
            <M_PR>1</M_PR>
            <DA>1</DA>
            <DB>1</DB>
            <DC>1</DC>
            <DD>1</DD>
            <DE>1</DE>
            <DJ>1</DJ>
            <DK>1</DK>
            <DL>1</DL>
            <DM><%= SmetaRUIndex.EM %></DM>
            <INDEX_SPOSOBRASCH>2</INDEX_SPOSOBRASCH>
            <INDEX_INFO><%= Parent.SmetaRUIndexInfo %></INDEX_INFO>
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
    </Indexes>
    <Formuls>
        <SEA>Eb+Ec+Ee</SEA>
        <SEB>Bb</SEB>
        <SEC>Bc-Bd+Ed</SEC>
        <SED>Bd</SED>
        <SEE>Be</SEE>
        <SEF>Bf</SEF>
        <SEG>Bg</SEG>
        <SEH>Bh</SEH>
        <SEI>Bi</SEI>
        <SEJ>Pa</SEJ>
        <SEK>Pb*если(T68104559=1;1;T25861101)</SEK>
        <SEN/>
        <SEO/>
        <SRA>Rb+Rc+Re</SRA>
        <SRB>Eb</SRB>
        <SRC>Bc-Bd+Ed</SRC>
        <SRD>Ed</SRD>
        <SRE>Ee</SRE>
        <SRF>Ef</SRF>
        <SRG>Eg</SRG>
        <SRH>Eh</SRH>
        <SRI>Ei</SRI>
        <SRJ>(Re+Rd)*Rn/100</SRJ>
        <SRK>(Re+Rd)*Ro/100</SRK>
        <SRL/>
        <SRM/>
        <SRN>ОКР(Ej;T68113055)</SRN>
        <SRO>ОКР(Ek;T68113055)</SRO>
        <NUMBER_VR_NAME>Строка по умолчанию</NUMBER_VR_NAME>
    </Formuls>
    <Position_Corrections>
        <KA/>
        <KB/>
        <KC/>
        <KD/>
        <KE/>
        <KF/>
        <KG/>
        <KH/>
        <KI/>
        <KJ/>
        <KK/>
        <KL/>
        <KM/>
        <K_ITOGO><%= SmetaRUK_ITOGO %></K_ITOGO>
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
            ' A new element is built on each read, and this class keeps no reference to it.
            Return (XP)
        End Get
    End Property

End Class
