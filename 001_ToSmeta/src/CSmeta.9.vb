' Reads the empty Smeta.RU templates and holds the work-type values that CheckER2001, UpdateER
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
            Return XSmeta.Root.Element("Properties")
        End Get
    End Property

    Private Shared Function QN(Name As String) As XName
        Return XName.Get(Name)
    End Function

    ''' <summary>
    ''' Пустой документ Smeta.RU (windows-1251 при сохранении)
    ''' </summary>
    Private Shared Function GetXMLTempl() As XDocument
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Return LoadData("SmetaRU.xml")
    End Function

    Private Shared Function GetXMLTemplRes() As XDocument
        Return GetXMLTempl()
    End Function
End Class
