' Initializes a document handler for whatever record type it is attached to. The handler reads the
' server connection, the user's options and the company-wide options, fills the localized
' code/label value lists, and sets the field names and behaviour flags that the rest of the
' partial class reads. It starts from defaults and overrides them in one large Select Case on the
' record type. Row types take their header from the parent document, and dictionary types fill
' their lists from the server's table catalogue. Option Compare Text makes every string comparison
' here case-insensitive, including Select Case, Like and the company message match, so "sddorder"
' would still hit the "SDOrder" branch.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Partial Public Class DocFunc
  Public Sub Create()
    ' Any failing call is skipped and execution goes on with the next line, so a field whose
    ' assignment fails keeps its earlier value. For example, if Doc.Parent cannot return "DocData"
    ' in a row branch, _headerOB stays the DocData set below.
    On Error Resume Next
    _SAFConnect = SAFServer.SAFConnect
    gSAFLanguage = SAFServer.Attributes(SAFServerAttributeEnum.Sat_DefSAFLanguage)
    _userID = _SAFConnect.UserID
    ' _refType starts equal to the document type. The DDOrder, SDExpenseD, DDProduction and
    ' GDDPurchase branches point it at a related type and set _docName at the same time.
    _docType = DocData.SAFType
    _refType = _docType
    _rowName = SAFServFunctions.GetRowName(_docType)
    ' Header defaults to this record itself; the row branches below replace it with the parent
    ' document's data.
    _headerOB = DocData
    ' These are defaults for every type. Branches replace individual names, often with "@No…" or
    ' "@…" names, so code that looks fields up by these variables reaches a different field for
    ' that type.
    _deleteEmptyRows = True
    _useDiscounts = False
    _fillAmount = True
    _priceListField = "IDGRPriceList"
    _priceListSuffix = ""
    _unitPriceField = "UnitPrice"
    _baseUnitPriceField = "BaseUnitPrice"
    _IDGRPriceListField = "IDGRPriceList"
    _IDGRCPriceListField = "IDGRCPriceList"
    _grossAmountField = "@GrossAmount"
    _priceField = "@NoPrice"
    _discountPercentField = "@NoDiscountPercent"
    _articleIDName = "IDGRArticle"
    _storeIDName = "IDDRStore"
    _depIDName = "IDGRDepartment"
    _projIDName = "IDGRProject"
    _workerIDName = "IDWorker"
    _GARegIDName = "IDGARegister"
    _GBRegIDName = "IDGBRegister"
    _costFieldName = "Cost"
    _defaultUnit = "GRArticle.IDGRUnit"
    _compTypeName = "CompletionType"
    ' The row-name check runs before the type switch, so a DDStoreDRow document starts with store
    ' rows and cost filling already on, and a CADocRow document takes its default unit from the
    ' capital assets table instead of the article table.
    If _rowName = "DDStoreDRow" Then
      _storeRows = True
      _fillCost = True
    ElseIf _rowName = "CADocRow" Then
      _defaultUnit = "CRCapitalAssets.IDGRUnit"
    End If
    ' Each value list gets code/label pairs with labels localized through SStr. The list name is
    ' prefixed with the row name, so each document's row grid gets its own completion-type list.
    With Doc.ValueLists(_rowName & ".CompletionType")
      .Add("", "", 0)
      .Add("C", SStr(safStrings.str_Set), 0)
      .Add("D", SStr(safStrings.str_Particular), 0)
    End With
    With Doc.ValueLists("ArticleType")
      .Add("G", SStr(safStrings.str_ArticleType_Item), 0)
      .Add("P", SStr(safStrings.str_ArticleType_Production), 0)
      .Add("S", SStr(safStrings.str_ArticleType_Service), 0)
    End With
    With Doc.ValueLists(_rowName & ".ArticleType")
      .Add("G", SStr(safStrings.str_ArticleType_Item), 0)
      .Add("P", SStr(safStrings.str_ArticleType_Production), 0)
      .Add("S", SStr(safStrings.str_ArticleType_Service), 0)
    End With
    ' GDDraft and GDDPurchase later clear this list and refill it with accept/reject codes.
    With Doc.ValueLists("DocState")
      .Add("", "", 0)
      .Add("H", SStr(safStrings.str_DocState_Partial), 0)
      .Add("P", SStr(safStrings.str_DocState_Printed), 0)
      .Add("F", SStr(safStrings.str_DocState_Finished), 0)
    End With
    ' The "N" code has an empty label, so that state shows as blank.
    With Doc.ValueLists("BookState")
      .Add("N", "", 0)
      .Add("S", SStr(safStrings.str_BookState_MissingBookingAlgorithms), 0)
      .Add("DE", SStr(safStrings.str_BookState_ErrorSavingDoc), 0)
      .Add("IE", SStr(safStrings.str_BookState_InvalidBookingAlgorithm), 0)
      .Add("BE", SStr(safStrings.str_BookState_DocIsEdited), 0)
      .Add("CE", SStr(safStrings.str_BookState_CreationError), 0)
      .Add("SE", SStr(safStrings.str_BookState_ErrorBooking), 0)
      .Add("NE", SStr(safStrings.str_BookState_NoBooking), 0)
      .Add("OK", SStr(safStrings.str_BookState_Booked), 0)
    End With
    With Doc.ValueLists("UsePackage")
      .Add("", "", 0)
      .Add("Y", SStr(safStrings.str_Yes), 0)
      .Add("N", SStr(safStrings.str_No), 0)
    End With
    With Doc.ValueLists("Record_State")
      .Add("", "", 0)
      .Add("A", SStr(safStrings.str_RecordState_Archived), 0)
    End With
    _useRowTaxID = True
    _useTaxID = True
    ' The stored rounding value is remapped: an unset option (0) becomes -1, any negative option
    ' becomes 0, and a positive value stays as read. For example, 3 stays 3 and -2 becomes 0.
    _roundingQuantity = _SAFConnect.GetUserOption(_userID, "GDocument", "RoundingQuantity", 0, False)
    If _roundingQuantity = 0 Then
      _roundingQuantity = -1
    ElseIf _roundingQuantity < 0 Then
      _roundingQuantity = 0
    End If
    _usePriceListCurrency = CBool(_SAFConnect.GetUserOption(_userID, "GDocument", "ConvertPriceListCurrency", False, False))
    ' User options are read as user, section, key, default. Values that are used as flags are
    ' converted with CBool or compared with zero.
    _altQInSeries = CBool(_SAFConnect.GetUserOption(_userID, "DRStore", "UseAltQuantityInSeries", 0, False))
    _createPreReservation = _SAFConnect.GetUserOption(_userID, _docType, "CreatePreReservation", 0, False)
    ' The default here is -1, so if the option is unset the result is True; only an explicit 0
    ' turns it off.
    _stockResPreReservations = CInt(_SAFConnect.GetUserOption(_userID, "DRStore", "StockReservePreReservation", -1, False)) <> 0
    _usePartsExplosion = _SAFConnect.GetUserOption(_userID, _docType, "UsePartsExplosion", False, False)
    _useBookings = _SAFConnect.GetUserOption(_userID, "SDOrder", "UseBookedOrder", 0, False)
    _addArticlesForm = _SAFConnect.GetUserOption(_userID, "GRArticle", "ProductAddForm", 0, False)
    _addArtFormAsDoc = CBool(_SAFConnect.GetUserOption(_userID, "GRArticle", "ProductAddForm.ShowAsDocument", False, False))
    ' These options pass 0 instead of the user ID, so they are read at company level rather than
    ' per user.
    _currencyChanged = _SAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)
    ' The stored number is taken as an OLE Automation date. The default 0 yields the OLE
    ' Automation base date, not Nothing.
    _EURReady = Date.FromOADate(CDec(_SAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0, False)))
    _baseCurrencyID = _SAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
    _refCurrencyID = _SAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)
    ' Rate of the reference currency on today's date, taken once at creation; it is not refreshed
    ' if the session passes midnight.
    _refRate = SAFServFunctions.CurRate(_SAFConnect, _refCurrencyID, Today)
    _kmdInfExists = DocData.Fields.Exists("KMDInf")
    ' Default register filter. The purchase, sales, movement and row branches narrow it to
    ' incoming, outgoing or active registers.
    _registerFilterType = RegisterFilterEnum.SHOW_ALL
    ' Each branch switches on the features its document type uses. A flag a branch does not set
    ' keeps the value it had before this call.
    Select Case _docType
      Case "GUDocument"
        _adjustAmounts = True
        _adjustRowDiscounts = True
        _useDiscounts = True
        _isOutGo = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _findStockRes = True
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        ' The extra-articles form is offered only when the user's ProductAddForm option is
        ' non-zero.
        _useAddArticles = _addArticlesForm <> 0
      ' These document types have no row tax ID and no price list, and they use the
      ' "@CompletionType" name for the completion field.
      Case "WDAccount", "WDHoldback", "WDPayout"
        _adjustAmounts = True
        _useRowTaxID = False
        _priceListField = "@NoGRPriceList"
        _IDGRPriceListField = "@NoIDGRPriceList"
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _compTypeName = "@CompletionType"
      Case "PDOrder", "PDSupply"
        _adjustAmounts = True
        _useCompletionFill = True
        _adjustRowDiscounts = True
        _useDiscounts = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _useIntrastat = True
        _useInRegionFlow = True
        _fillReferenceNo = True
        _findStockRes = True
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_IN
      ' A DDOrder is handled as an internal PDOrder: it fills cost from the Amount field instead
      ' of filling amounts, and takes part in stock movement handling.
      Case "DDOrder"
        _refType = "PDOrder"
        _docName = _docType
        _fillCost = True
        _costFieldName = "Amount"
        _fillAmount = False
        _findStockRes = True
        _isDDMovement = True
        _priceListField = "@NoPriceList"
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _adjustAmounts = True
        _useCompletionFill = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_ACTIVE
      ' Sales orders and supplies use the real Price, DiscountPercent and GrossAmount fields
      ' instead of the "@No…" defaults. Only SDOrder adds factoring.
      Case "SDOrder", "SDSupply"
        _adjustAmounts = True
        _adjustRowDiscounts = True
        _useDiscounts = True
        _useCompletionFill = True
        _isOutGo = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _findStockRes = True
        _useClientCard = True
        _useIntrastat = True
        _useInRegionFlow = True
        _checkCompanyMessage = True
        _fillReferenceNo = True
        _findBookedQuantity = True
        _useGrossAmounts = True
        _priceField = "Price"
        _discountPercentField = "DiscountPercent"
        _grossAmountField = "GrossAmount"
        If _docType = "SDOrder" Then
          _useFactoring = True
        End If
        ' The credit limit check is read under the document's own type, so SDOrder and SDSupply
        ' can be set apart.
        _checkCreditLimit = _SAFConnect.GetUserOption(_userID, _docType, "CheckCreditLimit", 0, False)
        _useCampaignWarehouse = _SAFConnect.GetUserOption(_userID, "DRStore", "UseCampaignStock", 0, False)
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_OUT
      ' DealState labels depend on the type. The blank code names the normal state and "P" a
      ' prepayment or pre-reservation.
      Case "PDInvoice"
        With Doc.ValueLists("DealState")
          .Add("", SStr(safStrings.str_DealState_PurchaseInvoice), 0)
          .Add("P", SStr(safStrings.str_DealState_PrePayment), 0)
        End With
        _adjustAmounts = True
        _useCompletionFill = True
        _adjustRowDiscounts = True
        _useDiscounts = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _useIntrastat = True
        _useInRegionFlow = True
        _fillReferenceNo = True
        ' Whether amounts are kept when the article changes is a per-user option of this type
        ' only.
        _keepAmounts = _SAFConnect.GetUserOption(_userID, "PDInvoice", "KeepSumOnChangeArticle", 0, False)
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_IN
      Case "SDInvoice"
        With Doc.ValueLists("DealState")
          .Add("", SStr(safStrings.str_DealState_SalesInvoice), 0)
          .Add("P", SStr(safStrings.str_DealState_PrePayment), 0)
        End With
        _checkCompanyMessage = True
        _adjustAmounts = True
        _adjustRowDiscounts = True
        _useCompletionFill = True
        _useDiscounts = True
        _isOutGo = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _useClientCard = True
        _useIntrastat = True
        _useInRegionFlow = True
        _useGrossAmounts = True
        _fillReferenceNo = True
        _findStockRes = True
        _useFactoring = True
        _priceField = "Price"
        _discountPercentField = "DiscountPercent"
        _grossAmountField = "GrossAmount"
        _keepAmounts = _SAFConnect.GetUserOption(_userID, "SDInvoice", "KeepSumOnChangeArticle", 0, False)
        _checkCreditLimit = _SAFConnect.GetUserOption(_userID, _docType, "CheckCreditLimit", 0, False)
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_OUT
      ' The receipt posts into the receiver store and reserves stock through DRStockReserve.
      Case "PDReceiptD"
        With Doc.ValueLists("DealState")
          .Add("", SStr(safStrings.str_DealState_Receipt), 0)
          .Add("P", SStr(safStrings.str_DealState_PreReservation), 0)
        End With
        _productionCost = True
        _adjustAmounts = True
        _storeIDName = "IDReceiverStore"
        _useDRStockReserve = True
        _DRStockResName = "DRStockReserve"
        _useCompletionFill = True
        _adjustRowDiscounts = True
        _useDiscounts = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _findStockRes = True
        _useIntrastat = True
        _useInRegionFlow = True
        ' The stock, production and lot checks are read from the SDConsignmD section for every
        ' type that uses them, so one user setting governs receipts, shipments, movements and
        ' store rows. Lot checking defaults to on.
        _checkStockReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckStockReserve", 0, False)
        _checkProductionReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckProductionBalance", 0, False)
        _checkLotReserve = CInt(_SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckLotReserve", 1, False)) <> 0
        ' The flag named for SDOrder is filled from the "AmountFromPDOrder" option of PDReceiptD.
        _amountFromSDOrder = _SAFConnect.GetUserOption(_userID, "PDReceiptD", "AmountFromPDOrder", 0, False)
        _fillReferenceNo = True
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_IN
      ' Both types share the shipment set-up below. Only SDConsignmD gets the client-facing
      ' features in the Else part; SDExpenseD is only relabelled as an SDConsignmD reference.
      Case "SDConsignmD", "SDExpenseD"
        If _docType = "SDExpenseD" Then
          _refType = "SDConsignmD"
          _docName = _docType
        Else
          _adjustRowDiscounts = True
          _checkCompanyMessage = True
          _useClientCard = True
          _useIntrastat = True
          _useInRegionFlow = True
          _rowDeliveryDates = True
          _useTermDelivery = True
          _useTermPayment = True
          _useGrossAmounts = True
          _fillReferenceNo = True
          _findBookedQuantity = True
          _grossAmountField = "GrossAmount"
          _useCampaignWarehouse = _SAFConnect.GetUserOption(_userID, "DRStore", "UseCampaignStock", 0, False)
          _useFactoring = True
        End If
        ' Only SDConsignmD and SDExpenseD add the "R" reservation state.
        With Doc.ValueLists("DealState")
          If _docType = "SDExpenseD" Then
            .Add("", SStr(safStrings.str_DealState_Expense), 0)
          Else
            .Add("", SStr(safStrings.str_DealState_Shipment), 0)
          End If
          .Add("P", SStr(safStrings.str_DealState_PreReservation), 0)
          .Add("R", SStr(safStrings.str_DealState_Reservation), 0)
        End With
        _productionCost = True
        _adjustAmounts = True
        ' Outgoing stock documents take the sender store and reserve through DRStockReserveRel.
        ' Receipts and movements use the receiver store and DRStockReserve.
        _storeIDName = "IDSenderStore"
        _useDRStockReserveRel = True
        _DRStockResName = "DRStockReserveRel"
        _useDiscounts = True
        _useCompletionFill = True
        _findStockRes = True
        _isOutGo = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _priceField = "Price"
        _discountPercentField = "DiscountPercent"
        _checkStockReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckStockReserve", 0, False)
        _checkProductionReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckProductionBalance", 0, False)
        _checkLotReserve = CInt(_SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckLotReserve", 1, False)) <> 0
        _checkCreditLimit = _SAFConnect.GetUserOption(_userID, _docType, "CheckCreditLimit", 0, False)
        _amountFromSDOrder = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "AmountFromSDOrder", 0, False)
        _checkMinQuantity = _SAFConnect.GetUserOption(_userID, "GRArticle", "MinQuantityMessage", 0, False)
        _priceByOrderedQuantity = _SAFConnect.GetUserOption(_userID, "DRStore", "PriceByOrderedQuantity", 0, False)
        _fillDRStockReserveFIFO = _SAFConnect.GetUserOption(_userID, "DRStore", "FillDRStockReserveFifo", 0, False)
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_OUT
      ' Both types use the receiver store and have no price list fields. They differ in the
      ' reserve table they use and the completion codes they show.
      Case "DDMovement", "DDProduction"
        If _docType = "DDProduction" Then
          _refType = "DDMovement"
          _docName = _docType
          ' Production replaces the row completion list built above with its own codes, so the
          ' labels for "C" and "D" no longer apply to this type.
          With Doc.ValueLists(_rowName & ".CompletionType")
            .Clear()
            .Add("", "", 0)
            .Add("P", SStr(safStrings.str_Set), 0)
            .Add("A", SStr(safStrings.str_Particular), 0)
            .Add("R", SStr(safStrings.str_ReversedSet), 0)
          End With
          _DRStockResName = "DRStockReserve"
          _useDRStockReserve = True
        Else
          _DRStockResName = "DRStockReserveRel"
          _useDRStockReserveRel = True
          ' FIFO filling of the reserve table applies to movements only, not to production.
          _fillDRStockReserveFIFO = _SAFConnect.GetUserOption(_userID, "DRStore", "FillDRStockReserveFifo", 0, False)
        End If
        With Doc.ValueLists("DealState")
          If _docType = "DDProduction" Then
            .Add("", SStr(safStrings.str_DealState_Assembly), 0)
          Else
            .Add("", SStr(safStrings.str_DealState_Movement), 0)
          End If
          .Add("P", SStr(safStrings.str_DealState_PreReservation), 0)
        End With
        _productionCost = True
        _adjustAmounts = True
        _findStockRes = True
        _isDDMovement = True
        _useCompletionFill = True
        _storeIDName = "IDReceiverStore"
        _priceListField = "@NoPriceList"
        _IDGRPriceListField = "@NoIDGRPriceList"
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _checkStockReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckStockReserve", 0, False)
        _checkProductionReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckProductionBalance", 0, False)
        _checkLotReserve = CInt(_SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckLotReserve", 1, False)) <> 0
        _useAddArticles = _addArticlesForm <> 0
        _registerFilterType = RegisterFilterEnum.SHOW_ACTIVE
      ' Rebuilding reads the sender side of each article, store, department, project, worker and
      ' register; the other CD types read the receiver side.
      Case "CDReceipts", "CDRebuilding", "CDMovement", "CDConsumption", "CDAmortizing"
        If _docType = "CDRebuilding" Then
          _articleIDName = "IDSenderArticle"
          _storeIDName = "IDSenderStore"
          _depIDName = "IDSenderDepartment"
          _projIDName = "IDSenderProject"
          _workerIDName = "IDSenderWorker"
          _GARegIDName = "IDSenderGARegister"
          _GBRegIDName = "IDSenderGBRegister"
        Else
          _articleIDName = "IDReceiverArticle"
          _storeIDName = "IDReceiverStore"
          _depIDName = "IDReceiverDepartment"
          _projIDName = "IDReceiverProject"
          _workerIDName = "IDReceiverWorker"
          _GARegIDName = "IDReceiverGARegister"
          _GBRegIDName = "IDReceiverGBRegister"
        End If
        _useCompletionFill = False
        _priceListField = "@NoGRPriceList"
        _compTypeName = "@CompletionType"
        _unitPriceField = "@NoUnitPrice"
        _baseUnitPriceField = "@NoBaseUnitPrice"
        _IDGRPriceListField = "@NoIDGRPriceList"
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _adjustAmounts = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        ' Empty rows are kept for these types because _deleteEmptyRows is turned off.
        _deleteEmptyRows = False
      Case "BDBookingO", "BDBookingRep", "VDBalanceDoc", "DDCostInvD", "GDContract"
        _useCompletionFill = False
        _priceListField = "@NoGRPriceList"
        ' GDContract keeps the IDGRPriceList field name; the other four switch it to
        ' "@NoIDGRPriceList".
        If _docType <> "GDContract" Then _IDGRPriceListField = "@NoIDGRPriceList"
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        _compTypeName = "@CompletionType"
        _adjustAmounts = True
        ' Of these types, only DDCostInvD still deletes empty rows.
        If _docType <> "DDCostInvD" Then
          _deleteEmptyRows = False
        End If
      Case "GDDraft", "GDDPurchase"
        ' Drafts replace the general document states with not-accepted, accepted and rejected
        ' states.
        With Doc.ValueLists("DocState")
          .Clear()
          .Add("", SStr(safStrings.str_DocState_NotAccepted), 0)
          .Add("A", SStr(safStrings.str_DocState_Accepted), 0)
          .Add("R", SStr(safStrings.str_DocState_Rejected), 0)
        End With
        _adjustAmounts = True
        _useCompletionFill = True
        _adjustRowDiscounts = True
        _useDiscounts = True
        _rowDeliveryDates = True
        _useTermDelivery = True
        _useTermPayment = True
        _useRowTaxAmounts = True
        _usePriceList = True
        _useIntrastat = True
        _useInRegionFlow = True
        _fillReferenceNo = True
        _registerFilterType = RegisterFilterEnum.SHOW_IN
        _IDGRCPriceListField = "@NoIDGRCPriceList"
        ' A purchase draft is an extension of GDDraft: it adds stock reservation lookup and the
        ' option to keep amounts.
        If _docType = "GDDPurchase" Then
          _findStockRes = True
          _refType = "GDDraft"
          _docName = _docType
          _keepAmounts = _SAFConnect.GetUserOption(_userID, "GDDPurchase", "KeepSumOnChangeArticle", 0, False)
        End If
      ' For row documents, _rowOB is this record, _docRowOB is two parent levels up, and _headerOB
      ' is the parent document's data. Most header-dependent choices below depend on this lookup
      ' working.
      Case "DDStoreDRow"
        _rowOB = DocData
        _docRowOB = _rowOB.Parent.Parent
        _headerOB = Doc.Parent("DocData")
        _isCompletionRow = True
        _priceListField = "@IDGRPriceList"
        ' Discounts and price lists apply to store rows only when the header is not a production
        ' or movement document.
        If _headerOB.SAFType <> "DDProduction" AndAlso _headerOB.SAFType <> "DDMovement" Then
          _useDiscounts = True
          _usePriceList = True
        End If
        ' The filter is set in stages and the last one wins: active by default, incoming when the
        ' header refers to a receipt, and outgoing when the header is a shipment or expense.
        _registerFilterType = RegisterFilterEnum.SHOW_ACTIVE
        _findStockRes = True
        If CStr(_headerOB.Field("RefType")) = "PDReceiptD" Then
          _storeIDName = "IDReceiverStore"
          _DRStockResName = "DRStockReserve"
          _useDRStockReserve = True
          _registerFilterType = RegisterFilterEnum.SHOW_IN
        Else
          _storeIDName = "IDSenderStore"
          _DRStockResName = "DRStockReserveRel"
          _useDRStockReserveRel = True
        End If
        If _headerOB.SAFType = "SDConsignmD" OrElse _headerOB.SAFType = "SDExpenseD" Then
          _isOutGo = True
          _registerFilterType = RegisterFilterEnum.SHOW_OUT
        End If
        _priceField = "Price"
        _discountPercentField = "DiscountPercent"
        If _headerOB.SAFType = "SDConsignmD" Then
          _useCampaignWarehouse = _SAFConnect.GetUserOption(_userID, "DRStore", "UseCampaignStock", 0, False)
        End If
        _checkStockReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckStockReserve", 0, False)
        _checkProductionReserve = _SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckProductionBalance", 0, False)
        _checkLotReserve = CInt(_SAFConnect.GetUserOption(_userID, "SDConsignmD", "CheckLotReserve", 1, False)) <> 0
        _fillDRStockReserveFIFO = _SAFConnect.GetUserOption(_userID, "DRStore", "FillDRStockReserveFifo", 0, False)
      ' Rows of the general document are outgoing and priced, but keep the default register
      ' filter.
      Case "GUDocumentRow"
        _rowOB = DocData
        _docRowOB = _rowOB.Parent.Parent
        _headerOB = Doc.Parent("DocData")
        _isCompletionRow = True
        _priceListField = "@IDGRPriceList"
        _useDiscounts = True
        _usePriceList = True
        _isOutGo = True
      Case "SDInvoiceRow"
        _rowOB = DocData
        _docRowOB = _rowOB.Parent.Parent
        _headerOB = Doc.Parent("DocData")
        _isCompletionRow = True
        _priceListField = "@IDGRPriceList"
        _priceField = "Price"
        _discountPercentField = "DiscountPercent"
        _useDiscounts = True
        _usePriceList = True
        _isOutGo = True
        _registerFilterType = RegisterFilterEnum.SHOW_OUT
      ' Unlike the other row types, this branch checks for a missing parent first. Without a
      ' parent, _docRowOB keeps its prior value and _headerOB stays this record.
      Case "SDOrderRow", "SDSupplyRow"
        _rowOB = DocData
        If Not _rowOB.Parent Is Nothing Then _docRowOB = _rowOB.Parent.Parent
        If Not Doc.Parent Is Nothing Then _headerOB = Doc.Parent("DocData")
        _isCompletionRow = True
        _priceListField = "@IDGRPriceList"
        _priceField = "Price"
        _discountPercentField = "DiscountPercent"
        _useDiscounts = True
        _usePriceList = True
        _isOutGo = True
        _useCampaignWarehouse = _SAFConnect.GetUserOption(_userID, "DRStore", "UseCampaignStock", 0, False)
        _registerFilterType = RegisterFilterEnum.SHOW_OUT
      Case "PDInvoiceRow"
        _rowOB = DocData
        _docRowOB = _rowOB.Parent.Parent
        _headerOB = Doc.Parent("DocData")
        _isCompletionRow = True
        _priceListField = "@IDGRPriceList"
        _useDiscounts = True
        _usePriceList = True
        _registerFilterType = RegisterFilterEnum.SHOW_IN
      Case "PDOrderRow", "GDDraftRow"
        _rowOB = DocData
        _docRowOB = _rowOB.Parent.Parent
        _headerOB = Doc.Parent("DocData")
        _isCompletionRow = True
        _priceListField = "@IDGRPriceList"
        ' A row under a DDOrder header fills cost from Amount and reads the sender store. Any
        ' other header makes it a priced purchase row with an incoming filter.
        If CStr(_headerOB.Field("DocName")) = "DDOrder" Then
          _fillCost = True
          _costFieldName = "Amount"
          _findStockRes = True
          _storeIDName = "IDSenderStore"
        Else
          _useDiscounts = True
          _usePriceList = True
          _registerFilterType = RegisterFilterEnum.SHOW_IN
        End If
      Case "DRStockReserveRel"
        ' A reserve record takes its store field from the parent document type. Under an
        ' SDOrderRow parent the default IDDRStore name is kept.
        If Doc.Parent("DocData").SAFType <> "SDOrderRow" Then
          If Doc.Parent("DocData").SAFType = "PDReceiptD" Then
            _storeIDName = "IDReceiverStore"
          Else
            _storeIDName = "IDSenderStore"
          End If
        End If
      ' Both types list every table whose parameters mark it as a document. GRDocType fills
      ' "@DocName" and GRDocSeries fills "DocType", and only the series adds the extra DRStoreOut
      ' entry.
      Case "GRDocType", "GRDocSeries"
        If _docType = "GRDocSeries" Then
          Doc.ValueLists("DocType").Add("DRStoreOut", SStr(safStrings.str_DocType_DRStoreOut), 0)
        End If
        For Each TI As ISAFParams In SAFServer.TableInfos
          If SAFServFunctions.ParamsValue(TI, "isDocument") Then
            ' The name is upper-cased before matching, so casing in the catalogue does not matter.
            ' Cash and bank tables each get separate outgo and income entries, and the voucher
            ' table is left out.
            Select Case UCase(TI.Name)
              Case "VDCASH", "VDBANK"
                Doc.ValueLists(If(_docType = "GRDocType", "@DocName", "DocType")).Add(TI.Name & "Outgo", SAFServer.Translate(TI.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage) & " " & SStr(safStrings.str_Outgo), 0)
                Doc.ValueLists(If(_docType = "GRDocType", "@DocName", "DocType")).Add(TI.Name & "Income", SAFServer.Translate(TI.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage) & " " & SStr(safStrings.str_Income), 0)
              Case "VDVOUCHER"
              Case Else
                Doc.ValueLists(If(_docType = "GRDocType", "@DocName", "DocType")).Add(TI.Name, SAFServer.Translate(TI.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage), 0)
            End Select
          End If
        Next
      ' User tables are listed, plus a fixed set of system tables; any other system table is
      ' skipped. The target value list depends on which dictionary type is open.
      Case "GRReport", "GRFilter", "SAFForms", "SAFScript", "SAFOptionList", "SAFMacro", "SAFNote"
        For Each TI As ISAFParams In SAFServer.TableInfos
          With TI
            If Not CBool(SAFServFunctions.ParamsValue(TI, "SystemTable")) OrElse .Name = "GRFilter" OrElse .Name = "SAFOptionList" OrElse .Name = "SAFLog" OrElse .Name = "SAFScript" OrElse .Name = "SAFForms" OrElse .Name = "SAFNote" OrElse .Name = "SAFNoteRow" OrElse .Name = "SAFShortCut" Then
              Select Case _docType
                Case "SAFForms"
                  Doc.ValueLists("SAFID").Add(.Name, SAFServer.Translate(.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage), 0)
                Case "SAFOptionList"
                  Doc.ValueLists("TableName").Add(.Name, SAFServer.Translate(.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage), 0)
                Case "SAFMacro"
                  Doc.ValueLists("DocType").Add(.Name, SAFServer.Translate(.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage), 0)
                Case Else
                  Doc.ValueLists("SAFType").Add(.Name, SAFServer.Translate(.Name, SAFLanguageEnum.saflangSystem, gSAFLanguage), 0)
              End Select
            End If
          End With
        Next
    End Select
    ' The set-quantity option is read only for types that turned on stock reservation lookup,
    ' whichever branch did so.
    If _findStockRes Then
      _checkSetReserve = _SAFConnect.GetUserOption(_userID, "DRStore", "ComputeSetQuantity", 0, False)
    End If
    ' The Like match is case-insensitive under Option Compare Text, so every type starting with
    ' "VD" or "vd" drops the header tax ID.
    If _docType Like "VD*" Then _useTaxID = False
    ' Incoming documents add "P" to the price list field suffix; outgoing ones keep it empty.
    If Not _isOutGo Then _priceListSuffix = "P"
    _docDateLimit = _SAFConnect.GetUserOption(_userID, "GDocument", "DocDateLimit", 0, False)
    _docDateLimitMin = _SAFConnect.GetUserOption(_userID, "GDocument", "DocDateLimitMin", 0, False)
    ' A zero date limit means unset and is replaced with 30000, so unset and explicit zero cannot
    ' be told apart.
    If _docDateLimit = 0 Then _docDateLimit = 30000
    If _docDateLimitMin = 0 Then _docDateLimitMin = 30000
    ' An empty CompanyMessage option shows the message for every type. Otherwise it is a
    ' comma-separated list of types: for example "SDInvoice, sdorder" is split and trimmed, and it
    ' matches an SDOrder document without regard to case.
    Dim Msg As String = Trim(_SAFConnect.GetUserOption(_userID, "GRCompany", "CompanyMessage", "", False))
    If Msg = "" Then
      _showCompanyMessage = True
    Else
      _showCompanyMessage = False
      Dim ArrMsg() As String = Split(Msg, ",")
      Dim i As Integer
      For i = 0 To UBound(ArrMsg)
        If Trim(ArrMsg(i)) = _docType Then
          _showCompanyMessage = True
          Exit For
        End If
      Next i
    End If
    ' The query reads the lowest ID of the quantity price table as a snapshot. _useQPrices is only
    ' ever set to True here, never cleared.
    With SAFServer.InitObject("SELECT Min(ID) AS tmpID FROM GRPriceLQuantity", "", "", "", SAFRecordSetType.safSnapshot)
      ' Min over no rows still gives one row, holding no value.
      If Not .EOF AndAlso .Field("tmpID") IsNot Nothing Then
        _useQPrices = True
      End If
    End With
  End Sub
End Class
