' Supplies the estimate documents to convert and builds the element for price indexes applied
' after the estimate total. AsGrandXMLList returns the single stored XSmeta when one is set.
' Otherwise it hands XSmetaSRU to GSmeta and takes both its document list and its Log.
' SmetaRU_Index_Itog_Compose reads the SmetaRUIndex values into a fixed sequence of child
' elements. Option Compare Text makes the string comparisons below case-insensitive.
Option Compare Text

Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Partial Public Class CSmeta

    ''' <summary>
    ''' Setting this to a document makes AsGrandXMLList return a one-item list holding it instead of
    ''' consulting GSmeta.
    ''' </summary>
    Private WriteOnly Property AsGrandXML As XDocument
        Set(value As XDocument)
            XSmeta = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on every read, so callers may modify it without touching XSmeta.
    ''' </summary>
    Private ReadOnly Property AsGrandXMLList As List(Of XDocument)
        Get
            Dim PResult As New List(Of XDocument)
            If XSmeta IsNot Nothing Then
                PResult.Add(XSmeta)
            Else
                '  возможно, единственный документ сметы
                Dim GS As New GSmeta(XSmetaSRU)
                PResult = GS.AsGrandXMLList
                ' Overwrites this object's Log, so each read through this branch replaces earlier
                ' log contents with GSmeta's.
                Log = GS.Log
            End If
            Return PResult
        End Get
    End Property

    ''' <summary>
    ''' Produces Index_Itog_Compose with its attributes, a Level_Index_Itog_Params block and an
    ''' empty Level_Rules, or Nothing when the mode does not apply.
    ''' </summary>
    Private ReadOnly Property SmetaRU_Index_Itog_Compose As XElement
        Get
            ' Because of Option Compare Text, "total" or "SMR" also match. And is not
            ' short-circuiting, so both operands are always evaluated.
            If Mode2020 And (IndexesMode = "Total" Or IndexesMode = "Smr") Then
                Dim Index_ItogCompose = New XElement("Index_Itog_Compose")
                With Index_ItogCompose
                    ' GetId is called on each read of this property.
                    .Add(New XAttribute("ID", GetId()))
                    .Add(New XAttribute("LORDER", "0"))
                    .Add(New XAttribute("ATYPE", "3"))
                    .Add(New XAttribute("NAME", "Индексы за итогом"))
                    Dim Level_Index_Itog_Params = New XElement("Level_Index_Itog_Params")
                    With Level_Index_Itog_Params
                        ' The ten M elements carry every SmetaRUIndex value.
                        .Add(New XElement("MA",
                                          SmetaRUIndex.SMRSC
                                          ))
                        .Add(New XElement("MB",
                                          SmetaRUIndex.MAT
                                          ))
                        .Add(New XElement("MC",
                                          SmetaRUIndex.EMM
                                          ))
                        .Add(New XElement("MD",
                                          SmetaRUIndex.ZPM
                                          ))
                        .Add(New XElement("ME",
                                          SmetaRUIndex.OZP
                                          ))
                        .Add(New XElement("MJ",
                                          SmetaRUIndex.Oborud
                                          ))
                        .Add(New XElement("MK",
                                          SmetaRUIndex.Other
                                          ))
                        .Add(New XElement("ML",
                                          SmetaRUIndex.Puskonal
                                          ))
                        .Add(New XElement("MM",
                                          SmetaRUIndex.Perevoz
                                          ))
                        .Add(New XElement("MN",
                                          SmetaRUIndex.OtherZatr
                                          ))

                        ' The six D elements repeat only SMRSC, MAT, Oborud, Other, Puskonal and
                        ' Perevoz. EMM, ZPM, OZP and OtherZatr have no D counterpart.
                        .Add(New XElement("DA",
                                          SmetaRUIndex.SMRSC
                                          ))
                        .Add(New XElement("DB",
                                          SmetaRUIndex.MAT
                                          ))
                        .Add(New XElement("DJ",
                                          SmetaRUIndex.Oborud
                                          ))
                        .Add(New XElement("DK",
                                          SmetaRUIndex.Other
                                          ))
                        .Add(New XElement("DL",
                                          SmetaRUIndex.Puskonal
                                          ))
                        .Add(New XElement("DM",
                                          SmetaRUIndex.Perevoz
                                          ))

                        ' Each M and D element has an N-prefixed partner with the same suffix,
                        ' always written empty.
                        .Add(New XElement("NMA", ""))
                        .Add(New XElement("NMB", ""))
                        .Add(New XElement("NMC", ""))
                        .Add(New XElement("NMD", ""))
                        .Add(New XElement("NME", ""))
                        .Add(New XElement("NMJ", ""))
                        .Add(New XElement("NMK", ""))
                        .Add(New XElement("NML", ""))
                        .Add(New XElement("NMM", ""))
                        .Add(New XElement("NMN", ""))
                        .Add(New XElement("NDA", ""))
                        .Add(New XElement("NDB", ""))
                        .Add(New XElement("NDJ", ""))
                        .Add(New XElement("NDK", ""))
                        .Add(New XElement("NDL", ""))
                        .Add(New XElement("NDM", ""))

                        .Add(New XElement("NOTE",
                                          SmetaRUIndex.Note
                                          ))
                        .Add(New XElement("SPOSOBRASCH",
                                          SmetaRUINDEX_SPOSOBRASCH
                                          ))
                    End With
                    ' Parameters are added before Level_Rules, so the output keeps that child
                    ' order.
                    Index_ItogCompose.Add(Level_Index_Itog_Params)
                    .Add(New XElement("Level_Rules", ""))
                End With
                Return Index_ItogCompose
            End If
            ' If this is passed to an XContainer.Add call, LINQ to XML ignores Nothing, so no
            ' index section appears.
            Return Nothing
        End Get
    End Property
End Class
