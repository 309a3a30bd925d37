' Holds one set of named index coefficients as strings, together with a note, and each coefficient
' starts at "1".
Public Class CSRUIndex
    Public Note As String
    Public EMM As String = "1"
    Public OZP As String = "1"
    Public ZPM As String = "1"
    Public Puskonal As String = "1"
    Public Perevoz As String = "1"
    Public MAT As String = "1"
    Public OtherZatr As String = "1"
    Public Other As String = "1"
    Public Oborud As String = "1"
    Public SMRSC As String = "1"
End Class
