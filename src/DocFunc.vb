' Handles the document form's script events and holds the settings and cached objects that the
' rest of the class shares. Doc_Initialize adds context-menu items based on option flags, document
' type and user access. Doc_Activate adds details of the parent document to the form caption.
' Doc_Show links the cached row and header objects for a completion row and clears the reservation
' object. Option Compare Text makes every string comparison here case-insensitive, so the
' document-type checks match whatever the case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ScriptProxy.UIStrings
Imports Mellaria.SAF.ScriptProxy.safStrings
Imports System.Runtime.InteropServices

<ComVisible(True)>
<Guid("54BFAB09-BF37-4DD7-9CCB-9F5B24DD46B8")>
<ProgId("DocFunc_NET.DocFunc")>
<ClassInterface(ClassInterfaceType.AutoDual)>
  Partial Public Class DocFunc
    Inherits Object

  ''' <summary>
  ''' Public fields, which the class reads but never assigns in these methods, so they must be set
  ''' before any event handler below runs.
  ''' </summary>
  Public Doc As SAFSBEproxy
  Public DocData As ISAFObject
  Public SAFServer As ISAFServer
  ''' <summary>
  ''' Cached object references; Doc_Show sets the row, document-row and header objects for a
  ''' completion row.
  ''' </summary>
  Private _rowOB As ISAFObject
  Private _headerOB As ISAFObject
  Private _docRowOB As ISAFObject
  Private _exprOB As ISAFObject
  Private _isRoundedPrice As Boolean
  Private _docDateLimit As Integer
  Private _docDateLimitMin As Integer
  Private _isBrutoPrice As Boolean
  Private _isCampaignBrutoPrice As Boolean
  Private _IDPriceListCurrency As Integer
  Private _usePriceListCurrency As Boolean
  Private _priceListPriceCut As Decimal
  Private _withoutPriceCut As Boolean
  Private _quantityDiscount As Boolean
  Private _quantityDiscountPercent As Decimal
  Private _lastPriceListID As Integer
  Private _isCampaignPrice As Boolean
  Private _isCampaign As Boolean
  Private _useCampaignWarehouse As Boolean
  Private _usePriceList As Boolean
  Private _useTermDelivery As Boolean
  Private _useTermPayment As Boolean
  Private _useDiscounts As Boolean
  Private _useCompletionFill As Boolean
  Private _usePartsExplosion As Boolean
  Private _useRowTaxAmounts As Boolean
  Private _useRowTaxID As Boolean
  Private _useTaxID As Boolean
  Private _useGrossAmounts As Boolean
  Private _useClientCard As Boolean
  Private _storeRows As Boolean
  Private _findStockRes As Boolean
  Private _findBookedQuantity As Boolean
  Private _useBookings As Boolean
  Private _useNextRows As Boolean
  Private _useDRStockReserve As Boolean
  Private _useDRStockReserveRel As Boolean
  Private _fillDRStockReserveFIFO As Boolean
  Private _rowDeliveryDates As Boolean
  Private _doCompletionFill As Boolean
  Private _deleteCompletionRows As Boolean
  Private _deleteEmptyRows As Boolean
  Private _keepOldQuantity As Boolean
  Private _isOutGo As Boolean
  Private _adjustAmounts As Boolean
  Private _keepAmounts As Boolean
  Private _adjustRowDiscounts As Boolean
  Private _productionCost As Boolean
  Private _addNewByOld As Boolean
  Private _addNew As Boolean
  Private _fillReferenceNo As Boolean
  Private _registerFilterType As RegisterFilterEnum
  Private _useFactoring As Boolean
  Private _checkStockReserve As Boolean
  Private _checkProductionReserve As Boolean
  Private _checkSetReserve As Boolean
  Private _checkLotReserve As Boolean
  Private _checkCreditLimit As Boolean
  Private _checkMinQuantity As Boolean
  Private _createPreReservation As Boolean
  Private _stockResPreReservations As Boolean
  Private _checkCompanyMessage As Boolean
  Private _showCompanyMessage As Boolean
  Private _ignoreTaxMessage As Boolean
  Private _fillCost As Boolean
  Private _fillAmount As Boolean
  Private _amountFromSDOrder As Boolean
  Private _useIntrastat As Boolean
  Private _useInRegionFlow As Boolean
  Private _priceByOrderedQuantity As Boolean
  Private _altQInSeries As Boolean
  Private _kmdInfExists As Boolean
  Private _roundingQuantity As Integer
  Private _nestingLevel As Integer
  Private _needRefreshRow As Boolean
  Private _needRowRequery As Boolean
  Private _needRefreshHeader As Boolean
  Private _needRefreshBrowser As Boolean
  Private _needAdjustAmounts As Boolean
  Private _needAdjustAmountsAll As Boolean
  Private _needPriceRecompute As Boolean
  Private _isCompletionRow As Boolean
  Private _SAFConnect As ISAFConnect
  Private _userID As Integer
  Private _oldAmount As Decimal
  Private _oldBrutoAmount As Decimal
  Private _oldQuantity As Decimal
  Private _oldAltQuantity As Double
  Private _oldArticleID As Integer
  Private _oldDiscountPercent As Decimal
  Private _resOB As ISAFObject
  Private _resArticle As Integer
  Private _GRPriceListRel As ISAFObject
  Private _GRCPriceListRel As ISAFObject
  Private _useQPrices As Boolean
  Private _unitNodes As HashSet(Of Integer)
  Private _noUnitReplace As Boolean
  Private _isDDMovement As Boolean
  Private _rowTaxAmountsChecked As Boolean
  Private _existRowTaxAmounts As Boolean
  Private _exprParser As ExprParser
  Private _useAddArticles As Boolean
  Private _addArticlesForm As Integer
  Private _addArtFormAsDoc As Boolean
  Private _currencyChanged As Boolean
  Private _EURReady As Date
  Private _baseCurrencyID As Integer
  Private _refCurrencyID As Integer
  Private _refRate As Decimal

  ''' <summary>
  ''' Has no side effects and returns True on every call.
  ''' </summary>
  Public Function Doc_TestScript() As Boolean
    Return True
  End Function

  Public Function Doc_Activate() As Boolean
    ' In VB.NET a Static local in an instance method is kept per instance, so the form's caption
    ' is captured only once and later activations do not add a second suffix.
    Static sCaption As String = ""
    Dim sAddText, sPartnerName, sRefType, sSourceDocNo, sDocDate As String

    sAddText = ""

    ' If an error happens before the parent-row check, control jumps to ActivateExit and the
    ' method still returns True.
    On Error GoTo ActivateExit
    If _parentRowName <> "" Then

      ' If a parent field cannot be read, its assignment is skipped and the variable stays
      ' Nothing, which VB compares as equal to "", so that part is left out of the caption.
      On Error Resume Next

      sRefType = Doc.Parent("DocData").Field("GRDoctype.Code")
      sSourceDocNo = Doc.Parent("DocData").Field("SourceDocNo")
      sDocDate = Doc.Parent("DocData").Field("DocDate")
      sPartnerName = Doc.Parent("DocData").Field("CompanyName")
      ' The CompanyName field comes first; the name from the GRCompany relation is used only when
      ' it is empty.
      If sPartnerName = "" Then sPartnerName = Doc.Parent("DocData").Field("GRCompany.Name")

      ' The document-type code is translated from the local language to the session language
      ' before it is shown.
      If sRefType <> "" Then sAddText = SAFServer.Translate(sRefType, SAFLanguageEnum.saflangLocal, gSAFLanguage)

      ' Non-empty parts are joined with ", " in the order type, partner, date, source number; for
      ' example type "Order", partner "Acme", no date and source "42" give "Order, Acme, 42".
      If sPartnerName <> "" Then
        If sAddText <> "" Then
          sAddText = sAddText & ", " & sPartnerName
        Else
          sAddText = sPartnerName
        End If
      End If

      If sDocDate <> "" Then
        If sAddText <> "" Then
          sAddText = sAddText & ", " & sDocDate
        Else
          sAddText = sDocDate
        End If
      End If

      If sSourceDocNo <> "" Then
        If sAddText <> "" Then
          sAddText = sAddText & ", " & sSourceDocNo
        Else
          sAddText = sSourceDocNo
        End If
      End If

      If sCaption = "" Then
        sCaption = Doc.UIObject("_form_")("Caption")
      End If
      ' The stored original caption is always used as the base, so the text in brackets is
      ' replaced on each activation rather than added to.
      Doc.UIObject("_form_")("Caption") = sCaption & " (" & sAddText & ")"
    End If

ActivateExit:
    Return True
  End Function

  Public Function Doc_Initialize() As Boolean
    ' Discount items are added only when the row collection exists on this form.
    If _adjustRowDiscounts AndAlso Doc(_rowName) IsNot Nothing Then
      Doc.AddMenuItem(SStr(str_AmountDiscount), "@ComputePercentAmount", True, 2, 72, "")
      Doc.AddMenuItem(SStr(str_PricelistDiscount), "@ComputePercentPricelist", True, 3, 72, "")
    End If

    ' The production-cost item needs both the option and modify access for the current user on
    ' this document type.
    If _productionCost AndAlso _SAFConnect.GetAccess(_userID, "DOCUMENT", _docType, 0, SAFAccessEnum.SAFAccess_Modify, "") Then
      Doc.AddMenuItem(SStr(str_ProductionCosts), "@ComputeProductionCosts", False, 0, 0, "MD")
    End If

    If _useClientCard AndAlso Doc(_rowName) IsNot Nothing Then
      Doc.AddMenuItem(SStr(str_ClientCard), "@ClientCard", True, 3, 66, "")
    End If

    If _docType = "PDReceiptD" OrElse
      _docType = "PDOrder" OrElse
      _docType = "SDConsignmD" OrElse
      _docType = "SDOrder" Then

      Doc.AddMenuItem(SStr(str_mnuPrintPrePaymentInvoice), "@PrintAPInvoice", False, 0, 0, "")
    End If

    ' The empty-type guard skips the table-info lookup; register documents get the filter and
    ' archive items.
    If _docType <> "" AndAlso CBool(ParamsValue(SAFServer.TableInfos, _docType, "isRegister")) Then 'da ne bi pozivala za Orders
      Doc.AddMenuItem(SStr(str_mnuFilterUnused), "@FilterUnused", False, 0, 0, "")
      Doc.AddMenuItem(SStr(str_mnuArchiveRecords), "@ArchiveRecords", False, 0, 0, "")
    End If

    ' Lot entry is offered only on this document type when its store-row collection is present.
    If _docType = "SDConsignmD" AndAlso Doc("DDStoreDRow") IsNot Nothing Then
      Doc.AddMenuItem(SStr(str_mnuAddLots), "@Save_DRStockReserve", True, 0, 0, "")
    End If

    If _docType = "SDInvoice" Then
      Doc.AddMenuItem(SStr(str_mnuInterestNoteInfo), "@InterestNoteInfo", False, 0, 0, "")
    End If

    If _useAddArticles AndAlso Doc(_rowName) IsNot Nothing Then
      ' The last argument is "NA" when GetAccess returns 0 and "AE" otherwise, depending on the
      ' user's modify access.
      Doc.AddMenuItem(SStr(str_mnuAddArticles), "@ShowAddArticles", False, 0, 0, If(_SAFConnect.GetAccess(_SAFConnect.UserID, "DOCUMENT", _docType, 0, SAFAccessEnum.SAFAccess_Modify, "") = 0, "NA", "AE"))
    End If

    'GRArticle
    If _docType = "GRArticle" AndAlso Doc.Parent IsNot Nothing AndAlso Doc.Parent.Values("@SAF@AddArticlesRowName") <> "" Then
      ' The parent's row name is taken and then cleared, so it is used once: only the next article
      ' form initialized after the parent sets it gets the add-to-document item and the caption
      ' text in Doc_Activate.
      _parentRowName = Doc.Parent.Values("@SAF@AddArticlesRowName")
      Doc.Parent.Values("@SAF@AddArticlesRowName") = ""
      Doc.AddMenuItem(SStr(str_mnuAddArtToDocument), "@AddArtToDocument", False, 0, 0, "")
    End If

    ' The connection's database type is stored in the form values at each initialization.
    Doc.Values("DBType") = SAFServer.SAFConnect.DBType
    Return True
  End Function

  Public Function Doc_Show() As Boolean
    ' For a completion row, DocData is the row itself; its parent's parent is taken as the
    ' document row, and the header comes from the parent form's DocData.
    If _isCompletionRow Then
      _rowOB = DocData
      If _rowOB.Parent IsNot Nothing Then
        _docRowOB = _rowOB.Parent.Parent
      End If
      If Doc.Parent IsNot Nothing Then
        _headerOB = Doc.Parent("DocData")
      End If

    End If

    ' Stock-reserve relation data is filled only when the reference type matches.
    If _refType = "DRStockReserveRel" Then
      FillDRStockReserveRel()
    End If

    ' The cached reservation object is cleared on each show, so no earlier object carries over to
    ' the next display.
    _resOB = Nothing

    Return True
  End Function


End Class
