' Exposes settings of the estimate in XSmeta as read-only properties, each running its own LINQ to
' XML query from the root Document element into Parameters, Properties, VidRab_Catalog or
' GsDocSignatures. Nothing is cached, so every read queries the document again, and XSmeta must be
' loaded first. Most members wrap the query in Try and return a fixed default when an element or
' attribute is missing or repeated. BlockRoundMode, MatRoundMode and the two correction-string
' builders have no Try and let exceptions reach the caller. Option Compare Text makes VB = string
' comparisons here case-insensitive.
Option Compare Text

Partial Public Class CSmeta



    Friend ReadOnly Property RoundPos As Integer
        Get
            ' Returns 0 or 2. Under Mode2020 only IndexesMode "PosOne" decides, through
            ' NoRound2020; any other mode falls through to 2. Otherwise 0 needs "RoundPos" as a
            ' substring of Options on the single Parameters element. A missing attribute, or zero
            ' or several Parameters elements, throws inside the Try and gives 2.
            Try
                If Mode2020 Then
                    If IndexesMode = "PosOne" Then
                        If NoRound2020 Then Return 2 Else Return 0
                    End If
                Else
                    If XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("RoundPos") Then Return 0
                End If
            Catch ex As Exception
            End Try
            Return 2
        End Get
    End Property


    Friend ReadOnly Property NoRoundForOnePos As Boolean
        Get
            Try
                ' Substring test on Options; a missing attribute or a Parameters count other than
                ' one throws and is caught, giving False.
                Return XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("NoRoundForOnePos")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Для СметаРУ RoundNPBase или RoundNPCurr
    ''' </summary>
    Friend ReadOnly Property SmetaRUNRSPOKR As Integer
        Get
            Try
                ' Or evaluates both Contains calls; either flag gives 0, and anything else,
                ' including a missing Options attribute, gives 7.
                If (XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("RoundNPBase")) Or (XSmeta.Elements("Document").Elements("Parameters").Single.@Options.Contains("RoundNPCurr")) Then Return 0
            Catch ex As Exception
            End Try
            Return 7
        End Get
    End Property

    'Общепроизв. ПК
    Friend ReadOnly Property CommonPKVk As Boolean
        Get
            Try
                ' The @ axis reads ActiveItems from the first CommonPK element and gives Nothing
                ' when there is none. Contains on Nothing throws, and the catch turns that into
                ' False. String.Contains is case-sensitive, so "vk" would not match.
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@ActiveItems.Contains("Vk")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonPKMk As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@ActiveItems.Contains("Mk")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonPKCk As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@ActiveItems.Contains("Ck")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonNKVk As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@ActiveItems.Contains("Vk")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonNKMk As Boolean
        Get
            Try
                ' Unlike the Vk variant, SingleOrDefault makes several CommonNK elements an error,
                ' which the catch turns into False.
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").SingleOrDefault.@ActiveItems.Contains("Mk")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonNKCk As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").SingleOrDefault.@ActiveItems.Contains("Ck")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonNakl As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").@Options.Contains("CommonNakl")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property GCatFile As String
        Get
            Try
                ' Single requires exactly one entry with this Parent. No match, several matches,
                ' or any entry lacking Parent or Value throws and ends in "".
                Dim q = From p In XSmeta.Elements("Document").Elements("VidRab_Catalog").Elements("Vids_Rab") Where p.Attribute(QN("Parent")).Value = "00000000-0000-0000-0000-000000000000" Select p.Attribute(QN("Value")).Value
                If q.Single Is Nothing Then Return ""
                Return q.Single
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    Friend ReadOnly Property GNrspFile As String
        Get
            Try
                ' ID is compared with VB = under Option Compare Text, so "s_2018" also matches;
                ' anything but exactly one match gives "".
                Dim q = From p In XSmeta.Elements("Document").Elements("VidRab_Catalog").Elements("Vids_Rab") Where p.Attribute(QN("ID")).Value = "S_2018" Select p.Attribute(QN("Value")).Value
                Return q.Single
            Catch
            End Try
            Return ""
        End Get
    End Property

    Friend ReadOnly Property CommonPlan As Boolean
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Parameters").@Options.Contains("CommonPlan")
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    Friend ReadOnly Property CommonNPCurrNacl As String
        Get
            Try
                ' A missing CommonNPCurr element or Nacl attribute yields Nothing, not "0". The
                ' fallback 0, converted to the string "0", is reached only when the lookup throws.
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNPCurr").@Nacl
            Catch
            End Try
            Return 0
        End Get
    End Property

    Friend ReadOnly Property CommonNPCurrPlan As String
        Get
            Try
                ' Same fallback rules as CommonNPCurrNacl.
                Return XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNPCurr").@Plan
            Catch
            End Try
            Return 0
        End Get
    End Property

    Friend ReadOnly Property SmetaRUCorrNR As String
        Get
            ' Builds a multiplier suffix with decimal commas. Example: with CommonK="1.15",
            ' MethodKI="1.2", both Ck and Mk active and FToType eAtomXML, the result is
            ' "*1,15*1,2". With eSmetaRUXMLRes, MethodKR would be used instead. Other FToType
            ' values skip the method factor, and with nothing added the result is "".
            Dim correq = ""
            ' And does not short-circuit, so the CommonK lookup runs even when Ck is inactive.
            ' There is no Try, so a failure reaches the caller.
            If CommonNKCk And XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@CommonK IsNot Nothing Then
                correq = String.Format("*{0}", XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@CommonK.ToString.Replace(".", ","))
            End If
            If CommonNKMk Then
                If (FToType = EType.eAtomXMLRes Or FToType = EType.eSmetaRUXMLRes) And
                    XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@MethodKR IsNot Nothing Then
                    correq = String.Format("{1}*{0}", XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@MethodKR.ToString.Replace(".", ","), correq)
                ElseIf (FToType = EType.eAtomXML Or FToType = EType.eSmetaRUXML) And
                    XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@MethodKI IsNot Nothing Then
                    correq = String.Format("{1}*{0}", XSmeta.Elements("Document").Elements("Parameters").Elements("CommonNK").@MethodKI.ToString.Replace(".", ","), correq)
                End If
            End If
            Return correq
        End Get
    End Property

    Friend ReadOnly Property SmetaRUCorrSP As String
        Get
            ' Same construction as SmetaRUCorrNR, but read from CommonPK and the CommonPK flags.
            Dim correq = ""
            If CommonPKCk And XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@CommonK IsNot Nothing Then
                correq = String.Format("*{0}", XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@CommonK.ToString.Replace(".", ","))
            End If
            If CommonPKMk Then
                If (FToType = EType.eAtomXMLRes Or FToType = EType.eSmetaRUXMLRes) And
                    XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@MethodKR IsNot Nothing Then
                    correq = String.Format("{1}*{0}", XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@MethodKR.ToString.Replace(".", ","), correq)
                ElseIf (FToType = EType.eAtomXML Or FToType = EType.eSmetaRUXML) And
                    XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@MethodKI IsNot Nothing Then
                    correq = String.Format("{1}*{0}", XSmeta.Elements("Document").Elements("Parameters").Elements("CommonPK").@MethodKI.ToString.Replace(".", ","), correq)
                End If
            End If
            Return correq
        End Get
    End Property

    Friend ReadOnly Property BlockRoundMode As String
        Get 'RoundMode (округления в лс.): None (без округлений), ToRUB (руб.), ToKoP (коп.)
            ' Single throws when Parameters is absent or repeated, and the exception reaches the
            ' caller; a missing attribute returns Nothing.
            Return XSmeta.Elements("Document").Elements("Parameters").Single.@BlockRoundMode
        End Get
    End Property

    Friend ReadOnly Property MatRoundMode As String
        Get 'MatRoundMode: None (без округлений), ToRUB (руб.), ToKoP (коп.)
            ' SingleOrDefault throws on several Parameters elements, and nothing here catches it.
            Return XSmeta.Elements("Document").Elements("Parameters").SingleOrDefault.@MatRoundMode
        End Get
    End Property

    Friend ReadOnly Property LocNum As String
        Get
            Try
                ' Only this Properties reader maps a missing attribute to "". ObjectCaption and
                ' Description return Nothing in that case and give "" only when the lookup throws.
                Dim s = XSmeta.Elements("Document").Elements("Properties").SingleOrDefault.@LocNum
                If s IsNot Nothing Then Return s
            Catch
            End Try
            Return ""
        End Get
    End Property


    Friend ReadOnly Property ObjectCaption As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Properties").SingleOrDefault.@<Object>
            Catch
            End Try
            Return ""
        End Get
    End Property

    Friend ReadOnly Property Description As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Properties").SingleOrDefault.@Description
            Catch
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Функция безопасного обращения к Xml элементу GsDocSignatures
    ''' </summary>
    ''' <param name="id">ID элемента xml файла</param>
    ''' <param name="attr">номер аттрибута для ситуации, когда требуется обращение к коллекции аттрибутов текущего элемента</param>
    Friend Function GsDocSignatures(id As EGsDocSignatures, Optional attr As EGsDocSignaturesAttr = Nothing) As String
        Try
            ' Items match when ID equals the enum's number, id.ToString("D").
            Dim x = XSmeta.Elements("Document").Elements("GsDocSignatures").Elements("Item") _
                     .Where(Function(s) s.@ID = id.ToString("D"))
            ' attr defaults to Nothing, which is 0, and that selects the item's own Value. Several
            ' items with the same ID make SingleOrDefault throw, and the catch returns Nothing.
            If (attr = 0) Then Return x.SingleOrDefault.@Value

            ' Otherwise the Attributes/Item child whose Code equals attr's name supplies Value; no
            ' match gives Nothing.
            Return (From p In x.Elements("Attributes").Elements("Item").Where(Function(s) s.@Code = attr.ToString()) Select p.@Value).SingleOrDefault
        Catch
        End Try
        Return Nothing
    End Function


    Friend ReadOnly Property Constr As String
        Get
            Try
                Return XSmeta.Elements("Document").Elements("Properties").SingleOrDefault.@Constr
            Catch
            End Try
            Return Nothing
        End Get
    End Property

    Public Property Log As String
        Get
            Return strLog
        End Get
        Set(value As String)
            ' Appends rather than replaces. Starting empty, Log = "A" then Log = "B" leaves vbCrLf
            ' & "A" & vbCrLf & "B", so once set the text begins with a line break.
            strLog = String.Format("{0}{1}{2}", strLog, vbCrLf, value)
        End Set

    End Property

    Public ReadOnly Property ElapsedTime() As String
        Get
            ' Reads the stopwatch whether or not it is running, and Hours drops whole days.
            ' Example: 1:02:03.456 gives Milliseconds\10 = 45, so the result is "01:02:03.45".
            Dim ExnTime As TimeSpan = StopWatch.Elapsed
            Return String.Format("{0:00}:{1:00}:{2:00}.{3:00}", ExnTime.Hours, ExnTime.Minutes, ExnTime.Seconds, ExnTime.Milliseconds \ 10)
        End Get
    End Property

End Class
