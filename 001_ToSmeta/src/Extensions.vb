' Reads the reference documents that ship inside the library (Data folder) and adds the XElement
' helpers that the estimate classes call.
Imports System.Runtime.CompilerServices

Friend Module XmlHelpers
    ''' <summary>
    ''' Строка стандартного итога Smeta.RU (StandartItog)
    ''' </summary>
    Friend Class CStandartItog
        Public ID As String
        Public AVAR As String
    End Class

    ''' <summary>
    ''' Загрузка справочного документа из папки Data сборки
    ''' </summary>
    Friend Function LoadData(Name As String) As XDocument
        Using s = GetType(XmlHelpers).Assembly.GetManifestResourceStream("ToSmeta.Data." & Name)
            Using r As New StreamReader(s, Encoding.UTF8)
                Return XDocument.Parse(r.ReadToEnd())
            End Using
        End Using
    End Function

    <Extension>
    Friend Function ToStandartItog(x As XElement) As CStandartItog
        Return New CStandartItog With {.ID = x.@ID, .AVAR = x.@AVAR}
    End Function

    ''' <summary>
    ''' Потомки с именем Name, у которых аттрибут Attr равен Value
    ''' </summary>
    <Extension>
    Friend Function Decendant(x As XElement, Name As String, Attr As String, Value As String) As IEnumerable(Of XElement)
        Return x.Descendants(Name).Where(Function(d) d.Attribute(Attr) IsNot Nothing AndAlso d.Attribute(Attr).Value = Value)
    End Function

    <Extension>
    Friend Function ObjectId(x As XElement) As String
        Return x.@ID
    End Function

    <Extension>
    Friend Function FirstAncestorOrSelf(x As XElement, Name As String) As XElement
        Return x.AncestorsAndSelf(Name).FirstOrDefault()
    End Function
End Module
