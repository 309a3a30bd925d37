' Turns one source estimate XML, whose root must be Document, into a list of target-format XML
' documents, one for each local estimate. The constructor wraps that root and stores the instance
' in GrandSmeta. AsGrandXMLList then pairs each local estimate with its structure element by ID,
' rebuilds the work types and fills a fresh template from GetTemplXML with object-wide settings.
' It then inserts that estimate's chapters and every collected index. Most calculation options
' derive from the CalcParams value INDEX_SPOSOBRASCH_OBJ, through its low four bits, its bits 16
' to 18, or an exact match with 131083. Option Compare Text makes the = string comparisons here
' case-insensitive, but it does not affect StartsWith or Contains.
Option Compare Text
Imports System.Xml.Linq

Public Class GSmeta
    Inherits GElement
    ''' <summary>
    ''' Work-type catalogue for the local estimate being converted; AsGrandXMLList replaces it
    ''' before each template build, because GetTemplXML reads VRS.Vids_Rab.
    ''' </summary>
    Public VRS As GVR
    ''' <summary>
    ''' Position indexes copied into the IndexesPos element of every generated document; an empty
    ''' list also forces IndexMode to "None".
    ''' </summary>
    Public Indexes As New List(Of GIndex)
    ''' <summary>
    ''' Resource indexes copied into the IndexesRes element of every generated document, in list
    ''' order.
    ''' </summary>
    Public IndexesRes As New List(Of GIndexRes)
    ''' <summary>
    ''' The source root must be exactly one element named Document, otherwise Single throws before
    ''' any conversion starts.
    ''' </summary>
    Sub New(Doc As XDocument)
        MyBase.New(Doc.Elements("Document").Single)
        ' The log is shared by all elements, so the previous file's messages are dropped.
        strLog = Nothing
        ' Stored in GrandSmeta as soon as construction finishes, before any conversion runs.
        GrandSmeta = Me
    End Sub
    ''' <summary>
    ''' Rebuilt on every access and never cached, so each read repeats the whole conversion.
    ''' </summary>
    Public ReadOnly Property AsGrandXMLList As List(Of XDocument)
        Get
            ' Any exception in any local estimate aborts the loop, and the whole result becomes
            ' Nothing rather than a partial list.
            Try
                AsGrandXMLList = New List(Of XDocument)
                ' LocalSmets is evaluated once here and yields the local estimates in the order of
                ' the ObjStructElemLS elements.
                For Each LSet As GElemLS In LocalSmets
                    ' VRS must be replaced before GetTemplXML, because the template embeds
                    ' VRS.Vids_Rab when it is built.
                    VRS = New GVR(XObject.Elements("Object").Elements("StructElems").Single)
                    ' Each local estimate gets its own template instance, so the indexes and
                    ' chapters added below never leak between documents.
                    Dim GrandXML = GetTemplXML()
                    ' The template's Properties element receives this local estimate's
                    ' description, overwriting any Description attribute already present.
                    GrandXML.Root.Elements("Properties").Single.SetAttributeValue("Description", LSet.Description)
                    ' Fills the empty Chapters element that the template provides; Single throws
                    ' if the template ever has zero or several Chapters elements.
                    GrandXML.Elements("Document").Elements("Chapters").Single.Add(LSet.AsGrandXML)

                    ' The same Indexes list is appended to every document, so all local estimates
                    ' share identical position indexes.
                    Dim IndexFull = GrandXML.Elements("Document").Elements("Indexes").Elements("IndexesPos").Single
                    For Each Ind In Indexes
                        IndexFull.Add(Ind.AsGrandXML)
                    Next
                    ' Resource indexes are appended after the position indexes and share the same
                    ' rule: identical content in every document.
                    Dim IndexRes = GrandXML.Elements("Document").Elements("Indexes").Elements("IndexesRes").Single
                    For Each Ind In IndexesRes
                        IndexRes.Add(Ind.AsGrandXML)
                    Next
                    ' Overwrites the template's fixed IndexesMode="None" once Indexes is known, so
                    ' an empty list still ends up as "None".
                    GrandXML.Root.Elements("Indexes").Single.SetAttributeValue("IndexesMode", IndexMode)


                    ' A document is added only after all of its parts have been inserted without
                    ' error.
                    AsGrandXMLList.Add(GrandXML)
                Next
            Catch ex As Exception
                ' The error text names the source ID and the exception message; this is the only
                ' trace left of which document failed.
                Log = $"Не удалось сформировать документ! ID: {GetValue("ID", Nothing, "")} Ошибка:{ex.Message}"
                ' Callers must treat Nothing as failure; no partial result survives the exception.
                AsGrandXMLList = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lazily filled cache of the first CostLevel element; it stays Nothing when the path is
    ''' missing.
    ''' </summary>
    Private _CostLevel As XElement
    ''' <summary>
    ''' Set as a side effect of AddZatrats and embedded by GetTemplXML, so it is valid only after
    ''' AddZatrats has run.
    ''' </summary>
    Private _CommonIndexB20 As XElement
    ''' <summary>
    ''' The lookup failure is swallowed, and the property then returns Nothing; a later call tries
    ''' again because the cache is still empty.
    ''' </summary>
    Private ReadOnly Property CostLevel As XElement
        Get
            Try
                ' The cache is filled only once, so a later change to the source XML is not picked
                ' up.
                If _CostLevel Is Nothing Then
                    _CostLevel = XObject.Elements("Object").Elements("Obj_Params").Elements("Obj_CostLevels").Elements("CostLevel").First
                End If

            Catch ex As Exception

            End Try
            Return _CostLevel
        End Get
    End Property

    ''' <summary>
    ''' Picks a caption from the first Level_Index_Itog_Params only, in priority order: NMK for
    ''' comments containing "Прочие", then NMB when SPOSOBRASCH is "2", then NOTE, else Nothing.
    ''' </summary>
    Public Function GetIndex_Caption(Comment As String) As String
        ' FirstOrDefault means any further parameter sets are ignored, and a missing set yields
        ' Nothing straight away.
        Dim Composes = CostLevel.Elements("Composes").Elements("Index_Itog_Compose").Elements("Level_Index_Itog_Params").FirstOrDefault
        If Composes Is Nothing Then Return Nothing
        Dim NOTE = GetValue("NOTE", Composes, "")
        ' String.Contains is case-sensitive, so the comment must contain "Прочие" with exactly
        ' this casing; an empty NMK falls through to the next rule.
        If Comment.Contains("Прочие") Then
            Dim NMK = GetValue("NMK", Composes, "")
            If NMK <> "" Then Return NMK
        End If
        ' For example, with SPOSOBRASCH "2", NMB empty and NOTE filled, the result is NOTE.
        If GetValue("SPOSOBRASCH", Composes, "") = "2" Then
            Dim Caption = GetValue("NMB", Composes, "")
            If Caption <> "" Then Return Caption
        End If
        If NOTE <> "" Then Return NOTE
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "RS" only for ISCLC values 3 and 7, and "LB" for everything else; the value feeds
    ''' the OsInfo LinkType attribute.
    ''' </summary>
    Public ReadOnly Property LinkType As String
        Get
            Dim ISCLC = GetValue("ISCLC", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, "0")
            ' The string ISCLC is compared with integers, so it is converted to a number before
            ' the comparison.
            If ISCLC = 3 Or ISCLC = 7 Then
                Return ("RS")
            Else
                Return ("LB")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Raw TR name; the same value is what PropsConfigName maps to a configuration name.
    ''' </summary>
    Public ReadOnly Property TR_Name As String
        Get
            TR_Name = GetValue("Name", XObject.Elements("Object").Elements("Obj_Params").Elements("TR").Single, "")
        End Get
    End Property
    ''' <summary>
    ''' Keeps only bits 0 to 3 of the integer. For example "21" (binary 10101) gives "5", and 65541
    ''' (0x10005) also gives "5".
    ''' </summary>
    Friend ReadOnly Property SmetaRUINDEX_SPOSOBRASCH_OBJ As String
        Get
            Dim INDEX_SPOSOBRASCH_OBJ = GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing)
            If INDEX_SPOSOBRASCH_OBJ Is Nothing Then Return Nothing
            ' CInt throws on a non-numeric string; only a missing attribute is caught, by the
            ' Nothing check just above.
            Dim BitArr = New BitArray(New Integer() {CInt(INDEX_SPOSOBRASCH_OBJ)})
            ' The four-bit mask limits the result to the range 0 to 15.
            Dim ArrBitClip As New BitArray(4)
            For i = 0 To ArrBitClip.Length - 1
                ArrBitClip(i) = BitArr(i)
            Next
            ' CopyTo packs the BitArray into an Integer with bit 0 as the lowest bit, which
            ' rebuilds the masked value.
            Dim res(0) As Integer
            ArrBitClip.CopyTo(res, 0)
            Return res(0).ToString
        End Get
    End Property
    ''' <summary>
    ''' Extracts bits 16 to 18 as a number from 0 to 7. For example 131077 (0x20005) gives "2",
    ''' which switches Mode2022 on.
    ''' </summary>
    Friend ReadOnly Property SmetaRUINDEX_SPOSOBRASCH_OBJ_IOKR As String
        Get
            Dim INDEX_SPOSOBRASCH_OBJ = GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing)
            If INDEX_SPOSOBRASCH_OBJ Is Nothing Then Return Nothing
            Dim BitArr = New BitArray(New Integer() {CInt(INDEX_SPOSOBRASCH_OBJ)})
            Dim ArrBitClip As New BitArray(3)
            ' Bit i is shifted down to position i - 16, so bit 16 becomes the lowest bit of the
            ' result.
            For i = 16 To 18
                ArrBitClip(i - 16) = BitArr(i)
            Next
            Dim res(0) As Integer
            ArrBitClip.CopyTo(res, 0)
            Return res(0).ToString
        End Get
    End Property
    ''' <summary>
    ''' Supplies the rounding flags for the Parameters Options string; returning Nothing
    ''' interpolates there as empty text.
    ''' </summary>
    Friend ReadOnly Property RoundNP As String
        Get
            ' The exact value 131083 is checked first, so it returns "" whatever its low bits are.
            If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then Return ""
            ' Low-nibble values 5, 6 and 11 add the three RoundNP flags, each preceded by a space.
            Select Case SmetaRUINDEX_SPOSOBRASCH_OBJ
                Case "5", "6", "11"
                    Return " RoundNPBase RoundNPCurr RoundNPNoIdx"
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Unprocessed INDEX_SPOSOBRASCH_OBJ text, or Nothing when the attribute is absent.
    ''' </summary>
    Friend ReadOnly Property SmetaRUINDEX_SPOSOBRASCH_OBJ_ As String
        Get
            Return GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Its leading space lets it sit directly after "AutoIndexUseCode" in the Options string
    ''' without running the two words together.
    ''' </summary>
    Friend ReadOnly Property Mode2020 As String
        Get
            Select Case SmetaRUINDEX_SPOSOBRASCH_OBJ
                Case "5", "6", "11"
                    Return " 2020Mode"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when bits 16 to 18 equal 2; a missing attribute yields Nothing here, which
    ''' never equals "2".
    ''' </summary>
    Friend ReadOnly Property Mode2022 As String
        Get
            If SmetaRUINDEX_SPOSOBRASCH_OBJ_IOKR = "2" Then Return "2022Mode"
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Like RoundPos, ZpmByTz, BlockRoundMode and MultKPosCalcMode, this option depends only on an
    ''' exact match with "131083".
    ''' </summary>
    Friend ReadOnly Property _2020NoRound As String
        Get
            If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then Return "2020NoRound"
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Every access builds new GElemLS objects, pairing each ObjStructElemLS with the StructElemLS
    ''' that has the same ID.
    ''' </summary>
    Public ReadOnly Property LocalSmets As List(Of GElemLS)
        Get
            LocalSmets = New List(Of GElemLS)
            For Each LS In (From LSet In XObject.Elements("Object").Elements("ObjStructElems").Elements("ObjStructElemLS"))
                ' Single throws if no StructElemLS, or more than one, shares the ID; the exception
                ' then aborts AsGrandXMLList.
                Dim sLS = (From SLSet In XObject.Elements("Object").Elements("StructElems").Elements("StructElemLS") Where GetValue("ID", SLSet) = GetValue("ID", LS)).Single
                LocalSmets.Add(New GElemLS(LS, sLS))
            Next
        End Get
    End Property
    ''' <summary>
    ''' An empty Indexes list always wins. Otherwise a low nibble of 5 gives "Smr", 6 gives "Total",
    ''' and anything else gives "PosOne", including a missing attribute.
    ''' </summary>
    Public ReadOnly Property IndexMode As String
        Get
            If Indexes.Count = 0 Then Return ("None")
            Select Case SmetaRUINDEX_SPOSOBRASCH_OBJ
                Case "5"
                    Return ("Smr")
                Case "6"
                    Return ("Total")
                Case Else
                    Return ("PosOne")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns "RoundPos" for every value except 131083; a missing attribute also yields
    ''' "RoundPos".
    ''' </summary>
    Public ReadOnly Property RoundPos As String
        Get
            If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then Return ""
            Return ("RoundPos")
        End Get
    End Property
    ''' <summary>
    ''' Emits "ZpmByTz" only for 131083, complementing RoundPos in the Options string.
    ''' </summary>
    Public ReadOnly Property ZpmByTz As String
        Get
            If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then Return "ZpmByTz"
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' "Smart" for 131083, otherwise "Summ"; the value fills the BlockRoundMode attribute.
    ''' </summary>
    Public ReadOnly Property BlockRoundMode As String
        Get
            If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then Return "Smart"
            Return "Summ"
        End Get
    End Property
    ''' <summary>
    ''' "UseTotalMult" for 131083, otherwise "UseForOne"; the value fills the MultKPosCalcMode
    ''' attribute.
    ''' </summary>
    Public ReadOnly Property MultKPosCalcMode As String
        Get
            If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then Return "UseTotalMult"
            Return "UseForOne"
        End Get
    End Property
    ''' <summary>
    ''' Recomputed on every access, and it resets _CommonIndexB20 each time, so GetTemplXML must
    ''' read this property before it embeds that field.
    ''' </summary>
    Public ReadOnly Property AddZatrats As XElement
        Get
            Dim GItog As GItog
            ' Object-level Itogs are used when any UserItog exists under them; otherwise the Itogs
            ' of the first StructElemLS are used instead.
            If XObject.Elements("Object").Elements("Itogs").Descendants("UserItog").Count > 0 Then
                GItog = New GItog(XObject.Elements("Object").Elements("Itogs").Single)
                _CommonIndexB20 = GItog.CommonIndexB20
                AddZatrats = GItog.AsGrandXML
            Else
                ' First throws when the source has no StructElemLS; Single throws when there is
                ' not exactly one Itogs element.
                GItog = New GItog(XObject.Elements("Object").Elements("StructElems").Elements("StructElemLS").First.Elements("Itogs").Single)
                _CommonIndexB20 = GItog.CommonIndexB20
                AddZatrats = GItog.AsGrandXML
            End If
        End Get
    End Property
    ''' <summary>
    ''' Must stay in step with RegionID: each branch there returns the ID that matches this display
    ''' name.
    ''' </summary>
    Public ReadOnly Property RegionName As String
        Get
            Dim Output = GetValue("Union_Path", XObject.Elements("Object").Elements("Obj_Params").Elements("SearchPathes").Single, "")
            ' An empty Union_Path defaults to the ninth change set, matching ID 8009 in RegionID.
            If Output = "" Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-9)"
            If Output = "ГЭСН-2020" Or Output = "ФЕР-2020" _
                Or Output = "ГЭСН-2020 от 2019.12.26" Or Output = "ФЕР-2020 от 2019.12.26" Then Return "ГЭСН-2020, ФЕР-2020"
            ' These are prefix tests, checked from change set 1 upward, and the first match wins.
            If Output.StartsWith("ГЭСН-2020 - изменения И1") Or Output.StartsWith("ФЕР-2020 - изменения И1") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1)"
            If Output.StartsWith("ГЭСН-2020 - изменения И2") Or Output.StartsWith("ФЕР-2020 - изменения И2") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1, 2)"
            If Output.StartsWith("ГЭСН-2020 - изменения И3") Or Output.StartsWith("ФЕР-2020 - изменения И3") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-3)"
            If Output.StartsWith("ГЭСН-2020 - изменения И4") Or Output.StartsWith("ФЕР-2020 - изменения И4") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-4)"
            If Output.StartsWith("ГЭСН-2020 - изменения И5") Or Output.StartsWith("ФЕР-2020 - изменения И5") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-5)"
            If Output.StartsWith("ГЭСН-2020 - изменения И6") Or Output.StartsWith("ФЕР-2020 - изменения И6") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-6)"
            If Output.StartsWith("ГЭСН-2020 - изменения И7") Or Output.StartsWith("ФЕР-2020 - изменения И7") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-7)"
            If Output.StartsWith("ГЭСН-2020 - изменения И8") Or Output.StartsWith("ФЕР-2020 - изменения И8") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-8)"
            If Output.StartsWith("ГЭСН-2020 - изменения И9") Or Output.StartsWith("ФЕР-2020 - изменения И9") Then Return "ГЭСН-2020, ФЕР-2020 (с Изм. 1-9)"
            If Output.StartsWith("ФСНБ-2022 - Изменения И3") Then Return "ФСНБ-2022 (с Изм. 1-3)"
            If Output.StartsWith("ФСНБ-2022 - Изменения И5") Then Return "ФСНБ-2022 (с Изм. 1-5)"
            If Output.StartsWith("ФСНБ-2022 - Изменения И6") Then Return "ФСНБ-2022 (с Изм. 1-6)"
            ' An unrecognised path passes through unchanged, so the same raw text becomes both
            ' RegionName and RegionID.
            Return Output
        End Get
    End Property

    ''' <summary>
    ''' For example "ФЕР-2020 - изменения И4 ..." maps to "8004" here, and to "(с Изм. 1-4)" in
    ''' RegionName.
    ''' </summary>
    Public ReadOnly Property RegionID As String
        Get
            Dim Output = GetValue("Union_Path", XObject.Elements("Object").Elements("Obj_Params").Elements("SearchPathes").Single, "")
            ' Exact = comparisons follow Option Compare Text and ignore case; the StartsWith
            ' checks below do not.
            If Output = "" Then Return "8009"
            If Output = "ГЭСН-2020" Or Output = "ФЕР-2020" _
                Or Output = "ГЭСН-2020 от 2019.12.26" Or Output = "ФЕР-2020 от 2019.12.26" Then Return "8000"
            If Output.StartsWith("ГЭСН-2020 - изменения И1") Or Output.StartsWith("ФЕР-2020 - изменения И1") Then Return "8001"
            If Output.StartsWith("ГЭСН-2020 - изменения И2") Or Output.StartsWith("ФЕР-2020 - изменения И2") Then Return "8002"
            If Output.StartsWith("ГЭСН-2020 - изменения И3") Or Output.StartsWith("ФЕР-2020 - изменения И3") Then Return "8003"
            If Output.StartsWith("ГЭСН-2020 - изменения И4") Or Output.StartsWith("ФЕР-2020 - изменения И4") Then Return "8004"
            If Output.StartsWith("ГЭСН-2020 - изменения И5") Or Output.StartsWith("ФЕР-2020 - изменения И5") Then Return "8005"
            If Output.StartsWith("ГЭСН-2020 - изменения И6") Or Output.StartsWith("ФЕР-2020 - изменения И6") Then Return "8006"
            If Output.StartsWith("ГЭСН-2020 - изменения И7") Or Output.StartsWith("ФЕР-2020 - изменения И7") Then Return "8007"
            If Output.StartsWith("ГЭСН-2020 - изменения И8") Or Output.StartsWith("ФЕР-2020 - изменения И8") Then Return "8008"
            If Output.StartsWith("ГЭСН-2020 - изменения И9") Or Output.StartsWith("ФЕР-2020 - изменения И9") Then Return "8009"
            If Output.StartsWith("ФСНБ-2022 - Изменения И3") Then Return "21003"
            If Output.StartsWith("ФСНБ-2022 - Изменения И5") Then Return "21005"
            If Output.StartsWith("ФСНБ-2022 - Изменения И6") Then Return "21006"
            ' When no rule matches, the raw path is returned unchanged, just as in RegionName.
            Return Output
        End Get
    End Property

    ''' <summary>
    ''' Maps the TR name to a settings configuration name; the checks run top to bottom and the
    ''' first matching prefix wins.
    ''' </summary>
    Public ReadOnly Property PropsConfigName As String
        Get
            Dim Output = GetValue("Name", XObject.Elements("Object").Elements("Obj_Params").Elements("TR").Single, "")
            ' An empty TR name gets the same default configuration as an unrecognised one at the
            ' end.
            If Output = "" Then Return "НС. БИМ по статьям затрат в итогах(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"

            If Output.StartsWith("ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр) и СП (774/пр) от 24.06.2021 г.") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421, 812(в ред.636), 774(в ред.317))"
            If Output.StartsWith("Версия 1.3.5 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр и 636/пр) и СП (774/пр) с 01.02.2022 г.)") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421, 812(в ред.636), 774(в ред.317))"
            If Output.StartsWith("Версия 1.4.0 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр и 636/пр) и СП (774/пр и 317/пр) применять с 19.07.2022 г.)") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421, 812(в ред.636), 774(в ред.317))"
            If Output.StartsWith("Версия 1.5.0 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр и 636/пр) и СП (774/пр и 317/пр) применять с 23.08.2022 г.)") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421, 812(в ред.636), 774(в ред.317))"
            If Output.StartsWith("Версия 1.6.0 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр, 636/пр, 611/пр) и СП (774/пр и 317/пр) применять с 11.09.2022 г.)") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"
            If Output.StartsWith("Версия 1.6.1 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр, 636/пр, 611/пр) и СП (774/пр и 317/пр) применять с 11.09.2022 г.)") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"
            If Output.StartsWith("Версия 1.6.5 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр, 636/пр, 611/пр) и СП (774/пр и 317/пр) применять с 11.09.2022 г.)") Then Return "НС. БИМ по статьям затрат в итогах(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"
            ' Only this version depends on the calculation value: 131083 selects the
            ' resource-index configuration, and any other value selects the cost-item one.
            If Output.StartsWith("Версия 1.7.0 ГСН (ГЭСН, ФЕР) и ТЕР (Методики НР (812/пр, 636/пр, 611/пр) и СП (774/пр и 317/пр) применять с 08.01.2023 г.)") Then
                If GetValue("INDEX_SPOSOBRASCH_OBJ", XObject.Elements("Object").Elements("Obj_Params").Elements("CalcParams").Single, Nothing) = "131083" Then
                    Return "НС. Ресурсно-индексный метод расчета(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"
                Else
                    Return "НС. БИМ по статьям затрат в итогах(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"
                End If
            End If
            If Output.StartsWith("ГСН (ГЭСН, ФЕР) и ТЕР (МДС 81-25.2001 и МДС 81-33.2004) от 28.05.2021 г.") Then Return "Методика 2020 с МДС 81-33.2004, МДС 81-25.2001"
            ' The fallback covers every TR name not matched above.
            Return "НС. БИМ по статьям затрат в итогах(Методики 421(в ред.557), 812(в ред.636 и 611), 774(в ред.317))"
        End Get
    End Property

    ''' <summary>
    ''' Builds the per-document skeleton; its IndexesPos, IndexesRes and Chapters elements are left
    ''' empty for AsGrandXMLList to fill.
    ''' </summary>
    Private Function GetTemplXML() As XDocument
        ' Evaluated before the XML literal because AddZatrats sets _CommonIndexB20, which the
        ' literal embeds ahead of NAKlist.
        Dim NAKlist = AddZatrats
        ' Only the declaration names windows-1251; the encoding takes effect when the document is
        ' saved.
        GetTemplXML = New XDocument(New XDeclaration("1.0", "windows-1251", Nothing), Nothing)
        With GetTemplXML
            ' An attribute whose embedded value is Nothing is omitted, and an embedded element
            ' that is Nothing adds nothing. The Options text keeps stray spaces: a low nibble of 5
            ' with no other flags gives "RoundPos  AddZatr ... AutoIndexUseCode 2020Mode
            ' RoundNPBase RoundNPCurr RoundNPNoIdx  ".
            .Add(<Document ProgramVersion="11.1.3.33976" Generator="GrandSmeta" DocumentType="{2B0470FD-477C-4359-9F34-EEBE36B7D340}">
                     <Properties LocNum=<%= GetValue("Shifr", XObject.Elements("Object").FirstOrDefault, Nothing) %>
                         Constr=<%= GetValue("NAME_STROYKI", XObject.Elements("Object").Elements("Obj_Params").Elements("Obj_Names").Single, Nothing) %>></Properties>
                     <GsDocSignatures>
                         <Item Caption="Основание" ID="100"
                             Value=<%= GetValue("SPISOKSHERT", XObject.Elements("Object").Elements("ObjStructElems").Elements("ObjStructElemLS").Elements("Common").FirstOrDefault, "") %>/>
                         <Item Caption="Заказчик" ID="230"/>
                         <Item Caption="Утверждаю" ID="200"
                             Value=<%= GetValue("UTVERDIL_FIO", XObject.Elements("Object").Elements("Obj_Params").Elements("Obj_Personals").FirstOrDefault, "") %>/>
                         <Item Caption="Подрядчик" ID="240"/>
                         <Item Caption="Согласовано" ID="210"/>
                         <Item Caption="Дата составления сметы" ID="102"/>
                         <Item Caption="Составил" ID="300"
                             Value=<%= GetValue("ISPOLNIL_FIO", XObject.Elements("Object").Elements("Obj_Params").Elements("Obj_Personals").FirstOrDefault, "") %>/>
                         <Item Caption="Проверил" ID="310"
                             Value=<%= GetValue("PROVERIL_FIO", XObject.Elements("Object").Elements("Obj_Params").Elements("Obj_Personals").FirstOrDefault, "") %>/>
                     </GsDocSignatures>
                     <WinterCatalog Options="OzpTz" WinterMode="None" WinterLinkMode="Table">
                         <CommonWinterK/>
                     </WinterCatalog>
                     <RegionInfo RegionName=<%= RegionName %>
                         RegionID=<%= RegionID %>
                         Zone84ID="1"
                         Zone01Name="Базовый федеральный район"
                         Zone01ID="1"
                         AdmRegionCode=<%= GetValue("REGION", XObject.Elements("Object").Elements("Obj_Params").Elements("Obj_Description").FirstOrDefault, "") %>/>
                     <Parameters Options=<%= $"{RoundPos} {ZpmByTz} AddZatr SeparateFot AutoIndexes AutoIndexUseCode{Mode2020} {RoundNP} {Mode2022} {_2020NoRound}" %>
                         BasePrices="2001"
                         BaseCalcVrs="Vr2001"
                         TzDigits="2"
                         BlockRoundMode=<%= BlockRoundMode %>
                         MultKPosCalcMode=<%= MultKPosCalcMode %>
                         TempZone="1"
                         TsnTempZone="1"
                         MatDigits="4"
                         MatRoundMode="SignDigitsPreserveInt"
                         PosKDigits="7"
                         ItogOptions="SeparateVrs IgnoreZeroQty"
                         FirstItogItem="K"
                         ItogExpandTo="Default"
                         PropsConfigName=<%= PropsConfigName %>>
                         <CommonNK ActiveItems="Vk Ck Mk"/>
                         <CommonPK ActiveItems="Vk Ck Mk"/>
                         <MtsnNPZpm/>
                     </Parameters>
                     <Indexes IndexesMode="None" IndexesLinkMode="Default">
                         <IndexesPos></IndexesPos>
                         <IndexesRes></IndexesRes>
                         <%= _CommonIndexB20 %>
                     </Indexes>
                     <%= NAKlist %>
                     <OsInfo OSChapter="2" LinkType=<%= LinkType %>>
                         <CCChapter Cons="2" Rec="2" Road="2"/>
                     </OsInfo>
                     <VidRab_Catalog>
                         <%= VRS.Vids_Rab %>
                         <Vids_Rab Type="Виды работ 1984г"/>
                     </VidRab_Catalog>
                     <Chapters></Chapters>
                     <ReportOptions Options="Grouping SeparateZakPodr" Kk="1" RangingGroups="Mch Mat">
                         <RangingRates Mch="20" Mat="20"/>
                     </ReportOptions>
                 </Document>)
        End With
    End Function

End Class
