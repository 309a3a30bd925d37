' Holds a text value and its replacement, which defaults to the value itself, and orders instances
' by the length of their value.
Option Compare Text
Option Strict On

Public Class CReplace
    Implements ISRUReplace, IComparable
    Private Val As String
    Private Repl As String = ""
    Public Property Value As String Implements ISRUReplace.Value
        Get
            ' Exposed in upper case, while ReplaceValue returns the stored casing.
            Return Val.ToUpper
        End Get
        Set(values As String)
            Val = values
        End Set
    End Property

    Public Property ReplaceValue As String Implements ISRUReplace.ReplaceValue
        Get
            ' An empty replacement falls back to the original value.
            If Repl = "" Then
                Return Val
            Else
                Return Repl
            End If
        End Get
        Set(values As String)
            Repl = values
        End Set
    End Property

    Public ReadOnly Property Formula As String Implements ISRUReplace.Formula
        Get
            Return ReplaceValue
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim Rep As ISRUReplace = CType(obj, ISRUReplace)
        ' Shorter values sort first. The obj argument must implement ISRUReplace, or CType throws.
        Return Me.Value.Length.CompareTo(Rep.Value.Length)
    End Function
End Class
