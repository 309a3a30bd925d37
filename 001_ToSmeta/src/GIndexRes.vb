' Describes a resource-based price index whose code and caption come from the resource's ID and
' NAME. RABMAT decides whether the cost-level value goes to the EM or the MT attribute, so at most
' one of them is written.
Option Compare Text

Public Class GIndexRes : Inherits GElement
    Public Sub New(Obj As XElement)
        XObject = Obj
    End Sub
    Public ReadOnly Property AsGrandXML As XElement
        Get
            Dim e As XElement = <Index Caption=<%= Caption %> Code=<%= IndexCode %> EM=<%= EM %> MT=<%= MT %>/>
            Return e
        End Get
    End Property
    Public ReadOnly Property EM As String
        Get
            If GetValue("RABMAT") = "2" Then
                ' Takes CLR_MA from the first cost level. With no cost level, FirstOrDefault gives
                ' Nothing and GetValue reads CLR_MA from the resource element itself.
                Return GetValue("CLR_MA", XObject.Elements("ResourceCosts").Elements("CostLevel_Res").FirstOrDefault, "")
            End If
            ' Nothing makes the XML literal omit the attribute.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property MT As String
        Get
            If GetValue("RABMAT") = "3" Then
                Return GetValue("CLR_MA", XObject.Elements("ResourceCosts").Elements("CostLevel_Res").FirstOrDefault, "")
            End If
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property IndexCode As String
        Get
            Return GetValue("ID")
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            Return GetValue("NAME")
        End Get
    End Property

End Class
