' Captures a work-type element at construction for the other members of this partial class.
Imports System.Xml.Linq

Partial Friend Class CVR

    Private TAB As String = ""
    Private TABF As String = ""
    Public Sub New(XVidRab As XElement)
        ' Keeps the given reference without any check, so Nothing is stored as is.
        XVR = XVidRab
    End Sub

End Class
