' Describes one price index for the output, built from a source element plus a work-type code and
' a kind-of-work code. The constructor folds those codes into a suffix, Comment, and each column
' property tests that suffix to choose which source attribute to read. Indexes emits the values,
' and AsGrandXML adds a Code made of the point code, the suffix and Counter.
Option Compare Text

Public Class GIndex : Inherits GElement
    Private ReadOnly Comment As String = ""
    Public Counter As String = ""
    Sub New(Obj As XElement, TIPRAB As String, VIDRAB As String)
        XObject = Obj

        ' TIPRAB "3" or "4" sets the base suffix, and any other value leaves it empty. VIDRAB then
        ' appends a qualifier, so TIPRAB "4" with VIDRAB "10" gives " Прочие перевозка", and
        ' TIPRAB "1" with VIDRAB "4" gives " пусконаладочные".
        If TIPRAB = "3" Then Comment = " Оборудование" Else If TIPRAB = "4" Then Comment = " Прочие"

        Select Case VIDRAB
            Case "4" : Comment = $"{Comment} пусконаладочные"
            Case "10", "19", "40", "41", "42", "43" : Comment = $"{Comment} перевозка"
        End Select

    End Sub

    Public ReadOnly Property Indexes As XElement
        Get
            ' Properties that return "" still produce the attribute, with an empty value.
            Dim e As XElement = <Index Caption=<%= Caption %> SMR=<%= GetValue("MA") %> OZ=<%= OZ %> EM=<%= EM %> ZM=<%= ZM %> MT=<%= MT %>/>
            Return e
        End Get
    End Property
    Public ReadOnly Property AsGrandXML As XElement
        Get
            Dim e = Indexes
            e.SetAttributeValue("Code", IndexCodeCounter)

            Return e
        End Get
    End Property
    Public ReadOnly Property OZ As String
        Get
            ' "=" compares case-insensitively under Option Compare Text, while Contains below is
            ' case-sensitive. Suffixes matched by no branch yield "".
            If Comment = " Прочие" Or Comment = " Прочие перевозка" Then
                Return GetValue("MK")
            ElseIf Comment = " Прочие пусконаладочные" Then
                Return GetValue("ML")
            ElseIf Comment = "" Then
                Return GetValue("MD")
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property EM As String
        Get
            If Comment = " Прочие" Or Comment = " Прочие пусконаладочные" Then
                Return GetValue("MK")
            ElseIf Comment.Contains("перевозка") Then
                Return GetValue("MM")
            ElseIf Comment.Contains("погрузка/разгрузка") Then
                Return GetValue("MM")
            ElseIf Comment = "" Then
                Return GetValue("MC")
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property ZM As String
        Get
            If Comment = " Прочие" Or Comment = " Прочие пусконаладочные" Or Comment = " Прочие перевозка" Then
                Return GetValue("MK")
            ElseIf Comment = "" Then
                Return GetValue("ME")
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property MT As String
        Get
            If Comment = "" Then
                Return GetValue("MB")
            ElseIf Comment = " Прочие" Or Comment = " Прочие пусконаладочные" Or Comment = " Прочие перевозка" Then
                Return GetValue("MK")
            ElseIf Comment.Contains("перевозка") Then
                Return GetValue("MM")
            ElseIf Comment.Contains("погрузка/разгрузка") Then
                Return GetValue("MM")
            End If
            ' Reached for suffixes no branch covers, such as " Оборудование" or "
            ' пусконаладочные".
            Return GetValue("MJ")

        End Get
    End Property
    Private ReadOnly _DefaultCode As String = "_"

    ''' <summary>
    ''' A missing point code falls back to "_", so an index with no PUNKTIND and suffix "
    ''' Оборудование" gets "_ Оборудование".
    ''' </summary>
    Public ReadOnly Property IndexCode As String
        Get
            Dim Code = GetValue("PUNKTIND")
            If Code = "" Then
                Code = _DefaultCode
            End If
            Return $"{Code}{Comment}"
        End Get
    End Property
    Public ReadOnly Property IndexCodeCounter As String
        Get
            ' Counter, empty by default, is appended as is, so "5.1 Прочие" with Counter "2"
            ' becomes "5.1 Прочие2".
            Return $"{IndexCode}{Counter}"
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            Return GrandSmeta.GetIndex_Caption(Comment)
        End Get
    End Property
End Class
