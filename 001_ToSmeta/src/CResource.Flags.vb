' Wraps one XML resource element, reading its flags from the Attribs text and building child
' CResource objects on first request. Flag getters return False whenever reading fails, such as
' with a missing attribute, and every setter stores nothing.
Partial Friend Class CResource

    Public Enum TypeRes
        eRab = 0
        eTZ = 1
        eTZM = 2
        eEMM = 3
        eMat = 4
    End Enum

    Public Property Replaced As Boolean
        Get
            Try
                ' Contains is a substring test, so an Attribs value of "Replaced Deleted" makes
                ' both Replaced and Deleted True.
                Return XObject.@Attribs.Contains("Replaced")
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property Deleted As Boolean
        Get
            Try
                Return XObject.@Attribs.Contains("Deleted")
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property Transportation As Boolean
        Get
            Try
                ' True only when some Transportation child holds at least one Item.
                Return XObject.Elements("Transportation").Elements("Item").Count > 0
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property Added As Boolean
        Get
            Try
                Return XObject.@Attribs.Contains("Added")
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property Resources As List(Of CResource)
        Get
            ' Built only on first access, so later XML changes are not reflected.
            If Reses Is Nothing Then
                Reses = New List(Of CResource)


                ' Replaced children come first, then transport items, which also receive this
                ' resource as a third argument.
                For Each Res In (From R In XObject.Elements("Replaced") Select R)
                    Reses.Add(New CResource(Res, Parent))
                Next
                For Each Res In (From R In XObject.Elements("Transportation").Elements("Item") Select R)
                    Reses.Add(New CResource(Res, Parent, Me))
                Next

            End If

            Return Reses
        End Get
        Set(value As List(Of CResource))
        End Set
    End Property
End Class
