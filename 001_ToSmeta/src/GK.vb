' Turns one correction node into a Koefficients element holding a single K entry with a caption,
' an option string and the wage, machinery and material coefficients. The constructor reads the
' three values once through the Value_ getters. These getters evaluate the KE, KC and KB
' attributes and, as a side effect, set Log and the yellow Flag when a value has a long fraction.
' The option flags and the caption come from the same equality tests between pairs of attributes,
' which Option Compare Text makes case-insensitive.
Option Compare Text
Imports System.Text.RegularExpressions

Public Class GK
    Inherits GElement
    Private ReadOnly Comment As String = ""
    Private _VOZ As String
    Private _VEM As String
    Private _VM As String
    ''' <summary>
    ''' Stays Nothing unless a Value_ getter finds a long fraction; the value " Yellow" carries a
    ''' leading space.
    ''' </summary>
    Private _Flag As String = Nothing

    Public Sub New(Obj As XElement)
        XObject = Obj

        ' Reading the values here runs each getter's decimal check once, so Flag is already set
        ' before AsGrandXML is read.
        _VOZ = Value_OZ
        _VEM = Value_EM
        _VM = Value_M

    End Sub

    Public ReadOnly Property AsGrandXML As XElement
        Get
            Try
                ' When all three coefficient attributes are missing, no element is produced.
                If (_VOZ Is Nothing And _VEM Is Nothing And _VM Is Nothing) Then Return Nothing
                ' Each flag property returns a word with a leading space or Nothing, and
                ' String.Format writes Nothing as empty text. With KC equal to KD and no other
                ' pair equal, the options are "Base Curr EmAll EmQty".
                Dim k As XElement = <Koefficients>
                                        <K Caption=<%= Caption %>
                                           Code=<%= GetValue("CORRECTNODE_1", Nothing, Nothing) %>
                                           Options=<%= String.Format("Base Curr{0}{1}{2}{3}{4}", EmAll, MatQty, EmQty, OzpTz, ZpmTz) %>
                                           Value_OZ=<%= _VOZ %>
                                           Value_EM=<%= _VEM %>
                                           Value_MT=<%= _VM %>
                                           Level="1"
                                           ></K>
                                    </Koefficients>
                Return k
            Catch ex As Exception
                Log = "Не удалось преобразовать формулу поправки "
            End Try
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Flag As String
        Get
            Return _Flag
        End Get
    End Property

    Public ReadOnly Property OzpTz As String
        Get

            ' Missing attributes default to an empty string, so two absent attributes compare
            ' equal and the flag is still set.
            If GetValue("KE", Nothing, "") = GetValue("KG", Nothing, "") Then
                Return " OzpTz"
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property EmQty As String
        Get

            ' EmQty and EmAll test the same pair, KC against KD, so they always appear together in
            ' both the options and the caption.
            If GetValue("KC", Nothing, "") = GetValue("KD", Nothing, "") Then
                Return " EmQty"
            End If
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property EmAll As String
        Get

            If GetValue("KC", Nothing, "") = GetValue("KD", Nothing, "") Then
                Return " EmAll"
            End If
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property MatQty As String
        Get

            If GetValue("KB", Nothing, "") = GetValue("KL", Nothing, "") Then
                Return " MatQty"
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ZpmTz As String
        Get

            If GetValue("KD", Nothing, "") = GetValue("KH", Nothing, "") Then
                Return " ZpmTz"
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Value_OZ As String
        Get
            Dim Res As String = GetValue("KE", Nothing, Nothing)
            If Res Is Nothing Then Return Nothing
            Res = Evaluate(Res)
            ' The pattern matches the decimal separator and the digits up to the end. "1.12345"
            ' gives ".12345", of length 6, and is flagged; "1.1234" gives length 5 and is not. A
            ' value with no separator gives an empty match.
            If Regex.Match(Res, "[.,]\d*$").Length > 5 Then
                Log = "Документ содержит поправку к ЗП с более чем 4 знака после запятой. При загрузке она может быть округлена до 4 знаков (желтый флаг)"
                _Flag = " Yellow"
            End If
            Return Res
        End Get
    End Property
    Public ReadOnly Property Value_EM As String
        Get
            Dim Res As String = GetValue("KC", Nothing, Nothing)
            If Res Is Nothing Then Return Nothing
            Res = Evaluate(Res)
            If Regex.Match(Res, "[.,]\d*$").Length > 5 Then
                Log = "Документ содержит поправку к ЭММ с более чем 4 знака после запятой. При загрузке она может быть округлена до 4 знаков (желтый флаг)"
                _Flag = " Yellow"
            End If
            Return Res
        End Get
    End Property
    Public ReadOnly Property Value_M As String
        Get
            Dim Res As String = GetValue("KB", Nothing, Nothing)
            If Res Is Nothing Then Return Nothing
            Res = Evaluate(Res)
            If Regex.Match(Res, "[.,]\d*$").Length > 5 Then
                Log = "Документ содержит поправку к МАТ с более чем 4 знака после запятой. При загрузке она может быть округлена до 4 знаков (желтый флаг)"
                _Flag = " Yellow"
            End If
            Return Res
        End Get
    End Property
    Public ReadOnly Property Caption As String
        Get
            ' Starts with the node name and "  (", then adds one section per present coefficient.
            ' Each section holds its tag, its comma-joined qualifiers and the raw attribute text
            ' rather than the evaluated value. For example, name X, KE "1.2" equal to KG, and no
            ' KC or KB gives "X  ( ОЗ,ТЗ1.2 )".
            Dim res As String = GetValue("CORRECTNODE", Nothing, "")
            res = String.Format("{0}  (", res)
            Dim Ro As String = GetValue("KE", Nothing, "")
            ' GetValue defaults to an empty string here, so a missing KE omits the whole wage
            ' section.
            If Ro.Length > 0 Then
                res = String.Format("{0} ОЗ", res)
                If Not OzpTz Is Nothing Then
                    res = String.Format("{0},ТЗ", res)
                End If
                res = String.Format("{0}{1}", res, Ro)
            End If


            Dim re As String = GetValue("KC", Nothing, "")
            If re.Length > 0 Then
                res = String.Format("{0} ЭМ", res)
                If Not EmQty Is Nothing Then
                    res = String.Format("{0},РасхЭММ", res)
                End If
                If Not EmAll Is Nothing Then
                    res = String.Format("{0},ЗПМ", res)
                End If
                If Not ZpmTz Is Nothing Then
                    res = String.Format("{0},ТЗМ", res)
                End If
                res = String.Format("{0}{1}", res, re)
            End If
            Dim ra As String = GetValue("KB", Nothing, "")
            If ra.Length > 0 Then
                res = String.Format("{0} МАТ", res)
                If Not MatQty Is Nothing Then
                    res = String.Format("{0},РасхМАТ", res)
                End If
                res = String.Format("{0}{1}", res, ra)
            End If

            res = String.Format("{0} )", res)

            Return res
        End Get

    End Property
End Class
