' Renders one cost-estimate resource, read from a source XElement and tied to its owning position
' (and, for nested resources, a parent resource), as import-format XML. Two read-only views are
' built on demand from the same computed properties: a standalone EtalonResource element, and an
' array of SmetaResource elements that puts nested resources ahead of this one. Both read the
' shared Smeta settings, so MtsnMode, SmetaRUVC and SmetaRUVC2 must be set before either property
' is read. The property setters do nothing, so assigning to them has no effect.
Partial Friend Class CResource
    Private XObject As XElement
    Private PRes As CResource
    Private Position As CPosition
    ''' <summary>
    ''' Drawn from GetId when the object is constructed, before the constructor body runs; the value
    ''' is written as the ID attribute of the SmetaResource element.
    ''' </summary>
    Public ReadOnly ResId As Long = GetId()
    Public ReadOnly ResPodstrokaId As Long = GetId()
    Private Reses As List(Of CResource)
    Public Podstroka_Count As Integer = 1

    ''' <summary>
    ''' Used for a top-level resource, so PRes stays Nothing.
    ''' </summary>
    Public Sub New(ByVal XResource As XElement, ByVal ParentPosition As CPosition)
        Me.XObject = XResource
        Me.Position = ParentPosition
    End Sub

    ''' <summary>
    ''' Used for a resource nested under another resource, which is kept in PRes.
    ''' </summary>
    Public Sub New(ByVal XResource As XElement, ByVal ParentPosition As CPosition, ByVal ParentRes As CResource)
        Me.XObject = XResource
        Me.Position = ParentPosition
        Me.PRes = ParentRes
    End Sub

#Region "AsSmetaRUEtalonResource"


    ''' <summary>
    ''' Yields Nothing when Added is true and otherwise builds a fresh element on every read, so
    ''' changes to the underlying values show up in the next read.
    ''' </summary>
    Public Property AsSmetaRUEtalonResource As XElement
        Get
            If Not Me.Added Then
                Dim XCostLevel_Res As XElement = Nothing
                ' In MTSN mode a second cost level is built under the SmetaRUVC2 id. It carries
                ' the same four cost figures as the first. When the mode is off the variable stays
                ' Nothing, and embedding Nothing in the literal adds no child, so only one
                ' CostLevel_Res is written.
                If Smeta.MtsnMode Then
                    XCostLevel_Res = <CostLevel_Res ID=<%= Smeta.SmetaRUVC2 %>>
                                         <ZONE_NAME/>
                                         <ID_LEVEL_VC>0</ID_LEVEL_VC>
                                         <BB><%= Me.SmetaRUBMAT %></BB>
                                         <BC><%= Me.SmetaRUBEMM %></BC>
                                         <BD><%= Me.SmetaRUBZPM %></BD>
                                         <BE><%= Me.SmetaRUBOZP %></BE>
                                         <BASE_INFO>1</BASE_INFO>
                                     </CostLevel_Res>
                End If
                ' RASHOD takes the quantity with commas swapped for dots, so "1,25" is written as
                ' "1.25". Unlike the SmetaResource form, there is no ID, RASHOD_BASE, CORRECT,
                ' CLCMODE or status fields here.
                Return <EtalonResource NAME=<%= Me.SmetaRUName %>
                                           EDIZM_NAME=<%= Me.Units %>
                                           TAB=<%= Me.Code %>
                                           RABMAT=<%= Me.SmetaRURABMAT %>>
                           <ResourceCosts>
                               <CostLevel_Res ID=<%= Smeta.SmetaRUVC %>>
                                   <ZONE_NAME/>
                                   <ID_LEVEL_VC>0</ID_LEVEL_VC>
                                   <BB><%= Me.SmetaRUBMAT %></BB>
                                   <BC><%= Me.SmetaRUBEMM %></BC>
                                   <BD><%= Me.SmetaRUBZPM %></BD>
                                   <BE><%= Me.SmetaRUBOZP %></BE>
                                   <BASE_INFO>1</BASE_INFO>
                               </CostLevel_Res>
                               <%= XCostLevel_Res %>
                           </ResourceCosts>
                           <NORM_GUID/>
                           <NORM_PODGROUP>1</NORM_PODGROUP>
                           <KODIR_GROUP_NAME>Сметные нормы списания</KODIR_GROUP_NAME>
                           <KODIR_PODGROUP_NAME><%= Me.SmetaRUKODIR_GROUP_NAME %></KODIR_PODGROUP_NAME>
                           <ISGROUPOKP>0</ISGROUPOKP>
                           <ALTTAB/>
                           <EDIZM_FULLNAME><%= Me.Units %></EDIZM_FULLNAME>
                           <EDIZM_RELATION>1</EDIZM_RELATION>
                           <RASHOD><%= Me.SmetaRUQuantity.Replace(",", ".") %></RASHOD>
                           <VIDNR>0</VIDNR>
                           <UCH><%= Me.SmetaRUUCH %></UCH>
                           <TYPE_TRUD><%= Me.SmetaRUTYPE_TRUD %></TYPE_TRUD>
                           <BB><%= Me.SmetaRUBMAT %></BB>
                           <BC><%= Me.SmetaRUBEMM %></BC>
                           <BD><%= Me.SmetaRUBZPM %></BD>
                           <BE><%= Me.SmetaRUBOZP %></BE>
                       </EtalonResource>
            End If
            ' Reached only when Added is true; callers embedding this result get no element for
            ' the resource.
            Return Nothing
        End Get
        Set(value As XElement)

        End Set
    End Property

    ''' <summary>
    ''' Builds the list from the records of nested resources first, then appends this resource's own
    ''' record, so the array always has at least one element and its last one belongs to this
    ''' resource.
    ''' </summary>
    Public Property AsSmetaRUSmetaResource As XElement()
        Get

            Dim Ress As New List(Of XElement)
            For Each Res In Me.Resources
                If Not Res.Deleted Then
                    ' Each nested resource's array holds its own nested records followed by its
                    ' own record, and the whole array is taken; deleted ones are left out.
                    Ress.AddRange(Res.AsSmetaRUSmetaResource)
                End If
            Next
            Dim XCostLevel_Res As XElement = Nothing

            ' The optional second price level follows the same rule as in the EtalonResource form:
            ' it is present only in MTSN mode and is dropped from the output when Nothing.
            If Smeta.MtsnMode Then
                XCostLevel_Res = <CostLevel_Res ID=<%= Smeta.SmetaRUVC2 %>>
                                     <ZONE_NAME/>
                                     <ID_LEVEL_VC>0</ID_LEVEL_VC>
                                     <BB><%= Me.SmetaRUBMAT %></BB>
                                     <BC><%= Me.SmetaRUBEMM %></BC>
                                     <BD><%= Me.SmetaRUBZPM %></BD>
                                     <BE><%= Me.SmetaRUBOZP %></BE>
                                     <BASE_INFO>1</BASE_INFO>
                                 </CostLevel_Res>
            End If

            ' RASHOD here comes from SmetaRURashod as is, while RASHOD_BASE takes the estimate
            ' quantity with commas replaced by dots, for example "0,5" becomes "0.5".
            Dim resource = <SmetaResource ID=<%= Me.ResId %>
                                          NAME=<%= Me.SmetaRUName %>
                                          EDIZM_NAME=<%= Me.Units %>
                                          TAB=<%= Me.Code %>
                                          RABMAT=<%= Me.SmetaRURABMAT %>>
                               <ResourceCosts>
                                   <CostLevel_Res ID=<%= Smeta.SmetaRUVC %>>
                                       <ZONE_NAME/>
                                       <ID_LEVEL_VC>0</ID_LEVEL_VC>
                                       <BB><%= Me.SmetaRUBMAT %></BB>
                                       <BC><%= Me.SmetaRUBEMM %></BC>
                                       <BD><%= Me.SmetaRUBZPM %></BD>
                                       <BE><%= Me.SmetaRUBOZP %></BE>
                                       <BASE_INFO>1</BASE_INFO>
                                   </CostLevel_Res>
                                   <%= XCostLevel_Res %>
                               </ResourceCosts>
                               <NORM_GUID/>
                               <NORM_PODGROUP>1</NORM_PODGROUP>
                               <KODIR_GROUP_NAME>Сметные нормы списания</KODIR_GROUP_NAME>
                               <KODIR_PODGROUP_NAME><%= Me.SmetaRUKODIR_GROUP_NAME %></KODIR_PODGROUP_NAME>
                               <ISGROUPOKP>0</ISGROUPOKP>
                               <ALTTAB/>
                               <EDIZM_FULLNAME><%= Me.Units %></EDIZM_FULLNAME>
                               <EDIZM_RELATION>1</EDIZM_RELATION>
                               <RASHOD><%= Me.SmetaRURashod %></RASHOD>
                               <RASHOD_BASE><%= Me.SmetaRUQuantitySmeta.Replace(",", ".") %></RASHOD_BASE>
                               <CORRECT><%= Me.SmetaRUCorr %></CORRECT>
                               <VIDNR>0</VIDNR>
                               <UCH><%= Me.SmetaRUUCH %></UCH>
                               <STATUS_EDIT>0</STATUS_EDIT>
                               <STATUS_DOB_V_ZENU>0</STATUS_DOB_V_ZENU>
                               <STATUS_REC_CEN>0</STATUS_REC_CEN>
                               <TYPE_TRUD><%= Me.SmetaRUTYPE_TRUD %></TYPE_TRUD>
                               <NOTE/>
                               <CLCMODE><%= Me.SmetaRUCLCMODE %></CLCMODE>
                               <BB><%= Me.SmetaRUBMAT %></BB>
                               <BC><%= Me.SmetaRUBEMM %></BC>
                               <BD><%= Me.SmetaRUBZPM %></BD>
                               <BE><%= Me.SmetaRUBOZP %></BE>
                               <TAB_LONG/>
                           </SmetaResource>
            ' Added after the nested resources, which keeps this resource's record in the last
            ' slot of the returned array.
            Ress.Add(resource)
            Return Ress.ToArray
        End Get
        Set(value As XElement())

        End Set
    End Property

#End Region

End Class
