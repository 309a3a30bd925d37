' Turns the resource record held in XObject into one Tzr, Tzm, Mch or Mat element, chosen by
' RABMAT and, for wages, by TYPE_TRUD. Private properties supply the caption, worker grade,
' options, index code and price children, and most of them branch on
' GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ being "131083". Price values come from the
' CostLevel_Res element, which is looked up once and cached. IndexCode can add GIndexRes entries
' to the shared GrandSmeta.IndexesRes, so building elements also fills that list. Option Compare
' Text makes every string comparison here case-insensitive.
Option Compare Text
Imports System.Text.RegularExpressions
Public Class GRes
	Inherits GElement
	Public Sub New(ByVal Obj As XElement)
		MyBase.New()
		XObject = Obj
	End Sub
	''' <summary>
	''' Each read builds a new element. A read for a machine or material may add to
	''' GrandSmeta.IndexesRes through IndexCode. An embedded attribute value of Nothing leaves that
	''' attribute out, and a Nothing child is skipped.
	''' </summary>
	Public ReadOnly Property AsGrandXML As XElement
		Get
			'Тип ресурса
			Select Case GetValue("RABMAT", Nothing, "")
				Case "1" 'Зарплата
					' TYPE_TRUD "1" gives Tzr with a grade and a price child. Any other value
					' gives Tzm with no price.
					If GetValue("TYPE_TRUD", Nothing, "") = "1" Then
						Return <Tzr Caption=<%= TzrName %>
								   Code=<%= GetValue("TAB", Nothing, "") %>
								   Units=<%= GetValue("EDIZM_NAME", Nothing, "") %>
								   Quantity=<%= GetValue("RASHOD_BASE", Nothing, "") %>
								   WorkClass=<%= WorkClass %>><%= TzrPrice %></Tzr>
					Else
						Return <Tzm Caption=<%= GetValue("NAME", Nothing, "") %>
								   Code=<%= TzmCode %>
								   Units=<%= GetValue("EDIZM_NAME", Nothing, "") %>
								   Quantity=<%= GetValue("RASHOD_BASE", Nothing, "") %>/>
					End If
				Case "2" 'Машины
					Return <Mch Caption=<%= GetValue("NAME", Nothing, "") %>
							   Code=<%= GetValue("TAB", Nothing, "") %>
							   Units=<%= GetValue("EDIZM_NAME", Nothing, "") %>
							   Quantity=<%= GetValue("RASHOD_BASE", Nothing, "") %>
							   Options=<%= Options %>
							   IndexCode=<%= IndexCode %>><%= MchPrice %><%= Tzm2022 %></Mch>
				' Any RABMAT other than "1" or "2", including an empty one, is written as a
				' material.
				Case Else 'Материал
					Return <Mat Caption=<%= GetValue("NAME", Nothing, "") %>
							   Code=<%= GetValue("TAB", Nothing, "") %>
							   Units=<%= GetValue("EDIZM_NAME", Nothing, "") %>
							   Quantity=<%= GetValue("RASHOD_BASE", Nothing, "") %>
							   Options=<%= $"{NotCount} {Options}" %>
							   IndexCode=<%= IndexCode %>><%= MatPrice %></Mat>
			End Select
		End Get
	End Property

	ReadOnly Comment As String = ""
	Private ReadOnly Property NotCount As String
		Get
			If GetValue("UCH", Nothing, "") = "0" Then
				Return "Project NotCount"
			End If
			Return Nothing
		End Get
	End Property

	Private ReadOnly Property TzrPrice As XObject
		Get
			' This checks SmetaRUINDEX_SPOSOBRASCH_OBJ, not the member with the trailing
			' underscore used elsewhere.
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ = "11" Then
				Return <PriceCurr Value=<%= GetValue("BE", CostLevel_Res, "0") %>/>
			Else
				Return <PriceBase Value=<%= GetValue("BE", CostLevel_Res, "0") %>/>
			End If
		End Get
	End Property
	Private ReadOnly Property TzmCode As String
		Get
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then
				Return "2"
			End If
			Return GetValue("TAB", Nothing, "")
		End Get
	End Property

	Private ReadOnly Property TzrName As String
		Get
			' Exceptions, and a grade-less TAB for the average grade, drop through to the NAME caption.
			Try

				If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then
					' For TAB "3-2-45" the prefix is "3-2", giving "Инженер 4.5 категории" (the
					' decimal separator follows the current culture).
					Dim FullCode = Regex.Match(GetValue("TAB", Nothing, ""), "^\d-\d").Value
					Select Case FullCode
						Case Is = "3-1" : FullCode = "Техник"
						Case Is = "3-2" : FullCode = "Инженер"
						Case Is = "3-3" : FullCode = "Ведущий инженер"
						Case Is = "3-4" : FullCode = "Главный технолог"
						Case Else : FullCode = "Средний разряд работы"
					End Select
					If FullCode = "Средний разряд работы" Then
						If WorkClass Is Nothing Then Return GetValue("NAME", Nothing, "")
						Return $"{FullCode} {WorkClass}"
					End If
					If FullCode = "Техник" Or FullCode = "Инженер" Then
						Return $"{FullCode} {WorkClass} категории"
					End If
					Return FullCode
				End If
			Catch ex As Exception

			End Try
			Return GetValue("NAME", Nothing, "")
		End Get
	End Property

	Private ReadOnly Property WorkClass As String
		Get
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then
				' CDbl drops leading zeros: "045" becomes "45", which has two digits and so
				' becomes 4.5. A TAB that does not end in digits has no grade.
				Dim FullCode As String = Regex.Match(GetValue("TAB", Nothing, ""), "\d+$").Value
				If FullCode = "" Then Return Nothing
				FullCode = CStr(CDbl(FullCode))
				If FullCode.Length = 2 Then
					FullCode = CStr(CDbl(FullCode) / 10)
				End If
				Return FullCode
			End If
			Return Nothing
		End Get
	End Property

	Private ReadOnly Property Options As String
		Get
			' CLR_MA defaults to "1", so only an explicit other value forces a resource index.
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" AndAlso GetValue("CLR_MA", CostLevel_Res, "1") <> "1" Then
				Return "ForcedResIdx"
			End If
			Return Nothing
		End Get
	End Property
	Private ReadOnly Property IndexCode As String
		Get
			If Options = "ForcedResIdx" Then
				Dim NewItem = New GIndexRes(XObject)
				' The query is deferred, so First runs the search again. And evaluates all three
				' tests.
				Dim Collection = GrandSmeta.IndexesRes.Where(Function(Item) Item.EM = NewItem.EM And Item.MT = NewItem.MT And Item.Caption = NewItem.Caption)
				If Collection.FirstOrDefault Is Nothing Then
					' The first resource with a given EM, MT and Caption registers the entry.
					' Later matches reuse its code.
					GrandSmeta.IndexesRes.Add(NewItem)
					Return NewItem.IndexCode
				Else
					Return Collection.First.IndexCode
				End If
			End If
			Return Nothing
		End Get
	End Property

	Private ReadOnly Property MatPrice As XObject
		Get
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then
				' A forced index writes the base price. Otherwise the current price is written.
				If Options = "ForcedResIdx" Then
					Return <PriceBase Value=<%= GetValue("BB", CostLevel_Res, "0") %>/>
				Else
					Return <PriceCurr Value=<%= GetValue("BB", CostLevel_Res, "0") %>/>
				End If
			End If
			Return <PriceBase Value=<%= GetValue("BB", CostLevel_Res, "0") %>/>
		End Get
	End Property

	Private ReadOnly Property MchPrice As XObject
		Get
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then
				If Options = "ForcedResIdx" Then
					Return <PriceBase Value=<%= GetValue("BC", CostLevel_Res, "0") %>/>
				Else
					Return <PriceCurr Value=<%= GetValue("BC", CostLevel_Res, "0") %>/>
				End If
			ElseIf GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ = "7" Then
				Return <PriceCurr Value=<%= GetValue("BC", CostLevel_Res, "0") %> ZM=<%= GetValue("BD", CostLevel_Res, "0") %>/>
			End If
			Return <PriceBase Value=<%= GetValue("BC", CostLevel_Res, "0") %> ZM=<%= GetValue("BD", CostLevel_Res, "0") %>/>
		End Get
	End Property


	Private ReadOnly Property Tzm2022 As XObject
		Get
			If GrandSmeta.SmetaRUINDEX_SPOSOBRASCH_OBJ_ = "131083" Then
				' This is added beside MchPrice only for "131083", with its price also taken from
				' BD.
				Return <Tzm2022 WorkClass="0"
						   Quantity="1"
						   Price=<%= GetValue("BD", CostLevel_Res, "0") %>/>
			End If
			Return Nothing
		End Get
	End Property

	Dim _CostLevel_Res As XElement
	Private ReadOnly Property CostLevel_Res As XElement
		Get
			Try
				' If the element is missing, First throws and the exception is caught. The cache
				' then stays Nothing, and the lookup is retried on each read.
				If _CostLevel_Res Is Nothing Then
					_CostLevel_Res = XObject.Elements("ResourceCosts").Elements("CostLevel_Res").First
				End If
			Catch ex As Exception

			End Try
			Return _CostLevel_Res
		End Get
	End Property
End Class
