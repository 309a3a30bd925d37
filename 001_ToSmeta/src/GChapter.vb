' Builds one output Chapter element from a matched pair of source nodes: the estimate-side object
' element and its structure element. Positions flattens the structure's own positions and each
' nested sub-section matched by ID into one list, recursing through new GChapter instances.
' AsGrandXML then appends each position's XML under the chapter header.
Option Compare Text

Public Class GChapter : Inherits GElement

    ReadOnly StructObj As XElement
    ''' <summary>
    ''' Shared across all instances and incremented on every construction, including the nested
    ''' chapters created inside Positions; each chapter keeps the count of its own construction
    ''' as its SysID.
    ''' </summary>
    Shared SysId As Integer
    ReadOnly OwnSysId As Integer

    Sub New(ObjStructElemLS As XElement, StructElemLS As XElement)
        XObject = ObjStructElemLS
        StructObj = StructElemLS
        SysId += 1
        OwnSysId = SysId
    End Sub

    Public ReadOnly Property AsGrandXML As XElement
        Get
            Try
                Dim e As XElement = GetTemplXML()

                For Each Pos As GPosition In Positions
                    e.Add(Pos.AsGrandXML)
                Next
                Return e
            Catch ex As Exception
                ' The error is appended to the shared log and Nothing is returned, so callers get
                ' no exception.
                Log = String.Format("Не удалось сформировать раздел! ID: {0} Ошибка:{1}", GetValue("ID"), ex.Message)
            End Try

            Return Nothing
        End Get
    End Property
    Private Function GetTemplXML() As XElement
        Dim e As XElement = <Chapter Caption=<%= GetValue("FULLNAME") %> SysID=<%= OwnSysId.ToString %>></Chapter>
        Return e
    End Function

    Public ReadOnly Property Positions As List(Of GPosition)
        Get

            Dim lst As New List(Of GPosition)
            Dim gLSPos = (From Item In StructObj.Elements("Positions").Elements("Position")
                                 Select Item)
            For Each xPos In gLSPos
                lst.Add(New GPosition(xPos))
            Next

            Dim xLSPos = (From Item In XObject.Elements("ObjStructElemPR")
                                 Select Item)

            For Each xLS In xLSPos

                ' SingleOrDefault gives Nothing when no structure element has this ID and throws
                ' when several do; IDs compare case-insensitively under Option Compare Text.
                Dim ST = (From LS In StructObj.Elements("StructElemPR")
                             Where LS.@ID = xLS.@ID).SingleOrDefault


                Dim GLS = New GChapter(xLS, ST)

                ' The sub-section's own position is added before its contents, which keeps
                ' document order.
                lst.Add(New GPosition(xLS))
                ' A sub-section without a structure element has no positions of its own.
                If ST IsNot Nothing Then lst.AddRange(GLS.Positions)
            Next

            Return lst
        End Get
    End Property

End Class
