' Builds the empty Smeta.RU templates and holds the work-type values that CheckER2001, UpdateER
' and UpdateDocProperties use on a GrandSmeta document.
Partial Public Class CSmeta

    ''' <summary>
    ''' Вариант вида работ (Value элемента Item параметра "Виды работ 2001г")
    ''' </summary>
    Public Property Isn_Var As String = ""

    ''' <summary>
    ''' Коэффициент единицы измерения для нормативов НР и СП
    ''' </summary>
    Public Property Ed_izem_koeff As String

    ''' <summary>
    ''' Свойства документа GrandSmeta
    ''' </summary>
    Private ReadOnly Property DocProperties As XElement
        Get
            ' Gets the Properties child of the XSmeta root; LINQ to XML returns Nothing when there
            ' is no such child, so callers must handle a document without Properties.
            Return XSmeta.Root.Element("Properties")
        End Get
    End Property

    ''' <summary>
    ''' Builds a name in no namespace, which matches the element names of the templates below, since
    ''' they declare no namespace.
    ''' </summary>
    Private Shared Function QN(Name As String) As XName
        Return XName.Get(Name)
    End Function

    ''' <summary>
    ''' Пустой документ Smeta.RU с параметрами объекта (windows-1251 при сохранении)
    ''' </summary>
    Private Function GetXMLTempl() As XDocument
        ' On .NET Core the windows-1251 code page is not available until this provider is
        ' registered, so the encoding named in the declaration below could not be resolved when
        ' the document is written.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        ' Each call builds a new XDocument from the literal, so callers can change the result
        ' freely. The embedded SmetaRU members supply the search paths, region, cost level,
        ' corrections and calculation settings. VCenah joins its values with single spaces, so
        ' {"1","2"} becomes "1 2". ISCLC starts at 1 and the INDEX_SPOSOBRASCH_OBJ element follows
        ' it directly, which GetXMLTemplRes depends on. The section item and the object item for
        ' direct costs have IDs 1 and 2, so their IDs differ.
        Return <?xml version="1.0" encoding="windows-1251"?>
               <Document Generator="Smeta.RU">
                   <Object FullName="">
                       <Obj_Params>
                           <%= SmetaRUSearchPathes %>
                           <Obj_Description>
                               <%= SmetaRURegion %>
                               <%= SmetaRUSUBREGION %>
                           </Obj_Description>
                           <Obj_CostLevels>
                               <CostLevel ID=<%= SmetaRUVC %>>
                                   <Composes><%= SmetaRU_Index_Itog_Compose %></Composes>
                               </CostLevel>
                           </Obj_CostLevels>
                           <%= SmetaRU_Obj_Corrections %>
                           <TN><%= SmetaRUTN %></TN>
                           <VCenah><%= String.Join(" ", SmetaRUVCenah) %></VCenah>
                           <Opisanie><%= SmetaRUOpisanie %></Opisanie>
                           <Obj_Names NAME_STROYKI=""/>
                           <Obj_Personals ISPOLNIL_FIO="" PROVERIL_FIO="" UTVERDIL_FIO=""/>
                           <CalcParams>
                               <ISCLC>1</ISCLC>
                               <%= SmetaRUINDEX_SPOSOBRASCH_OBJ %>
                               <MODE_KOMPNS_ST><%= SmetaRUMODE_KOMPNS_ST %></MODE_KOMPNS_ST>
                               <NR_OT_ZPM><%= SmetaRUNR_OT_ZPM %></NR_OT_ZPM>
                               <SP_OT_ZPM><%= SmetaRUSP_OT_ZPM %></SP_OT_ZPM>
                               <PRECIT>2</PRECIT>
                           </CalcParams>
                           <TR Name="">
                               <Vars>
                                   <Var VARC="NRSPOK">
                                       <VAR_ITOG VALUE="0"/>
                                   </Var>
                               </Vars>
                           </TR>
                       </Obj_Params>
                       <ObjStructElems>
                           <ObjStructElemLS ID="1" FULLNAME=""/>
                       </ObjStructElems>
                       <StructElems>
                           <StructElemLS ID="1">
                               <LVars/>
                               <Itogs>
                                   <StandartItog ID="1" AVAR="ПЗ" NAME="Прямые затраты">
                                       <NUMBER>1</NUMBER>
                                       <VID><NAME>ПЗ</NAME><DESCR>Прямые затраты</DESCR><IS_SYSTEM>1</IS_SYSTEM><FACTOR_TYPE>0</FACTOR_TYPE></VID>
                                   </StandartItog>
                               </Itogs>
                           </StructElemLS>
                       </StructElems>
                       <Itogs>
                           <StandartItog ID="2" AVAR="ПЗ" NAME="Прямые затраты">
                               <NUMBER>1</NUMBER>
                               <VID><NAME>ПЗ</NAME><DESCR>Прямые затраты</DESCR><IS_SYSTEM>1</IS_SYSTEM><FACTOR_TYPE>0</FACTOR_TYPE></VID>
                           </StandartItog>
                       </Itogs>
                   </Object>
               </Document>
    End Function

    ''' <summary>
    ''' Пустой документ Smeta.RU для ресурсной выгрузки: способ расчета индексов и ISCLC ресурсного метода
    ''' </summary>
    Private Function GetXMLTemplRes() As XDocument
        ' Starts from the base template, so the resource document differs from it only in the two
        ' CalcParams entries changed below.
        Dim ds = GetXMLTempl()
        ' Single throws unless there is exactly one CalcParams; the template always has one.
        Dim CalcParams = ds.Root.<Object>.<Obj_Params>.<CalcParams>.Single
        CalcParams.<ISCLC>.Single.Value = SmetaRUISCLCRes
        ' Removes every INDEX_SPOSOBRASCH_OBJ element the base template inserted. If there is
        ' none, nothing is removed and nothing fails.
        CalcParams.<INDEX_SPOSOBRASCH_OBJ>.Remove()
        ' Inserting right after ISCLC puts the resource value where the base one was, before
        ' MODE_KOMPNS_ST, so the order of CalcParams stays the same.
        CalcParams.<ISCLC>.Single.AddAfterSelf(SmetaRUINDEX_SPOSOBRASCH_OBJRes)
        Return ds
    End Function
End Class
