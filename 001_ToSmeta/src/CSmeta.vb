' Classifies an estimate file by its leading signature bytes together with its extension, then
' exports the loaded estimate as in-memory XML documents keyed by output file name. A constructor
' reads the file or takes a stream. GetSmetaType sets the read-only type and, for recognised XML
' and zipped documents, stores the parsed document in AsGrandXML or AsSmetaRUXML; the constructor
' then assigns the instance to Smeta. SaveAs with a type name serialises the matching documents
' into a dictionary and usually adds a report entry, and the path overload writes that dictionary
' to disk. Option Compare Text makes every = and <> string comparison below case-insensitive,
' including the extension, document-type and name checks.
Option Compare Text
Option Strict On
Imports System.Collections.Generic
Imports System.Xml
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Linq
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Math
Imports System.Diagnostics


Partial Public Class CSmeta
    Friend XSmeta As XDocument
    Friend PosNumber As Integer = 0
    ''' <summary>
    ''' When set, its root must hold exactly one Object element, whose Shifr and FullName values
    ''' name the per-document outputs of the eGrandXML export.
    ''' </summary>
    Friend XSmetaSRU As XDocument
    Private ReadOnly TemplPath As String
    ''' <summary>
    ''' Set only by the two-argument constructor. In command mode the report is added only when the
    ''' log has text, and existing .xml files on disk are renamed with a numeric suffix instead of
    ''' being overwritten.
    ''' </summary>
    Private _AsCmd As Boolean=False
    Private strLog As String = ""
    Private IdentifierList As New List(Of CIdentifer)()
    Private ReadOnly VariableList As New List(Of CVariable)()
    Private ReadOnly LimitList As New List(Of ISRUReplace)()

    ''' <summary>
    ''' Expands braced placeholders. Each replacement entry whose ReplaceValue contains a brace has
    ''' every occurrence swapped for its Formula in parentheses, and the loop returns early once no
    ''' brace remains. The parentheses keep precedence: with ReplaceValue "{A}" and Formula "B+C",
    ''' "2*{A}" becomes "2*(B+C)", not "2*B+C".
    ''' </summary>
    Friend Function ToFormula(Expression As String) As String
        For Each item As ISRUReplace In (SRUFormulaReplace.Where(Function(itm) itm.ReplaceValue.Contains("{")))
            If Not Expression.Contains("{") Then Return Expression
            Expression = Expression.Replace(item.ReplaceValue, $"({item.Formula})")
        Next
        Return Expression
    End Function

    Private ReadOnly SRUFormulaReplace As List(Of ISRUReplace) = New List(Of ISRUReplace) From {
        New CReplace With {.Value = "ОКР("}, New CReplace With {.Value = "ОКРУГЛ(", .ReplaceValue = "ОКР("}, New CReplace With {.Value = "ПИ", .ReplaceValue = "3,14159"}}
    Private ReadOnly FPath As String

    ''' <summary>
    ''' Stays eUnknown when reading the file throws, because the constructor swallows the exception.
    ''' </summary>
    Private ReadOnly FType As EType = EType.eUnknown
    Private ReadOnly StopWatch As New Stopwatch()

    Private ReadOnly FToType As EType = EType.eUnknown
    ''' <summary>
    ''' Each longer code is listed before the shorter code it starts with (МАТЗАК before МАТ, ТЗМ
    ''' before ТЗ). This matters for any in-order substring replacement, since replacing the shorter
    ''' code first would split the longer one.
    ''' </summary>
    Private ReadOnly SRUtoGStandardItogs As New List(Of CReplace)() From {
        New CReplace() With {.Value = "МАТЗАК", .ReplaceValue = "СтМатЗак"},
        New CReplace() With {.Value = "ТЗМ", .ReplaceValue = "ТрудМаш"},
        New CReplace() With {.Value = "ТЗ", .ReplaceValue = "ТрудСтр"},
        New CReplace() With {.Value = "МАТ", .ReplaceValue = "СтМат"},
        New CReplace() With {.Value = "ЭМ", .ReplaceValue = "ЭММ"},
        New CReplace() With {.Value = "НР", .ReplaceValue = "СтМатЗак"},
        New CReplace() With {.Value = "СП", .ReplaceValue = "СмПриб"},
        New CReplace() With {.Value = "ФОТ", .ReplaceValue = "(ОЗП+ЗПМ)"},
        New CReplace() With {.Value = "%", .ReplaceValue = "/100"},
        New CReplace() With {.Value = "СМР", .ReplaceValue = "Всего"},
        New CReplace() With {.Value = "ОБ", .ReplaceValue = "Оборуд"}
    }
    Private ReadOnly SRULimitReplace As New List(Of ISRUReplace)()

    ''' <summary>
    ''' A missing file gives eNotFound. Otherwise the whole file is copied into memory and
    ''' classified, and any read or classification error leaves the type at eUnknown.
    ''' </summary>
    Public Sub New(FilePath As String)


        ' Registered first because the code page 1251 decoding in GetSmetaType may be unavailable
        ' on .NET Core runtimes without this provider.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        FPath = FilePath
        If Not File.Exists(FilePath) Then
            FType = EType.eNotFound
        Else
            Try
                Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim Stream As New MemoryStream()
                    fs.Position = 0
                    fs.CopyTo(Stream)
                    FType = GetSmetaType(Stream, Path.GetExtension(FilePath))
                End Using
            Catch ex As Exception

            End Try
        End If
        ' From here on Smeta refers to this instance, and SaveAs reads every export document
        ' through it.
        Smeta = Me
    End Sub

    Private _FileSize As Long

    ''' <summary>
    ''' Classifies first through the path constructor and then sets command mode, so _AsCmd affects
    ''' only the saving methods.
    ''' </summary>
    Public Sub New(FilePath As String, AsCmd As Boolean)
        Me.New(FilePath)
        Me._AsCmd = AsCmd
    End Sub

    ''' <summary>
    ''' Takes the stream and name as given: the extension comes from FileName and no existence check
    ''' is made.
    ''' </summary>
    Public Sub New(MemStream As MemoryStream, FileName As String)
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        FPath = FileName
        FType = GetSmetaType(MemStream, Path.GetExtension(FileName))
        Smeta = Me
    End Sub


    ''' <summary>
    ''' A type is chosen only when both the leading bytes and the lower-cased extension match. The
    ''' checks run in order and the first match wins, and any exception, such as unparsable XML,
    ''' yields eUnknown. Streams shorter than the buffer leave the remaining bytes zero.
    ''' </summary>
    Private Function GetSmetaType(MStream As MemoryStream, Ext As String) As EType
        Try
            FileSize = MStream.Length
            Dim Data(255) As Byte
            Ext = Ext.ToLower()
            If MStream.Length >= 256 Then
                ' At most the first 255 bytes are copied, which covers the longest signature
                ' checked, 12 bytes.
                Array.Copy(MStream.ToArray(), Data, 255)
            Else
                Array.Copy(MStream.ToArray(), Data, MStream.Length)
            End If
            Dim ZipSign As Boolean = New Byte(3) {&H50, &H4B, &H3, &H4}.SequenceEqual(Data.Take(4))
            ' With the four-byte signature and a .gsfx extension, the stream is opened as a zip
            ' archive. The first entry whose name ends with Data.xml (any case) is decoded as code
            ' page 1251 and parsed; if no entry matches, the empty text fails to parse and the
            ' result is eUnknown.
            If ZipSign And Ext = ".gsfx" Then
                Dim Doc As XDocument
                Using Str As New MemoryStream()
                    ' The archive is created without leaveOpen, so disposing it also closes
                    ' MStream.
                    Using ZArch As New ZipArchive(MStream, ZipArchiveMode.Read)
                        For Each item In ZArch.Entries
                            If item.FullName.EndsWith("Data.xml", StringComparison.OrdinalIgnoreCase) Then
                                Dim Stream2 = item.Open()
                                Stream2.CopyTo(Str)
                                Exit For
                            End If
                        Next
                    End Using
                    Doc = XDocument.Parse(Encoding.GetEncoding(1251).GetString(Str.ToArray()))
                End Using

                ' Single throws unless there is exactly one Document root, which ends in eUnknown
                ' through the catch. Only this DocumentType value stores the document as
                ' AsGrandXML; any other value gives eGrandGSFXOther.
                If Doc.<Document>.Single().@DocumentType = "{2B0470FD-477C-4359-9F34-EEBE36B7D340}" Then
                    AsGrandXML = Doc
                    Return EType.eGrandGSFX
                End If

                Return EType.eGrandGSFXOther
            End If

            Dim XmlSign As Boolean = New Byte(4) {&H3C, &H3F, &H78, &H6D, &H6C}.SequenceEqual(Data.Take(5))
            ' XML files are classified by their Document root's Generator attribute, and a
            ' SWaapExchange root instead gives eWizardXML. A Document without Generator makes
            ' Contains throw and so yields eUnknown, and XML with neither root falls through the
            ' remaining checks to eUnknown.
            If XmlSign And Ext = ".xml" Then
                Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
                Dim Doc As XDocument = XDocument.Parse(Encoding.GetEncoding(1251).GetString(MStream.ToArray()))
                Dim Doc2 As XElement = Doc.<Document>.SingleOrDefault()
                If Doc2 IsNot Nothing Then
                    Dim Generator = Doc2.@Generator
                    If Generator.Contains("GrandSmeta") Then
                        If Doc2.@DocumentType = "{2B0470FD-477C-4359-9F34-EEBE36B7D340}" Then
                            AsGrandXML = Doc
                            Return EType.eGrandXML
                        End If

                        Return EType.eGrandXMLOther
                    End If


                    ' Three generator substrings share one type and the AsSmetaRUXML slot; the
                    ' next check stores there too but returns eAtomXML.
                    If Generator.Contains("Smeta.RU") Or Generator.Contains("Новороссия") Or Generator.Contains("Smeta.Cloud") Then
                        AsSmetaRUXML = Doc
                        Return EType.eSmetaRUXML
                    End If

                    If Generator.Contains("АтомСмета") Then
                        AsSmetaRUXML = Doc
                        Return EType.eAtomXML
                    End If

                    ' A Document whose generator matches none of the substrings is eUnknown,
                    ' without trying the other signatures.
                    Return EType.eUnknown
                Else
                    If Doc.<SWaapExchange>.SingleOrDefault() IsNot Nothing Then Return EType.eWizardXML
                End If
            End If
            Dim XlsxSign As Boolean = New Byte(4) {&H50, &H4B, &H3, &H4, &H14}.SequenceEqual(Data.Take(5))
            If XlsxSign And Ext = ".xlsx" Then Return EType.eExcelXLSX
            Dim RtfSign As Boolean = New Byte(5) {&H7B, &H5C, &H72, &H74, &H66, &H31}.SequenceEqual(Data.Take(6))
            If RtfSign And Ext = ".rtf" Then Return EType.eRTF
            ' Same four-byte test as at the start, now paired with .zip. A .gsfx file never
            ' reaches here because that branch always returns.
            ZipSign = New Byte(3) {&H50, &H4B, &H3, &H4}.SequenceEqual(Data.Take(4))
            If ZipSign And Ext = ".zip" Then Return EType.eZIP
            Dim RarSign As Boolean = New Byte(3) {&H52, &H61, &H72, &H21}.SequenceEqual(Data.Take(4))
            If RarSign And Ext = ".rar" Then Return EType.eRAR
            Dim PdfSign As Boolean = New Byte(3) {&H25, &H50, &H44, &H46}.SequenceEqual(Data.Take(4))
            If PdfSign And Ext = ".pdf" Then Return EType.ePDF
            Dim GsfSign As Boolean = New Byte(10) {&H47, &H44, &H30, &H30, &H0, &H0, &H0, &H0, &H0, &H47, &H53}.SequenceEqual(Data.Take(11))
            If GsfSign And Ext = ".gsf" Then Return EType.eGrandGSF
            Dim XlsSign As Boolean = New Byte(7) {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}.SequenceEqual(Data.Take(8))
            If XlsSign And Ext = ".xls" Then Return EType.eExcelXLS
            Dim ArpSign As Boolean = New Byte(11) {&H31, &H23, &H80, &H90, &H8F, &H91, &H20, &H31, &H2E, &H31, &H30, &H23}.SequenceEqual(Data.Take(12))
            If ArpSign And Ext = ".arp" Then Return EType.eArpsARP
            ' The .sob and .sobx signatures are identical, as are those for .xls and .smw, so only
            ' the extension separates each pair.
            Dim SobSign As Boolean = New Byte(6) {&HCF, &H64, &H95, &H30, &H21, &HAC, &HDF}.SequenceEqual(Data.Take(7))
            If SobSign And Ext = ".sob" Then Return EType.eSmetaRUSOB
            Dim SobxSign As Boolean = New Byte(6) {&HCF, &H64, &H95, &H30, &H21, &HAC, &HDF}.SequenceEqual(Data.Take(7))
            If SobxSign And Ext = ".sobx" Then Return EType.eSmetaRUSOBX
            Dim SmwSign As Boolean = New Byte(7) {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}.SequenceEqual(Data.Take(8))
            If SmwSign And Ext = ".smw" Then Return EType.eWizardSMW
        Catch ex As Exception

        End Try
        Return EType.eUnknown
    End Function
    ''' <summary>
    ''' Parses ToType as an EType name; the parse is case-sensitive, so an unknown name throws into
    ''' the catch. The matching documents are serialised into new memory streams, and the All types
    ''' emit both the base and the resource document. Types with no case produce only the report.
    ''' </summary>
    Public Function SaveAs(ToType As String, Optional SaveName As Boolean = False) As Dictionary(Of String, MemoryStream)
        Dim Dict = New Dictionary(Of String, MemoryStream)
        Try
            StopWatch.Start()
            Dim SaveType = CType([Enum].Parse(GetType(EType), ToType), EType)
            Dim Stream = New MemoryStream()
            Select Case SaveType
                Case EType.eSmetaRUXML
                    Smeta.AsSmetaRUXML.Save(Stream)
                    Dict.Add($"{FileName}(базисная).xml", Stream)
                    Exit Select
                Case EType.eSmetaRUXMLRes
                    Smeta.AsSmetaRUXMLRes.Save(Stream)
                    Dict.Add($"{FileName}(ресурсная).xml", Stream)
                    Exit Select
                Case EType.eAtomXMLRes
                    Smeta.AsAtomXMLRes.Save(Stream)
                    Dict.Add($"{FileName}(ресурсная).xml", Stream)
                    Exit Select
                Case EType.eAtomXML
                    Smeta.AsAtomXML.Save(Stream)
                    Dict.Add($"{FileName}(базисная).xml", Stream)
                    Exit Select
                Case EType.eSmetaRUXMLAll
                    Smeta.AsSmetaRUXML.Save(Stream)
                    Dict.Add($"{FileName}(базисная).xml", Stream)
                    Dim Stream2 = New MemoryStream()
                    Smeta.AsSmetaRUXMLRes.Save(Stream2)
                    Dict.Add($"{FileName}(ресурсная).xml", Stream2)
                    Exit Select
                Case EType.eAtomXMLAll
                    Smeta.AsAtomXML.Save(Stream)
                    Dict.Add($"{FileName}(базисная).xml", Stream)
                    Dim Stream2 = New MemoryStream()
                    Smeta.AsAtomXMLRes.Save(Stream2)
                    Dict.Add($"{FileName}(ресурсная).xml", Stream2)
                    Exit Select
                Case EType.eGrandXML
                    ' Produces one output per document. The name starts from FileName without a
                    ' trailing .xml (case-sensitive regex). Unless SaveName is set, a non-empty
                    ' code and title from XSmetaSRU replaces it, and the document's Description is
                    ' appended after a hyphen.
                    For Each item In Smeta.AsGrandXMLList
                        Dim GStream = New MemoryStream()
                        item.Save(GStream)
                        Dim CurName As String = Regex.Replace(FileName, "\.xml$", "")
                        If Not SaveName Then
                            If Not XSmetaSRU Is Nothing Then
                                Dim XObject = XSmetaSRU.Root.<Object>.Single()
                                Dim Shifr = GetValue("Shifr", XObject, "")
                                Dim Title = GetValue("FullName", XObject, "")
                                ' Code and title are joined only when they differ: Shifr "02-01"
                                ' and FullName "Roof" give "02-01 Roof". Equal values keep one
                                ' copy, and both empty leave CurName unchanged.
                                If Shifr <> Title Then Title = $"{Shifr} {Title}"
                                If Title <> "" Then
                                    Title = Title.Replace("""", "'")
                                    ' Quotes become apostrophes and the listed characters become
                                    ' underscores so the title can form a file name. The result is
                                    ' capped at 200 characters before the Description is added.
                                    Title = Regex.Replace(Title, "[<>:\/|?*]", "_")
                                    If Title.Length > 200 Then Title = Title.Substring(0, 200)
                                    CurName = Title
                                End If
                            End If

                            ' A missing Properties element or Description gives an empty tag, so
                            ' the name then ends with a bare hyphen, e.g. "02-01 Roof-".
                            Dim Tag = GetValue("Description", item.Root.<Properties>.SingleOrDefault(), "")
                            Tag = Tag.Replace("""", "'")
                            Tag = Regex.Replace(Tag, "[<>:\/|?*]", "_")
                            CurName = $"{CurName}-{Tag}"
                        End If
                        ' Counts the names already taken by this name or its numbered copies.
                        Dim k = Dict.Keys.Where(Function(key) Regex.IsMatch(key, $"^{Regex.Escape(CurName)}(_\d+)?\.xml$", RegexOptions.IgnoreCase)).Count
                        If k > 0 Then
                            CurName = $"{CurName}_{k}"
                        End If
                        Dict.Add($"{CurName}.xml", GStream)
                    Next
                    Exit Select
            End Select
            ' Reached only on success; an exception skips stopping the stopwatch.
            StopWatch.Stop()
        Catch ex2 As Exception
            Smeta.Log = "В процессе импорта произошла ошибка!"
            If ex2.HResult = -2146233079 Then Smeta.Log = "Недопустимый тип файла!"
            Smeta.Log = ex2.Message
        End Try
        ' And binds tighter than Or, so the report is added whenever not in command mode, and in
        ' command mode only when the log has text.
        If Log.Trim() <> "" And _AsCmd Or Not _AsCmd Then
            Dim MStream = New MemoryStream()
            ' The writer is flushed and the stream rewound so the report reads from the start.
            ' Disposing the writer would close MStream.
            Dim SWrite = New StreamWriter(MStream)
            Smeta.Log = Smeta.ElapsedTime
            SWrite.Write(Smeta.Log)
            SWrite.Flush()
            MStream.Position = 0
            Dict.Add("Отчет.txt", MStream)
        End If

        Return Dict
    End Function

    ''' <summary>
    ''' Returns the named attribute if present, otherwise the value of the first child element with
    ''' that name. A null Obj, no match or an empty value gives DefVal, since the resulting
    ''' exceptions are caught. An attribute with an empty value gives DefVal without consulting
    ''' child elements.
    ''' </summary>
    Public Function GetValue(Name As String, Obj As XElement, Optional DefVal As String = "") As String
        Try
            Dim v As String = CStr(Obj.Attribute(Name))
            If v Is Nothing Then v = Obj.Elements(Name).Value
            If v.Length > 0 Then Return v
        Catch ex As Exception
        End Try
        Return DefVal
    End Function

    ''' <summary>
    ''' Writes each dictionary entry under strPath after replacing characters invalid in file names,
    ''' and disposes each stream once written. Returns 0 on success, 1 when there was nothing to
    ''' write, or the HResult of the first failure; files already written stay on disk.
    ''' </summary>
    Public Function SaveAs(ToType As EType, strPath As String, Optional SaveName As Boolean = False) As Integer
        Dim Dict As Dictionary(Of String, MemoryStream) = SaveAs(ToType.ToString, SaveName)
        Try
            For Each Item In Dict.Keys
                Dim nName = Regex.Replace(Item, "[*\\/?:\""<>|]", "_")
                Dim fName As String = Path.Combine(strPath, nName)
                ' In command mode an existing .xml file is kept: the path gets _1, _2 and so on,
                ' with any existing _N suffix removed first, so out\A.xml becomes out\A_1.xml,
                ' then out\A_2.xml. After 100 tries the last candidate is used even if it exists,
                ' and FileMode.Create overwrites it.
                If _AsCmd AndAlso (nName.Substring(nName.Length-3) = "xml")  Then
                    Dim fInfo As new FileInfo(fName) 
                    Dim i = 0
                    Do While fInfo.Exists
                        i +=  1
                        fName = $"{Regex.Match(fName, ".*(?=(_\d+)+\.xml$)|.*(?=(_\d+)*\.xml$)").Value}_{i}.xml" 
                        fInfo = new FileInfo(fName)
                        If i = 100 Then Exit Do 
                    Loop 
                End If
                Using MStream As MemoryStream = Dict(Item)
                    Using FStream As New FileStream(fName, FileMode.Create)
                        MStream.WriteTo(FStream)
                    End Using
                End Using
            Next
            ' Checked after the loop, so an empty dictionary returns 1 instead of 0.
            If Dict.Count < 1 Then Return 1
        Catch ex As Exception
            Return ex.HResult
        End Try
        Return 0
    End Function

End Class
