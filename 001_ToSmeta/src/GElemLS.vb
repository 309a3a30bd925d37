' Turns one local estimate into a set of output chapters. When the structure holds positions
' directly, the estimate itself becomes the first chapter. Each ObjStructElemR child then becomes
' a further chapter, matched to its StructElemR by ID. AsGrandXML collects each chapter's XML into
' an array.
Option Compare Text

Public Class GElemLS : Inherits GElement
    ReadOnly StructObj As XElement
    Public Sub New(ObjStructElemLS As XElement, StructElemLS As XElement)
        XObject = ObjStructElemLS
        StructObj = StructElemLS
    End Sub


    Public ReadOnly Property AsGrandXML As XElement()
        Get
            Try
                Dim lst As New List(Of XElement)

                For Each Gl As GChapter In Chapters
                    ' A chapter that fails logs its error and yields Nothing, so the array can
                    ' hold Nothing entries.
                    lst.Add(Gl.AsGrandXML)
                Next

                Return lst.ToArray
            Catch ex As Exception
                Log = String.Format("Не удалось сформировать локальную смету! ID: {0} Ошибка:{1}", GetValue("ID"), ex.Message)
            End Try

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HasPositions As Boolean
        Get
            Return (StructObj.Elements("Positions").Elements("Position").Select(Function(item) item)).FirstOrDefault IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Dim d = GetValue("FULLNAME")
            Dim s = GetValue("SHIFR")

            ' Text comparison ignores case, so a cipher differing from the name only in case is
            ' not prefixed. For example, SHIFR "ЛС-1" and FULLNAME "Дом" give "ЛС-1 Дом".
            If s <> d Then
                d = String.Format("{0} {1}", s, d)
            End If
            Return d
        End Get
    End Property

    Public ReadOnly Property Chapters As List(Of GChapter)
        Get

            Dim lst As New List(Of GChapter)

            If HasPositions Then lst.Add(New GChapter(XObject, StructObj))

            Dim gREL = XObject.Elements("ObjStructElemR")

            For Each xREL In gREL
                ' Gives Nothing when no structure element matches the ID; more than one match
                ' throws.
                Dim RelSTRUCT = (From LS In StructObj.Elements("StructElemR")
                             Where LS.@ID = xREL.@ID).SingleOrDefault

                Dim RelChapter = New GChapter(xREL, RelSTRUCT)

                lst.Add(RelChapter)
            Next

            Return lst
        End Get
    End Property

End Class
