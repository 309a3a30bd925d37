' Represents an estimate variable and converts it to the other program's format. It builds an LVar
' element with a running number, and a {L…} token that replaces the variable's upper-case name.
Imports System.Xml.Linq
Public Class CVariable
    Implements IComparable, ISRUReplace

    Public Variable As String
    ''' <summary>
    ''' Each instance gets its own GetId value, which is used both in the LVar ID and in the {L…}
    ''' token.
    ''' </summary>
    Private Identifier As String = GetId()

    Public Caption As String
    ''' <summary>
    ''' The integer 0 is stored as the string "0".
    ''' </summary>
    Public GDFormula As String = 0

    Private Number As Integer = 0
    ''' <summary>
    ''' The shared counter is never reset, so numbers rise across all instances; the third variable
    ''' created gets Number 3.
    ''' </summary>
    Private Shared CurNumber As Integer = 0
    Public Sub New()
        CurNumber += 1
        Number = CurNumber
    End Sub

    Public ReadOnly Property AsSmetaRULVar As XElement
        Get
            Dim Vr As New XElement("LVar")
            Vr.Add(New XAttribute("ID", Identifier))
            Vr.Add(New XElement("NUMBER", Number))
            Vr.Add(New XElement("NAME", Variable))
            ' The formula is converted by Smeta.SmetaRUVFormula, while ITOG is always 0 and
            ' PRINTFLAG always 1.
            Vr.Add(New XElement("FORMULA", Smeta.SmetaRUVFormula(GDFormula)))
            Vr.Add(New XElement("ITOG", 0))
            Vr.Add(New XElement("NOTE", Caption))
            Vr.Add(New XElement("PRINTFLAG", "1"))
            Return Vr
        End Get
    End Property

    Public ReadOnly Property SRUVariable As String
        Get
            Return "{L" & Identifier & "}"
        End Get
    End Property


    Public Property Value As String Implements ISRUReplace.Value
        Get
            Return Variable.ToUpper()
        End Get
        Set(value As String)
            ' Value can only be read; assigning to it throws.
            Throw New NotImplementedException()
        End Set
    End Property


    Public Property ReplaceValue As String Implements ISRUReplace.ReplaceValue
        Get
            Return SRUVariable
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Formula As String Implements ISRUReplace.Formula
        Get
            Return GDFormula
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim b As ISRUReplace = obj
        ' Orders by name length, so a three-letter name sorts before a five-letter one.
        Return Value.Length.CompareTo(b.Value.Length)
    End Function
End Class
