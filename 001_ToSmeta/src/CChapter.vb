' Builds the XML for one estimate chapter. A header element carries the chapter's ID, caption,
' number and a fresh GUID, plus fixed empty sign-off and correction blocks. Two structure elements
' start from GetSmetaRUStructElemR and then add each item of Positions, either in plain form or in
' the form with resources.
Partial Friend Class CChapter
    ''' <summary>
    ''' Assigned once per instance when it is constructed, so repeated reads of the header give the
    ''' same ID even though each read gives a different GUID.
    ''' </summary>
    Private ReadOnly ChID As Long = GetId()

    Public Sub New(XMLChapter As XElement)
        XChapter = XMLChapter
    End Sub

    Public Property AsSmetaRUObjStructElemR As XElement
        Get
            ' Every get builds a new element, and Guid.NewGuid gives a different GUID each time.
            ' FULLNAME and SHIFR come from Caption and Number, while ATYPE, UTV and SORTING are
            ' fixed values. Embedded values become attribute strings, and the sign-off and
            ' correction children are always empty apart from the three zero flags.
            Dim obj As XElement = <ObjStructElemR ID=<%= ChID %> FULLNAME=<%= Caption %> SHIFR=<%= Number %> ATYPE="4" UTV="0" GUID=<%= Guid.NewGuid %> SORTING="0" FULLNAME_LONG="" SHIFR_LONG="">
                                      <R_PR_Names>
                                          <NUMGLSSR>0</NUMGLSSR>
                                          <TIPRAB>-1</TIPRAB>
                                      </R_PR_Names>
                                      <Common>
                                          <OPISANIE/>
                                          <VELICHSTROBJ>0</VELICHSTROBJ>
                                          <EDIZM/>
                                      </Common>
                                      <StructElem_Personals>
                                          <ISPOLNIL_FIO/>
                                          <ISPOLNIL_DOLGN/>
                                          <PROVERIL_FIO/>
                                          <PROVERIL_DOLGN/>
                                          <UTVERDIL_FIO/>
                                          <UTVERDIL_DOLGN></UTVERDIL_DOLGN>
                                          <SUBPODR_NAME_ORG/>
                                          <SUBPODR_FIO/>
                                          <SUBPODR_DOLGN/>
                                      </StructElem_Personals>
                                      <Obj_StructElem_Corrections>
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
                                          <K_ITOGO/>
                                          <K_PR/>
                                          <CORRECTNODE/>
                                          <CORRECTNODE_1/>
                                          <REPLACECORRECTION>0</REPLACECORRECTION>
                                          <SPREADONEXISTSREC>0</SPREADONEXISTSREC>
                                          <CORRECTIONRULE>0</CORRECTIONRULE>
                                      </Obj_StructElem_Corrections>
                                  </ObjStructElemR>
            Return obj
        End Get
        Set(value As XElement)
        End Set
    End Property

    Public Property AsSmetaRUStructElemR As XElement
        Get
            Dim obj As XElement = GetSmetaRUStructElemR()
            For Each pos In Positions
                ' Single throws unless the base element has exactly one direct Positions child.
                ' The lookup runs again on every pass, and positions are appended in the order
                ' Positions yields them.
                obj.Elements("Positions").Single.Add(pos.AsSmetaRUPosition)
            Next
            Return obj
        End Get
        Set(value As XElement)
        End Set
    End Property

    Public Property AsSmetaRUStructElemRRes As XElement
        Get
            Dim obj As XElement = GetSmetaRUStructElemR()
            For Each pos In Positions
                ' This works the same way as AsSmetaRUStructElemR, except that each position
                ' contributes its resource-bearing XML instead of the plain form.
                obj.Elements("Positions").Single.Add(pos.AsSmetaRUPositionRes)
            Next
            Return obj
        End Get
        Set(value As XElement)
        End Set
    End Property

End Class
