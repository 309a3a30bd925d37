' Holds the state of one estimate file being converted and derives from it the settings the target
' format needs. The parsed source sits in one of two XML documents, XSmeta or XSmetaSRU. The
' position count, generator and version readers try XSmeta first and fall back to XSmetaSRU, and
' Supported treats a failed count as an unreadable file. The region-dependent properties switch on
' RegionName and IndexesMode, and Option Compare Text makes those string matches ignore letter
' case. The price period is parsed from the estimate's compilation date text into a year and a
' quarter, with fixed values used when parsing fails.
Option Compare Text
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System

Partial Public Class CSmeta
#Region "Пути и коэф Sru"
    ''' <summary>
    ''' Each recognised RegionName maps to one base name, which is written into all four path
    ''' elements. An unrecognised name writes a notice to Smeta.Log and falls back to the ФЕР-2020
    ''' И9 base, the same result as the first case.
    ''' </summary>
    Friend ReadOnly Property SmetaRUSearchPathes As XElement
        Get
            Select Case RegionName
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-9)"
                    Return <SearchPathes>
                               <Union_Path>ФЕР-2020 - изменения И9</Union_Path>
                               <Rab_Path>ФЕР-2020 - изменения И9</Rab_Path>
                               <Mash_Path>ФЕР-2020 - изменения И9</Mash_Path>
                               <Mat_Path>ФЕР-2020 - изменения И9</Mat_Path>
                           </SearchPathes>
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-5)"
                    Return <SearchPathes>
                               <Union_Path>ФЕР-2020 - изменения И5</Union_Path>
                               <Rab_Path>ФЕР-2020 - изменения И5</Rab_Path>
                               <Mash_Path>ФЕР-2020 - изменения И5</Mash_Path>
                               <Mat_Path>ФЕР-2020 - изменения И5</Mat_Path>
                           </SearchPathes>
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-6)"
                    Return <SearchPathes>
                               <Union_Path>ФЕР-2020 - изменения И6</Union_Path>
                               <Rab_Path>ФЕР-2020 - изменения И6</Rab_Path>
                               <Mash_Path>ФЕР-2020 - изменения И6</Mash_Path>
                               <Mat_Path>ФЕР-2020 - изменения И6</Mat_Path>
                           </SearchPathes>
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-7)"
                    Return <SearchPathes>
                               <Union_Path>ФЕР-2020 - изменения И7</Union_Path>
                               <Rab_Path>ФЕР-2020 - изменения И7</Rab_Path>
                               <Mash_Path>ФЕР-2020 - изменения И7</Mash_Path>
                               <Mat_Path>ФЕР-2020 - изменения И7</Mat_Path>
                           </SearchPathes>
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-8)"
                    Return <SearchPathes>
                               <Union_Path>ФЕР-2020 - изменения И8</Union_Path>
                               <Rab_Path>ФЕР-2020 - изменения И8</Rab_Path>
                               <Mash_Path>ФЕР-2020 - изменения И8</Mash_Path>
                               <Mat_Path>ФЕР-2020 - изменения И8</Mat_Path>
                           </SearchPathes>
                Case "ФСНБ-2022 (с Изм. 1-5)"
                    Return <SearchPathes>
                               <Union_Path>ФСНБ-2022 - Изменения И5</Union_Path>
                               <Rab_Path>ФСНБ-2022 - Изменения И5</Rab_Path>
                               <Mash_Path>ФСНБ-2022 - Изменения И5</Mash_Path>
                               <Mat_Path>ФСНБ-2022 - Изменения И5</Mat_Path>
                           </SearchPathes>
                Case "ФСНБ-2022 (с Изм. 1-6)"
                    Return <SearchPathes>
                               <Union_Path>ФСНБ-2022 - Изменения И6</Union_Path>
                               <Rab_Path>ФСНБ-2022 - Изменения И6</Rab_Path>
                               <Mash_Path>ФСНБ-2022 - Изменения И6</Mash_Path>
                               <Mat_Path>ФСНБ-2022 - Изменения И6</Mat_Path>
                           </SearchPathes>
                Case "ФСНБ-2022 (с Изм. 1-7)"
                    Return <SearchPathes>
                               <Union_Path>ФСНБ-2022 - Изменения И7</Union_Path>
                               <Rab_Path>ФСНБ-2022 - Изменения И7</Rab_Path>
                               <Mash_Path>ФСНБ-2022 - Изменения И7</Mash_Path>
                               <Mat_Path>ФСНБ-2022 - Изменения И7</Mat_Path>
                           </SearchPathes>
                Case Else
                    Smeta.Log = "Не удалось распознать регион. Назначено: ФЕР-2020 - изменения И9"
                    Return <SearchPathes>
                               <Union_Path>ФЕР-2020 - изменения И9</Union_Path>
                               <Rab_Path>ФЕР-2020 - изменения И9</Rab_Path>
                               <Mash_Path>ФЕР-2020 - изменения И9</Mash_Path>
                               <Mat_Path>ФЕР-2020 - изменения И9</Mat_Path>
                           </SearchPathes>
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Only the ФЕР-2020 edition with changes 1-9 yields a value; every other region, including
    ''' unrecognised ones, gives Nothing, so callers must accept Nothing.
    ''' </summary>
    Friend ReadOnly Property SmetaRUTN As String
        Get
            Select Case RegionName
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-9)"
                    Return "ФЕР - 2020 И9"
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    Friend ReadOnly Property SmetaRU_Obj_Corrections As XElement
        Get
            ' These defaults are the И9 group and norm identifier. Only the three Case branches
            ' below replace them, so any other region keeps the И9 values.
            Dim POPR_CURRENTGROUP As String = "Поправки для ГСН (ФЕР) 2020 от 11.09.2022 г И9 (в ред. 557/пр) Строительство"
            Dim NORM_GUID As String = "000(B {FE778B2E-C841-4252-8FFD-C9C367220AC8} {k}"
            Select Case RegionName
                Case "ГЭСН-2020, ФЕР-2020 (с Изм. 1-5)"
                    POPR_CURRENTGROUP = "Поправки для ГСН (ФЕР) 2020 от 15.06.2021 г И5 Строительство"
                    NORM_GUID = "000(B {1AC2B539-4C3A-4337-9D74-A03158B354E1} {!}"
                Case "ФСНБ-2022 (с Изм. 1-5)"
                    POPR_CURRENTGROUP = "Поправки для ФСНБ-2022 от 25.02.2023 г И4, И5 Строительство"
                    NORM_GUID = "000(B {B46B1B00-0B3C-436C-83EC-4DDEADD24EE7} {,}"
                Case "ФСНБ-2022 (с Изм. 1-6)"
                    POPR_CURRENTGROUP = "Поправки для ФСНБ-2022 от 22.05.2023 г И6 Строительство"
                    NORM_GUID = "000(B {8C76E059-4F5F-4874-A938-E45CC5490237} {;}"
            End Select
            ' Only the group name and norm identifier vary; the other elements are emitted with
            ' fixed zeros or left empty.
            Return <Obj_Corrections>
                       <REPLACECORRECTION>0</REPLACECORRECTION>
                       <POPR_CURRENTGROUP><%= POPR_CURRENTGROUP %></POPR_CURRENTGROUP>
                       <NORM_GUID><%= NORM_GUID %></NORM_GUID>
                       <CORRECTIONRULE>0</CORRECTIONRULE>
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
                   </Obj_Corrections>
        End Get
    End Property
    ''' <summary>
    ''' Gives Nothing unless Mode2020 is set. Because of Option Compare Text, IndexesMode "smr"
    ''' matches "Smr", so with Mode2022 it yields 131077.
    ''' </summary>
    Friend ReadOnly Property SmetaRUINDEX_SPOSOBRASCH_OBJ As XElement
        Get
            If Mode2020 Then
                ' 11 is kept for any IndexesMode other than Total, None or Smr.
                Dim Value As Integer = 11
                Select Case IndexesMode
                    Case "Total", "None"
                        Value = 6
                    Case "Smr"
                        If Mode2022 Then
                            Value = 131077
                        Else
                            Value = 5
                        End If
                End Select
                Return <INDEX_SPOSOBRASCH_OBJ><%= Value %></INDEX_SPOSOBRASCH_OBJ>
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' And does not short-circuit, so IndexesRes.Count is read even when Mode2020 is False.
    ''' </summary>
    Friend ReadOnly Property IsRIM As Boolean
        Get
            If Mode2020 And IndexesRes.Count > 0 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' A non-empty IndexesRes overrides IndexesMode entirely. Unlike SmetaRUINDEX_SPOSOBRASCH_OBJ,
    ''' Smr gives 5 here whether or not Mode2022 is set.
    ''' </summary>
    Friend ReadOnly Property SmetaRUINDEX_SPOSOBRASCH_OBJRes As XElement
        Get
            If Mode2020 Then
                Dim Value As Integer = 11
                If IndexesRes.Count > 0 Then
                    ' The string is converted to the Integer 131083 when it is assigned.
                    Value = "131083"
                Else
                    Select Case IndexesMode
                        Case "Total", "None"
                            Value = 6
                        Case "Smr"
                            Value = 5
                    End Select
                End If

                Return <INDEX_SPOSOBRASCH_OBJ><%= Value %></INDEX_SPOSOBRASCH_OBJ>
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns {year, quarter, flag}: the flag is "0" when the period was parsed from the date text
    ''' and "1" for the fallback.
    ''' </summary>
    Friend ReadOnly Property SmetaRUVCenah As String()
        Get
            Dim SPeriodText As String = GsDocSignatures(EGsDocSignatures.eDataSostavleniyaSmeti, EGsDocSignaturesAttr.eValue)
            Try
                ' Matches a single digit, the abbreviation or full word for quarter with optional
                ' dots and spaces, then a four-digit year, such as "2 кв. 2023" or "3 квартал
                ' 2021". Regex ignores Option Compare Text, so the letters must be lowercase. A
                ' null text makes Regex throw, which is caught and leads to the fallback.
                Dim Periods As MatchCollection = Regex.Matches(SPeriodText, "\d *кв\.*(артал)* *\d{4}")
                If Periods.Count = 1 Then 'Два диапазона в одной дате???
                    ' Regex.Split adds captured groups that took part in the match. "2 кв. 2023"
                    ' splits into {"2", "2023"}, while "3 квартал 2021" splits into {"3", "артал",
                    ' "2021"}, which is why the year is taken from index 1 or 2.
                    Dim S() As String = Regex.Split(Periods(0).Value, " *кв\.*(артал)* *")
                    If S.Length = 2 Then Return {S(1), S(0), "0"}
                    If S.Length = 3 Then Return {S(2), S(0), "0"}
                End If
            Catch ex As Exception
            End Try
            ' Reached on zero or several matches, an unexpected split length, or any exception.
            Return {"2000", "0", "1"}
        End Get
    End Property
    Friend ReadOnly Property SmetaRUINDEX_SPOSOBRASCH As Integer
        Get
            ' The comparison follows Option Compare Text, so "total" also gives 2.
            If IndexesMode = "Total" Then Return 2 Else Return 1
        End Get
    End Property
    Friend ReadOnly Property SmetaRUVC2 As String
        Get
            Return "38239217"
        End Get
    End Property
#End Region
    Public ReadOnly Property FileName As String
        Get
            Return IO.Path.GetFileName(FPath)
        End Get
    End Property
    Public Property FileSize As Long
        Get
            Return _FileSize
        End Get
        Set(value As Long)
            _FileSize = value
        End Set
    End Property
    ''' <summary>
    ''' Returns -1 when no document is loaded or reading fails. A missing element along an axis path
    ''' only yields an empty sequence, so a document with no positions gives 0, not -1.
    ''' </summary>
    Public ReadOnly Property PosCount As Integer
        Get
            Try
                If XSmeta IsNot Nothing Then
                    Return XSmeta.<Document>.<Chapters>.<Chapter>.<Position>.Count
                End If
                If XSmetaSRU IsNot Nothing Then
                    ' Only three levels are counted: positions directly under StructElemLS, under
                    ' its StructElemR children and under their StructElemPR children. For example,
                    ' 3 + 2 + 4 gives 9.
                    Dim LS = XSmetaSRU.<Document>.<Object>.<StructElems>.<StructElemLS>
                    Dim Total As Long = LS.<Positions>.<Position>.Count
                    Dim R = LS.<StructElemR>
                    Total += R.<Positions>.<Position>.Count
                    Total += R.<StructElemPR>.<Positions>.<Position>.Count
                    ' The total is summed as a Long; CInt throws OverflowException above
                    ' Integer.MaxValue, which is caught and turns the result into -1.
                    Return CInt(Total)
                End If
            Catch ex As Exception
            End Try
            Return -1
        End Get
    End Property
    ''' <summary>
    ''' A missing attribute returns Nothing rather than the fallback text. The fallback is used only
    ''' when reading throws, such as when XSmetaSRU is Nothing.
    ''' </summary>
    Private ReadOnly Property Generator As String
        Get
            Try
                If XSmeta IsNot Nothing Then
                    Return XSmeta.<Document>.SingleOrDefault.@Generator
                End If
                Return XSmetaSRU.<Document>.SingleOrDefault.@Generator
            Catch ex As Exception
            End Try
            Return "Неизвестно"
        End Get
    End Property
    ''' <summary>
    ''' The two formats store the version under different attribute names: ProgramVersion in XSmeta
    ''' and Version in XSmetaSRU.
    ''' </summary>
    Private ReadOnly Property Version As String
        Get
            Try
                If XSmeta IsNot Nothing Then
                    Return XSmeta.<Document>.SingleOrDefault.@ProgramVersion
                End If
                Return XSmetaSRU.<Document>.SingleOrDefault.@Version
            Catch ex As Exception
            End Try
            Return "Неизвестно"
        End Get
    End Property
    ''' <summary>
    ''' Any failure inside PosCount, or having no document loaded, marks the file unsupported; a
    ''' file with zero positions still counts as supported.
    ''' </summary>
    Public ReadOnly Property Supported As Boolean
        Get
            Return Not (PosCount = -1)
        End Get
    End Property
    Public ReadOnly Property FileType As EType
        Get
            Return FType
        End Get
    End Property
    ''' <summary>
    ''' Drops the last four characters of the file name, so "Смета.xml" becomes "Смета".
    ''' </summary>
    Friend Property Name As String
        Get
            Return FileName.Substring(0, FileName.Length - 4)
        End Get
        Set(value As String)
        End Set
    End Property
End Class
