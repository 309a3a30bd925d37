' Wraps one Position or comment element of an XML estimate and exposes the values the other format
' needs, read from the element on each property access. For a Position element, the constructor
' finds the work type in Smeta.Vids_Rab and builds the coefficient list. That list joins the
' element's own Type 1 coefficients with the global ones that pass the chapter, work type,
' exclusion and regional filters. Most properties catch any failure and fall back to "0", an empty
' array or Nothing. Text comparison makes = checks such as "All" and "Yes" case-insensitive.
Option Compare Text
Imports System.Text

Partial Class CPosition
  Private ReadOnly XObject As XElement
  Private ReadOnly Chapter As CChapter
  Private ReadOnly SmKoefs As List(Of CK)
  Private ReadOnly DopNach As List(Of CK)
  Private ReadOnly VR As CVR
  ''' <summary>
  ''' Assigned from GetId() as each instance is created, before the constructor body runs.
  ''' </summary>
  Public PosId As Integer = GetId()
  Public Podstroka_Count As Integer = 1

  Public Sub New(XMLPosition As XElement, Parent As CChapter)
    XObject = XMLPosition
    Chapter = Parent

    ' Comment rows skip this block, so VR, SmKoefs and DopNach stay Nothing.
    If Type = TypePosition.ePosition Then
      Dim V = From VR In Smeta.Vids_Rab
              Where VR.ID = VR2001
      Me.VR = V.FirstOrDefault
      If Smeta.MtsnMode AndAlso Me.VR IsNot Nothing Then Me.VR.CurTAB = SmetaRUTAB

      SmKoefs = New List(Of CK)
      DopNach = New List(Of CK)

      Dim XKoefs = From Kfs In XObject.Elements("Koefficients").Elements("K")
                   Where Kfs.@Type = 1
      For Each XK In XKoefs
        SmKoefs.Add(New CK(XK, -1))
      Next

      ' A coefficient with IsRegK set passes only when NoRegK is True, and DisabledKoefs is parsed
      ' again from the XML for each coefficient tested.
      Dim AllK = From k In Smeta.Koefs
                 Where (k.ForChapters.First = "All" OrElse k.ForChapters.Contains(Chapter.Number)) And
                       (k.ForVRS.First = "All" OrElse k.ForVRSGroup.Contains(GroupVR) OrElse
                                                      k.ForVRS.Contains(VR2001)) And
                        Not k.Disabled And
                        Not DisabledKoefs.Contains(k.Id) And
                       (Not k.IsRegK OrElse k.IsRegK = NoRegK)
      SmKoefs.AddRange(AllK.ToList)

    End If
  End Sub

  Public ReadOnly Property Mass As String
    Get
      Try
        Return XObject.@Mass
      Catch
      End Try
      Return 0
    End Get
  End Property

  Public Property Type As TypePosition
    Get
      ' The setter discards values, so Type follows only the element name.
      If XObject.Name.LocalName = "Position" Then Return TypePosition.ePosition
      Return TypePosition.eComment
    End Get
    Set
    End Set
  End Property

  Public ReadOnly Property DisabledKoefs As String()
    Get
      Try
        If XObject.Elements("ExcludedKfs").SingleOrDefault IsNot Nothing Then
          ' For example, Value "[3, 7]" becomes "[3,7]", then "3,7", then {"3","7"}; any exception
          ' yields the empty array.
          Dim S As String = XObject.Elements("ExcludedKfs").@Value.Replace(" ", "")
          Return S.Substring(1, S.Length - 2).Split(",") 'Get Part Between Brackets
        End If
      Catch ex As Exception
      End Try
      Return {}
    End Get
  End Property

  Public ReadOnly Property SmetaRUATYPE As String
    Get
      Try
        ' Slave rows of work types 11395 or 10173 get row type 21; all other rows get 17.
        If XObject.@SlaveRow = "Yes" AndAlso (VR2001 = "11395" Or VR2001 = "10173") Then
          Return 21
        End If
      Catch ex As Exception
      End Try
      Return 17
    End Get
  End Property

  Public ReadOnly Property SmetaRUVIEW_NUMBER2 As String
    Get
      Try
        If SmetaRUATYPE = "17" Or SmetaRUATYPE = "21" Then Return 0
        Return XObject.@Number.Split(".")(1)
      Catch
      End Try
      Return 0
    End Get
  End Property

  Public ReadOnly Property SmetaRUVIEW_NUMBER3 As String
    Get
      Try
        ' For example, Number "4.2" gives "2"; a number without a dot throws, and the result falls
        ' back to "0".
        If SmetaRUATYPE = "21" Then
          Return XObject.@Number.Split(".")(1)
        End If
      Catch ex As Exception
      End Try
      Return 0
    End Get
  End Property

  Public ReadOnly Property SmetaRUNDS As XElement
    Get
      Try
        ' Dots become commas, so an MT formula ending in "/1.2" matches. A missing formula reads
        ' as empty text.
        If PriceLevel = "2001" AndAlso Text.RegularExpressions.Regex.IsMatch(If(XObject.Elements("PriceBase").Elements("Fx").@MT, "").Replace(".", ","), "/1,2$") Then
          Dim X As New XElement("NDS") : X.Add("20") : Return X
        End If
        If Text.RegularExpressions.Regex.IsMatch(If(XObject.Elements("PriceCurr").Elements("Fx").@MT, "").Replace(".", ","), "/1,2$") Then
          Dim X As New XElement("NDS") : X.Add("20") : Return X
        End If
      Catch ex As Exception

      End Try
      Return Nothing
    End Get
  End Property

End Class
