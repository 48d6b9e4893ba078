' Adds two checks to DocFunc for documents: a partner credit-limit check and a whole-number
' quantity check for units, plus a unit-conversion factor lookup. CheckCreditLimit reads the open
' document's DocData, sums that partner's open invoices on the server, and warns when the limit is
' exceeded. GetUnitRelation resets the shared _unitNodes set and then calls SearchNextUnit
' recursively over GRUnit links. SearchNextUnit multiplies the factors along the path it finds.
' Both lookups build their SQL by joining text with values and read forward-only or dynamic
' recordsets through SAFServer.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

Partial Public Class DocFunc

#Region "Public Types"
#End Region


#Region "Consts"
#End Region

#Region "Declarations"

#End Region

#Region "Private Methods"
	''' <summary>
	''' Returns False only when the limit is exceeded and the user declines to save, or when
	''' pAskSave is False. It returns True when checking is switched off, the limit is zero or the
	''' sum query returns no row.
	''' </summary>
	Private Function CheckCreditLimit(Optional ByVal pAskSave As Boolean = False) As Boolean

		Dim vCreditLimit As Decimal
		Dim vIDPartner As Integer
		Dim vPartnerCode As String = ""
		Dim vPartnerFieldName As String = ""

		Dim vUnpostedAmount As Decimal
		Dim vDocAmount As Decimal
		Dim vOldAmount As Decimal

		Dim vDocData As SAFTypeLibNET.ISAFObject

		Dim vRS As SAFTypeLibNET.ISAFObject
		Dim vRSE As SAFTypeLibNET.ISAFObject
		Dim vRSDoc As SAFTypeLibNET.ISAFObject

		If _checkCreditLimit Then
			vDocData = DocData

			vCreditLimit = vDocData.Field("GRCompany.CreditLimit")
			vIDPartner = vDocData.Field("IDGRCompany")
			vPartnerCode = vDocData.Field("GRCompany.Code")
			vPartnerFieldName = "IDGRCompany"

			' A zero company limit means none is set, so the partner's own limit, ID and code are
			' used instead.
			If vCreditLimit = 0 Then
				vCreditLimit = vDocData.Field("Partner.CreditLimit")
				vIDPartner = vDocData.Field("IDPartner")
				vPartnerCode = vDocData.Field("Partner.Code")
				vPartnerFieldName = "IDPartner"
			End If

			If (vCreditLimit <> 0) Then

				Doc.StatusMsg(UIStrings.SStr(UIStrings.safStrings.str_FindingCreditLimit))

				' vRS sums the base totals of the partner's invoices whose state is not 'F'. vRSE
				' sums the voucher rows created from those same invoices, and that sum is later
				' subtracted to get the open exposure.
				vRS = SAFServer.InitObject("SELECT Sum(TotalAmountBase) AS Amount FROM GDocument WHERE " & vPartnerFieldName & " = " & vIDPartner & " AND RefType = 'SDInvoice' AND DocState <> 'F'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)

				vRSE = SAFServer.InitObject("SELECT Sum(B.AmountBase) AS Amount FROM GDocument A INNER JOIN VDVoucherRow B ON A.ID = B.IDSourceDoc WHERE A." & vPartnerFieldName & " = " & vIDPartner & " AND A.RefType = 'SDInvoice' AND A.DocState <> 'F'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safForwardOnly)

				Doc.StatusMsg("")

				If Not (vRS.EOF) Then
					vUnpostedAmount = CRound(vRS.Field("Amount"), 2)

					' A nonzero exchange rate converts TotalAmount to base currency, so it can be
					' compared with the base-currency sums.
					If vDocData.Field("ExchangeRate") <> 0 Then
						vDocAmount = ConvertWithRates(vDocData.Field("TotalAmount"), vDocData.Field("ExchangeRate"), 0, False, False)
					Else
						vDocAmount = vDocData.Field("TotalAmount")
					End If

					' A saved document's stored amount is already in the sum, so only the change
					' is added. For example, a sum of 5000, a stored 1000 and a new total of 1200
					' give 5200.
					If vDocData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttrSaved) Then
						vRSDoc = SAFServer.InitObject("SELECT TotalAmountBase FROM GDocument WHERE ID = " & CInt(vDocData.Field("ID")), , , , SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
						vOldAmount = vRSDoc.Field("TotalAmountBase")
					End If

					vUnpostedAmount = vUnpostedAmount + (vDocAmount - vOldAmount)

					' Exposure is the unposted total minus the voucher amount. For example, 5200 -
					' 1500 = 3700, which is over a limit of 3000.
					If vUnpostedAmount - vRSE.Field("Amount") > vCreditLimit Then
						' If the user answers Yes, the exceeded limit is written to the document
						' log and the function goes on to return True.
						If pAskSave Then
							If Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_CreditLimitExceeded, vPartnerCode, Format(vUnpostedAmount - vRSE.Field("Amount"), ".00"), Format(vCreditLimit, ".00")) & vbCrLf & UIStrings.SStr(UIStrings.safStrings.str_SaveDocument), SAFTypeLibNET.SAFMsgBoxStyle.vbYesNo, "", Nothing) = SAFTypeLibNET.SAFMsgBoxResult.vbNo Then
								Return False
							Else
								_SAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.logChange, _docType, vDocData.Field("ID"), UIStrings.SStr(UIStrings.safStrings.str_CreditLimitExceeded, vPartnerCode, Format(vUnpostedAmount - vRSE.Field("Amount"), ".00"), Format(vCreditLimit, ".00")) & vbCrLf, "", 0)
							End If
						Else
							Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_CreditLimitExceeded, vPartnerCode, Format(vUnpostedAmount - vRSE.Field("Amount"), ".00"), Format(vCreditLimit, ".00")), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", Nothing)
							Return False
						End If

					End If
				End If
			End If

			vDocData = Nothing
		End If

		Return True

	End Function

	''' <summary>
	''' Only warns and never changes the quantity. Any error while reading fields jumps to ERR_VAL
	''' and ends the check silently.
	''' </summary>
	Private Sub CheckWholeNumber(ByRef pOB As SAFTypeLibNET.ISAFObject)

		On Error GoTo ERR_VAL
		With pOB
			'NT-2498 SAF DocFunc.CheckWholeNumber() upravena 2015608 - tisk Code ze za GRUnit.Code
			If .Field("GRUnit.WholeNumber") Then
				If .Field("Quantity") <> Int(.Field("Quantity")) Then
					Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_WholeNumberRequired, .Field("GRUnit.Code")), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", Nothing)
				End If
			' If the row's own unit is not whole-number, the default unit is checked against
			' BaseQuantity instead. Its relation name is made by replacing "IDGRUnit" with
			' "GRUnit" in _defaultUnit.
			ElseIf .Field(Replace(_defaultUnit, "IDGRUnit", "GRUnit", , , CompareMethod.Text) & ".WholeNumber") Then
				If .Field("BaseQuantity") <> Int(.Field("BaseQuantity")) Then
					Doc.MsgBox(UIStrings.SStr(UIStrings.safStrings.str_WholeNumberRequired, .Field(Replace(_defaultUnit, "IDGRUnit", "GRUnit", , , CompareMethod.Text) & ".Code")), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", Nothing)
				End If
			End If
		End With

ERR_VAL:

	End Sub

	''' <summary>
	''' Returns 1 when either ID is zero, when the IDs are equal or when no path between the units
	''' is found.
	''' </summary>
	Private Function GetUnitRelation(ByVal pIDSource As Integer, ByVal pIDTarget As Integer) As Decimal
		Dim vRelation As Decimal
		Dim vRelationTmp As Decimal
		vRelation = 1

		If pIDSource = 0 OrElse pIDTarget = 0 OrElse pIDSource = pIDTarget Then
			Return 1
		End If

		If Not (_unitNodes Is Nothing) Then
			_unitNodes.Clear()
		Else
			_unitNodes = New HashSet(Of Integer)
		End If

		vRelationTmp = 1

		If SearchNextUnit(pIDSource, pIDTarget, vRelationTmp) Then
			vRelation = vRelationTmp
		End If
		Return vRelation

	End Function

	''' <summary>
	''' Runs a depth-first search over GRUnit. Each unit points to IDFirst with a Relation, so a
	''' step up multiplies by Relation and a step down divides by it. A zero Relation counts as 1,
	''' and _unitNodes stops any unit from being visited twice.
	''' </summary>
	Private Function SearchNextUnit(ByVal pIDSource As Integer, ByVal pIDTarget As Integer, ByRef pRelation As Decimal) As Boolean

		Dim vRS As SAFTypeLibNET.ISAFObject
		Dim vIDFirst As Integer
		Dim vRelationTmp As Decimal

		_unitNodes.Add(pIDSource)

		If pIDSource = pIDTarget Then
			Return True
		End If

		vRS = SAFServer.InitObject("SELECT ID, IDFirst, Relation FROM GRUnit WHERE ID = " & pIDSource, , , , SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
		With vRS
			If Not (.EOF) Then
				vIDFirst = .Field("IDFirst")
				' No parent unit exists, so the search falls through to the downward lookups.
				If vIDFirst = 0 Then
					'nemohutelné, další typ jednotky neexistuje
				ElseIf (vIDFirst = pIDTarget) Then
					pRelation = pRelation * IIf(.Field("Relation") = 0, 1, .Field("Relation"))
					Return True
				ElseIf Not (_unitNodes.Contains(vIDFirst)) Then
					' For example, a box whose IDFirst is a pack with Relation 10, and a pack that
					' links to a piece with Relation 12, give a factor of 120.
					vRelationTmp = IIf(.Field("Relation") = 0, 1, .Field("Relation"))
					If SearchNextUnit(vIDFirst, pIDTarget, vRelationTmp) Then
						pRelation = pRelation * IIf(vRelationTmp = 0, 1, vRelationTmp)
						Return True
					End If
				End If
			End If
		End With

		' If the target hangs directly under the source, the step goes downward, so the factor is
		' divided by the target's Relation.
		vRS = SAFServer.InitObject("SELECT ID, IDFirst, Relation FROM GRUnit WHERE ID = " & pIDTarget & " AND IDFirst = " & pIDSource, , , , SAFTypeLibNET.SAFRecordSetType.safForwardOnly)
		If Not (vRS.EOF) Then
			pRelation = pRelation / IIf(vRS.Field("Relation") = 0, 1, vRS.Field("Relation"))
			Return True
		End If

		vRS = SAFServer.InitObject("SELECT ID, IDFirst, Relation FROM GRUnit WHERE IDFirst = " & pIDSource, , , , SAFTypeLibNET.SAFRecordSetType.safDynamic)
		With vRS
			' The loop ends at the end of the recordset, because a found path returns straight
			' away.
			Do Until .EOF Or (SearchNextUnit = True)
				If Not (_unitNodes.Contains(.Field("ID"))) Then
					vRelationTmp = 1 / IIf(.Field("Relation") = 0, 1, .Field("Relation"))
					If SearchNextUnit(.Field("ID"), pIDTarget, vRelationTmp) Then
						pRelation = pRelation * IIf(vRelationTmp = 0, 1, vRelationTmp)
						Return True
					End If
				End If
				.NextRec()
			Loop
		End With

		Return False

	End Function

#End Region

#Region " Properties Variables "

	Private n As String

	Private d As String

#End Region

End Class
