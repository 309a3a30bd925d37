' Assembles the estimate's work-type element from the catalog root: attributes are stripped, file
' names are recorded, and each work type gets the overhead and profit rates, codes and masks of
' its matching rates-file entry. GetVR maps a pricing formula to a catalog work type, falling back
' to the default ID with a Red flag. Both change the same in-memory catalog document, and Option
' Compare Text makes their ID and formula matches case-insensitive.
Option Compare Text
Imports System.Xml.Linq

Partial Public Class GVR
    Inherits GElement

    ''' <summary>
    ''' Тэг Вид_Работ
    ''' </summary>
    Public ReadOnly Property Vids_Rab As XElement
        Get
            Try
                Dim Vid_RabF = _CatFile.Root
                ' Default, Caption, ID and DefaultNrspFile are removed from the root; one already
                ' removed by an earlier read is left as it is.
                Vid_RabF.SetAttributeValue("Default", Nothing)
                Vid_RabF.SetAttributeValue("Caption", Nothing)
                Vid_RabF.SetAttributeValue("ID", Nothing)
                Vid_RabF.SetAttributeValue("CatFile", CatFileName)
                Vid_RabF.SetAttributeValue("NrspFile", NrspFileName)
                Vid_RabF.SetAttributeValue("DefaultNrspFile", Nothing)
                For Each vr In Vid_RabF.Descendants("Vid_Rab")
                    ' Only the first rates entry with the same ID is used, and work types without
                    ' one keep their catalog values. A rate attribute missing from that entry is
                    ' removed from the work type, because SetAttributeValue with Nothing deletes
                    ' it.
                    Dim vrns = _NrspFile.Descendants("Vid_Rab").Where(Function(ns) ns.@ID = vr.@ID).FirstOrDefault
                    If vrns IsNot Nothing Then
                        vr.SetAttributeValue("Nacl", vrns.@Nacl)
                        vr.SetAttributeValue("Plan", vrns.@Plan)
                        vr.SetAttributeValue("NaclCurr", vrns.@NaclCurr)
                        vr.SetAttributeValue("PlanCurr", vrns.@PlanCurr)
                        vr.SetAttributeValue("NaclMask", vrns.@NaclMask)
                        vr.SetAttributeValue("PlanMask", vrns.@PlanMask)
                        vr.SetAttributeValue("NrCode", vrns.@NrCode)
                        vr.SetAttributeValue("SpCode", vrns.@SpCode)
                    End If
                Next
                Vids_Rab = Vid_RabF
            Catch ex As Exception
                Log = String.Format("Не удалось сформировать виды работ! Ошибка:{0}", ex.Message)
                Vids_Rab = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Возвращает XElement соответствующий формуле расценки, найденной в позиции сметы, из файла catalogs\..\Vid_Rab.xml
    ''' </summary>
    ''' <param name="SRFormula">Формула очищенная от "Р:"</param>
    Public Function GetVR(SRFormula As String, PosNumber As String) As XElement
        Dim DefInfo As String = Nothing
        Dim CurrId = _VRSR.Descendants("VRtoSR").Where(Function(Item) Item.@FSR = SRFormula).Select(Function(Item) Item.@GSID).FirstOrDefault
        If CurrId Is Nothing Then
            CurrId = DefId
            DefInfo = "Red"
            Log = String.Format("Не найдена формула {0} в позиции {1}!  Вид работ изменен на {2}. (красный флаг)", SRFormula, PosNumber, DefId)
        End If
        ' Single throws unless exactly one catalog work type has this ID, and this includes the
        ' default ID.
        Dim VR_Id = _CatFile.Descendants("Vid_Rab").Where(Function(item) item.@ID = CurrId).Single
        ' Nothing removes Flags, so a later matched formula clears a Red flag left on the same
        ' shared element.
        VR_Id.SetAttributeValue("Flags", DefInfo)
        GetVR = VR_Id
    End Function
End Class

Public Module Module1
    Friend Smeta As CSmeta
    Friend GrandSmeta As GSmeta

    ''' <summary>
    ''' Получение номера сборки
    ''' </summary>
    Public Function GetVersion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function
    ''' <summary>
    ''' Создание уникального идентификатора для объектов
    ''' </summary>
    Friend Function GetId() As Int64
        ' Seeded once from the current OLE Automation date in thousandths of a day. Each call then
        ' returns the next consecutive value.
        Static _Id As Int64 = CLng(Date.Now.ToOADate * 1000)
        _Id += 1
        Return _Id
    End Function

End Module
