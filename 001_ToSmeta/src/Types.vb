' Types that the estimate classes share: the replaceable formula term, the file and export types,
' the document signature ids and the additional source files read by UpdateAGL.

''' <summary>
''' Термин формулы с заменой (переменная, итог, идентификатор, замена текста)
''' </summary>
Public Interface ISRUReplace
    Property Value As String
    Property ReplaceValue As String
    ReadOnly Property Formula As String
End Interface

''' <summary>
''' Тип файла сметы и формат выгрузки
''' </summary>
Public Enum EType
    eUnknown
    eNotFound
    eGrandGSFX
    eGrandGSFXOther
    eGrandXML
    eGrandXMLOther
    eSmetaRUXML
    eAtomXML
    eWizardXML
    eExcelXLSX
    eRTF
    eZIP
    eRAR
    ePDF
    eGrandGSF
    eExcelXLS
    eArpsARP
    eSmetaRUSOB
    eSmetaRUSOBX
    eWizardSMW
    eSmetaRUXMLRes
    eAtomXMLRes
    eSmetaRUXMLAll
    eAtomXMLAll
End Enum

''' <summary>
''' ID элементов GsDocSignatures
''' </summary>
Public Enum EGsDocSignatures
    eDataSostavleniyaSmeti = 102
End Enum

''' <summary>
''' Аттрибуты элемента GsDocSignatures; eValue - собственное значение элемента
''' </summary>
Public Enum EGsDocSignaturesAttr
    eValue = 0
End Enum

''' <summary>
''' Файл дополнительных данных: имя и корневой элемент
''' </summary>
Public Class CSourceFile
    Public Property FileName As String
    Public Property DocumentElement As XElement
End Class
