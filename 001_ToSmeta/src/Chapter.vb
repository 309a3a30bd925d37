' Reads a chapter's caption, number and child positions from its XML element, and builds
' substitution formulas for identifiers. Option Compare Text makes the string comparisons here
' ignore case, including the element-name and rounding-mode checks.
Option Compare Text

Partial Class CChapter
    Private XChapter As XElement
    Public Property Caption As String
        Get
            ' A missing attribute yields an empty string rather than Nothing.
            Return If(XChapter.@Caption, "")
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property Number As String
        Get
            Return If(XChapter.@SysID, "")
        End Get
        Set(value As String)

        End Set
    End Property
    Friend Property Positions As List(Of CPosition)
        Get
            Dim a = New List(Of CPosition)
            ' Each read builds a fresh list of new CPosition objects, keeping Position and Header
            ' children in document order.
            For Each Pos In (From P In XChapter.Elements Where P.Name.LocalName = "Position" Or P.Name.LocalName = "Header")
                Dim s = New CPosition(Pos, Me)
                a.Add(s)
            Next
            Return a
        End Get
        Set(value As List(Of CPosition))

        End Set
    End Property
End Class
Class CIdentifer
    Implements ISRUReplace, IComparable
    Public GDFormula As String
    Public Identifier As String = GetId()
    Public IsUsed As Boolean
    Public Koefs As String()
    Public ResType As String
    Public GDValue As String = 0
    Public Parent As CIdentifer = Nothing
    Public ReadOnly Property Name As String
        Get
            Return GDFormula
        End Get
    End Property
    Public ReadOnly Property SRUFormula As String
        Get

            ' An identifier's own placeholder is used only when it has no parent; otherwise the
            ' parent's formula is extended.
            Dim r = "{V" & Identifier & "}"
            If Not Parent Is Nothing Then
                r = Parent.SRUFormula
            End If
            If Not Koefs Is Nothing Then
                For Each Koef In Koefs
                    ' Coefficients equal to "1" are skipped; for example, identifier "5" with
                    ' coefficients "2", "1", "0.5" gives "{V5}*2*0.5".
                    If Koef <> "1" Then r = $"{r}*{Koef}"
                Next
                ' This replaces the whole built formula with the marker, but only when
                ' coefficients exist.
                If Smeta.MatRoundMode = "SignDigitsPreserveInt" And ResType = "Mat" Then

                    r = "MSDRI"
                End If
            End If
            Return r
        End Get
    End Property

    Public Property Value As String Implements ISRUReplace.Value
        Get
            Return GDFormula.ToUpper
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property ReplaceValue As String Implements ISRUReplace.ReplaceValue
        Get
            Return SRUFormula
        End Get
        Set(value As String)
        End Set
    End Property

    ReadOnly Property Formula As String Implements ISRUReplace.Formula
        Get
            Return GDValue
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim o = CType(obj, ISRUReplace)
        ' Orders by the length of the upper-cased GDFormula, shortest first; obj must implement
        ' ISRUReplace.
        Return Me.Value.Length.CompareTo(o.Value.Length)
    End Function
End Class
