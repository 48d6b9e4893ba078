' Provides the program's localized user-interface messages through one lookup. SStr takes an ID
' from the safStrings enumeration and, on its first valid call, fills a two-dimensional table. It
' then reads the column for the language in gSAFLanguage and falls back to the English text when
' that cell is empty. LoadSAFStrings registers each message through Map_Str, which writes the
' English, Estonian and Russian cells of one row and copies English into any empty cell. Because
' the table is built once, later language switches need no reload. Message templates mark argument
' positions with %s, which SStr fills in order from its parameter array.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' As a Module its public members (gSAFLanguage, safStrings, SStr) are reachable anywhere without
''' qualification, while the table and its loaders stay private, so SStr is the only way to read a
''' message.
''' </summary>
Module UIStrings

    ''' <summary>
    ''' Picks the column SStr reads. It is read on every call, so changing it affects the next
    ''' lookup without rebuilding the table. A value outside the English-to-Russian range makes SStr
    ''' return the English text.
    ''' </summary>
    Public gSAFLanguage As SAFLanguageEnum
#Region "UI Strings"

    ''' <summary>
    ''' Message IDs, used directly as row indices into strArray, so a member's position decides its
    ''' row. New messages must sit between str_First and str_Last, because SStr rejects both
    ''' sentinels and everything outside them, and the table is sized from str_Last.
    ''' </summary>
    Enum safStrings
        ''' <summary>
        ''' Lower sentinel with no text of its own; SStr returns an empty string for it.
        ''' </summary>
        str_First
        str_AmountDiscount
        str_PricelistDiscount
        str_ProductionCosts
        str_ClientCard
        str_Series
        str_Lot
        str_Set
        str_Particular
        str_ReversedSet
        str_Warehouses
        str_Departments
        str_Projects
        str_Workers
        str_Registers
        str_Companies
        str_Percent
        str_Outgo
        str_Income
        str_ArticleType_Item
        str_ArticleType_Production
        str_ArticleType_Service
        str_DocState_Partial
        str_DocState_Printed
        str_DocState_Finished
        str_DocState_Accepted
        str_DocState_NotAccepted
        str_DocState_Rejected
        str_BookState_MissingBookingAlgorithms
        str_BookState_ErrorSavingDoc
        str_BookState_InvalidBookingAlgorithm
        str_BookState_DocIsEdited
        str_BookState_ErrorBooking
        str_BookState_NoBooking
        str_BookState_Booked
        str_BookState_CreationError
        str_DealState_PurchaseInvoice
        str_DealState_SalesInvoice
        str_DealState_PrePayment
        str_DealState_PreReservation
        str_DealState_Reservation
        str_DealState_Receipt
        str_DealState_Shipment
        str_DealState_Expense
        str_DealState_Movement
        str_DealState_Assembly
        str_RecordState_Archived
        str_Yes
        str_No
        str_Date
        str_LastUsed
        str_ArchiveSelected
        str_ArchiveSelectedSalary
        str_ArchiveSelectedEmployee
        str_Picture
        str_Text
        str_DocType_DRStoreOut
        str_mnuPrintPrePaymentInvoice
        str_mnuFilterUnused
        str_mnuAddLots
        str_mnuInterestNoteInfo
        str_mnuArchiveRecords
        str_mnuAddArticles
        str_mnuAddArtToDocument
        str_msgCantAddArticles
        str_msgCantAddArticlesQ
        str_DocumentLocked
        str_PrePaymentInvoice
        str_Report
        str_Error
        str_LotOnHand
        str_QuantityOnHand
        str_InsufficientItem
        str_InsufficientLot
        str_InsufficientItemSet
        str_InsufficientStore
        str_InsufficientReceiverStore
        str_QuantitySmallerThanLot
        str_SerialNoNeeded
        str_NegativeLot
        str_MissingDocSeries
        str_AnalogousDocExists
        str_AnalogousDocDisabled
        str_WarehouseRequired
        str_ReferenceNo
        str_DocDateOutOfRange
        str_PromptDateOutOfRange
        str_AddRowRegister
        str_DeleteRowRegister
        str_DeleteRowTax
        str_CriticalAmount
        str_MinMarkup
        str_SetMinMarkup
        str_RecomputeHeader
        str_ComputeRowAmounts
        str_LotWarehouseNeeded
        str_NoClientCard
        str_ClientCardExpired
        str_FindingSetRows
        str_BatchInvoiceCompany
        str_BatchInvoiceDoc
        str_FindingCreditLimit
        str_CreditLimitExceeded
        str_SaveDocument
        str_ScriptError
        str_ProductionCostsMsg
        str_ProductionCostsStatus
        str_ProductionCostsLog
        str_EmptySet
        str_NoPrePaymentInvoices
        str_NoPreReservations
        str_SettingFilter
        str_NegativeLotsExist
        str_LotsAreCurrentlyAdded
        str_AddingLots
        str_NoMultiCurrencyLicense
        str_CurrencyChanged
        str_WholeNumberRequired
        str_ErrReferenceNoIsEmpty
        str_MissingStoreForBookedOrder
        str_QuantityIsBooked
        str_FileIsNotDeletable
        safMsgBeforeMovement
        str_AskClearRows2
        str_AskFillRows
        str_CannotStartProductionCosts
        str_ChangeInAllRows
        str_ChangeInRows
        str_ComplRowsLowAdaos
        str_DoYouWantToCopyMemoData
        str_DoYouWantToDeleteMemoData
        str_EUR_EEK_Msg
        str_InvoiceNoNotCorrect
        str_LotQNotAvailable
        str_NoQuantityOnHandLot
        str_NoQuantityOnHand
        str_NoReserveForLot
        str_StockResNotValidBooking
        ''' <summary>
        ''' Upper sentinel: LoadSAFStrings uses it as the last row index of the table, and SStr
        ''' treats it, like str_First, as an invalid ID.
        ''' </summary>
        str_Last
    End Enum

    ''' <summary>
    ''' Message table indexed by (message ID, language). It stays unallocated until LoadSAFStrings
    ''' runs, which SStr triggers on its first lookup with a valid ID.
    ''' </summary>
    Private strArray(,) As String

    ''' <summary>
    ''' Builds the whole table in one pass, with each Map_Str call filling one row. An ID that gets
    ''' no Map_Str call keeps unset cells, so SStr would have no text to return for it.
    ''' </summary>
    Private Sub LoadSAFStrings()

        ' ReDim bounds are inclusive, so rows run from 0 through str_Last and the Russian column
        ' is the last index. A ReDim without Preserve discards existing contents, which is why
        ' SStr guards this call with a load-once flag.
        ReDim strArray(safStrings.str_Last, SAFLanguageEnum.saflangRussian)

        ' Arguments are the ID, the English text, then the Estonian text. No call here passes
        ' Russian text, so Map_Str puts the English text into the Russian column of each row.
        Map_Str(safStrings.str_AmountDiscount, "Amount discount", "Allahindlus summast")
        Map_Str(safStrings.str_PricelistDiscount, "Pricelist discount", "Allahindlus hinnakirjast")
        Map_Str(safStrings.str_ProductionCosts, "Find production costs", "Korrasta toodangu hinnad")
        Map_Str(safStrings.str_ClientCard, "Client card", "Kliendikaart")
        Map_Str(safStrings.str_Series, "Series", "Seeria")
        Map_Str(safStrings.str_Lot, "Lot", "Partii")
        Map_Str(safStrings.str_Set, "Set", "Komplekt")
        Map_Str(safStrings.str_Particular, "Particular", "Detail")
        Map_Str(safStrings.str_ReversedSet, "Reversed Set", "Elemendid arvele")
        Map_Str(safStrings.str_Warehouses, "warehouses", "laod")
        Map_Str(safStrings.str_Departments, "departments", "osakonnad")
        Map_Str(safStrings.str_Projects, "projects", "projektid")
        Map_Str(safStrings.str_Workers, "workers", "teostajad")
        Map_Str(safStrings.str_Registers, "registers", "registrid")
        Map_Str(safStrings.str_Companies, "companies", "firmad")
        Map_Str(safStrings.str_Percent, "Percent", "Protsent")
        Map_Str(safStrings.str_Outgo, "expenditure", "väljaminek")
        Map_Str(safStrings.str_Income, "income", "sissetulek")
        Map_Str(safStrings.str_ArticleType_Item, "Item", "Kaup")
        Map_Str(safStrings.str_ArticleType_Production, "Production", "Toodang")
        Map_Str(safStrings.str_ArticleType_Service, "Service", "Teenus")
        Map_Str(safStrings.str_DocState_Partial, "Partial", "Poolik")
        Map_Str(safStrings.str_DocState_Printed, "Exported", "Eksporditud")
        Map_Str(safStrings.str_DocState_Finished, "Finished", "Lõpetatud")
        Map_Str(safStrings.str_DocState_Accepted, "Accepted", "Aktsepteeritud")
        Map_Str(safStrings.str_DocState_NotAccepted, "Not accepted", "Aktsepteerimata")
        Map_Str(safStrings.str_DocState_Rejected, "Rejected", "Tagasi lükatud")


        Map_Str(safStrings.str_BookState_MissingBookingAlgorithms, "Missing book. algorithm", "Puudub kont. kirjeldus")
        Map_Str(safStrings.str_BookState_ErrorSavingDoc, "Error on saving doc.", "Viga dok. salvestamisel")
        Map_Str(safStrings.str_BookState_InvalidBookingAlgorithm, "Invalid book. algorithm", "Vigane kont. kirjeldus")
        Map_Str(safStrings.str_BookState_DocIsEdited, "Doc. is edited", "Dokument redigeerimisel")
        Map_Str(safStrings.str_BookState_ErrorBooking, "Error on booking", "Viga konteerimisel")

        Map_Str(safStrings.str_BookState_NoBooking, "Not bookable", "Mitte konteeritav")
        Map_Str(safStrings.str_BookState_Booked, "Booked", "Konteeritud")
        Map_Str(safStrings.str_BookState_CreationError, "Creation error", "Viga tekitamisel")

        Map_Str(safStrings.str_DealState_PurchaseInvoice, "Purchase invoice", "Ostuarve")
        Map_Str(safStrings.str_DealState_SalesInvoice, "Sales invoice", "Arve")
        Map_Str(safStrings.str_DealState_PrePayment, "Prepayment", "Ettemaks")
        Map_Str(safStrings.str_DealState_PreReservation, "Pre-reservation", "Eelreserveering")
        Map_Str(safStrings.str_DealState_Reservation, "Reservation", "Reserveering")
        Map_Str(safStrings.str_DealState_Receipt, "Receipt", "Sissetulek")
        Map_Str(safStrings.str_DealState_Shipment, "Shipment", "Lähetus")
        Map_Str(safStrings.str_DealState_Expense, "Expense", "Kuludokument")
        Map_Str(safStrings.str_DealState_Movement, "Movement", "Laoliikumine")
        Map_Str(safStrings.str_DealState_Assembly, "Assembly", "Komplekteerimine")

        Map_Str(safStrings.str_RecordState_Archived, "Archived", "Arhiveeritud")

        Map_Str(safStrings.str_Yes, "Yes", "Jah")
        Map_Str(safStrings.str_No, "No", "Ei")

        Map_Str(safStrings.str_Date, "Date", "Kuupäev")
        Map_Str(safStrings.str_LastUsed, "Last Used", "Viimati kasutatud")

        Map_Str(safStrings.str_ArchiveSelected, "Archive selected records?", "Kas arhiveerida valitud kirjed?")
        Map_Str(safStrings.str_ArchiveSelectedSalary, "Archive salary personal accounts?", "Kas arhiveerida palga isikukaardid?")
        Map_Str(safStrings.str_ArchiveSelectedEmployee, "Archive employee records?", "Kas arhiveerida töötaja?")
        Map_Str(safStrings.str_Picture, "Picture", "Pilt")
        Map_Str(safStrings.str_Text, "Text", "Tekst")

        Map_Str(safStrings.str_DocType_DRStoreOut, "Warehouse document", "Ladu välja")

        Map_Str(safStrings.str_mnuPrintPrePaymentInvoice, "Print prepayment invoice", "Trüki ettemaksu arve")
        Map_Str(safStrings.str_mnuFilterUnused, "Show unused records", "Näita kasutamata kirjeid")
        Map_Str(safStrings.str_mnuAddLots, "Add lots", "Partiide lisamine")
        Map_Str(safStrings.str_mnuInterestNoteInfo, "Interest note info", "Viivisarvete info")
        Map_Str(safStrings.str_mnuArchiveRecords, "Archive records", "Arhiveeri kirjed")

        Map_Str(safStrings.str_mnuAddArticles, "Add products", "Kaupade lisamine")
        Map_Str(safStrings.str_mnuAddArtToDocument, "Add to document", "Lisa dokumendile")
        Map_Str(safStrings.str_msgCantAddArticles, "Can't add articles - destination document is locked!", "Tooteid ei saa lisada - alusdokument on lukustatud!")
        Map_Str(safStrings.str_msgCantAddArticlesQ, "Document must be in edit mode. Do you want to switch to edit mode and add rows?", "Alusdokument peab olema redigeerimisrežiimis. Kas lubada muutmine ja lisada read?")


        ' Placeholders are filled left to right, so callers pass the document first, then the
        ' user. The Estonian template keeps the same %s order, so one argument list serves both
        ' languages.
        Map_Str(safStrings.str_DocumentLocked, "Document '%s' is locked by user %s!", "Dokument '%s' on lukustatud kasutaja %s poolt!")
        Map_Str(safStrings.str_PrePaymentInvoice, "Prepayment invoice", "Ettemaksu arve")
        Map_Str(safStrings.str_Report, "Report form", "Trükis")

        Map_Str(safStrings.str_Error, "Error: ", "Viga: ")
        Map_Str(safStrings.str_QuantityOnHand, "Checking quantity on hand...", "Kontrollitakse laoseisu...")
        Map_Str(safStrings.str_LotOnHand, "Checking lot on hand...", "Kontrollitakse partiide laoseisu...")
        Map_Str(safStrings.str_FindingSetRows, "Finding set rows...", "Leitakse komplekti ridu...")
        Map_Str(safStrings.str_FindingCreditLimit, "Finding credit limit...", "Leitakse krediidilimiiti...")
        ' vbCrLf splits the message over two lines; SStr splits only on %s, so the line break
        ' survives substitution. The four placeholders take, in order, item, warehouse, required
        ' quantity and quantity on hand, and the Estonian text keeps that order.
        Map_Str(safStrings.str_InsufficientItem, "Insufficient item '%s' in warehouse '%s'." & vbCrLf & "Required quantity %s on hand %s",
                                                 "Artiklit '%s' ei ole laos '%s' piisavalt." & vbCrLf & "Vajalik kogus %s laos %s")
        Map_Str(safStrings.str_InsufficientLot, "Insufficient item '%s' lot '%s' in warehouse '%s'." & vbCrLf & "Required quantity %s lot on hand %s",
                                                 "Artikli '%s' partiid '%s' ei ole laos '%s' piisavalt." & vbCrLf & "Vajalik kogus %s partii jääk %s")
        Map_Str(safStrings.str_InsufficientItemSet, "Insufficient item set '%s' element '%s' in warehouse '%s'." & vbCrLf & "Required quantity %s on hand %s",
                                                    "Komplekti '%s' elementi '%s' ei ole laos '%s' piisavalt." & vbCrLf & "Vajalik kogus %s laos %s")
        Map_Str(safStrings.str_InsufficientStore, "Warehouse '%s' has item '%s' on hand %s %s",
                                                 "Laos '%s' on '%s' tegelik laoseis %s %s")
        Map_Str(safStrings.str_InsufficientReceiverStore, "Receiving warehouse '%s' has item '%s' on hand %s %s",
                                                 "Saaja laos '%s' on '%s' tegelik laoseis %s %s")
        Map_Str(safStrings.str_QuantitySmallerThanLot, "Quantity must be smaller than lot quantity", "Kogus peab olema partii kogusest väiksem")
        Map_Str(safStrings.str_SerialNoNeeded, "Serial no needed", "Partii nr. peab olema täidetud")
        Map_Str(safStrings.str_NegativeLot, "Lot quantity cannot be negative", "Negatiivse kogusega partiid ei saa arvele võtta")
        Map_Str(safStrings.str_MissingDocSeries, "Missing doc. series", "Puudub dokumendi seeria")
        Map_Str(safStrings.str_AnalogousDocExists, "Similar document already exists. Overwrite?", "Sarnane dokument juba eksisteerib. Kas salvestada?")
        Map_Str(safStrings.str_AnalogousDocDisabled, "Similar document already exists.", "Sarnane dokument juba eksisteerib.")
        Map_Str(safStrings.str_WarehouseRequired, "Warehouse required", "Ladu peab olema täidetud")
        Map_Str(safStrings.str_ReferenceNo, "Incorrect reference no. checksum, correct value is %s",
                                            "Viitenumbri kontrolljärk on vale, õige on %s")
        Map_Str(safStrings.str_DocDateOutOfRange, "Document date outside allowed date range. Do you want to proceed?",
                                                   "Kuupäev lubatud vahemikust väljas. Kas jätkata?")
        Map_Str(safStrings.str_PromptDateOutOfRange, "Due date earlier than document date", "Maksetähtaeg on dokumendi kuupäevast väiksem")
        Map_Str(safStrings.str_AddRowRegister, "Replace %s on document rows?", "Kas lisada ridadele uued %s?")
        Map_Str(safStrings.str_DeleteRowRegister, "Delete %s on document rows?", "Kas kustutada ridade %s?")
        Map_Str(safStrings.str_DeleteRowTax, "Delete tax on document rows?", "Kas kustutada ridade maksulipp?")
        Map_Str(safStrings.str_CriticalAmount, "On hand %s, critical %s", "Jääk %s, kriitiline %s")
        Map_Str(safStrings.str_MinMarkup, "Price with minimal markup is %s", "Minimaalse katteprotsendiga hind on %s")
        Map_Str(safStrings.str_SetMinMarkup, "Set part '%s' price with minimal markup is %s", "Komplekti elemendi '%s' minimaalse katteprotsendiga hind on %s")
        Map_Str(safStrings.str_RecomputeHeader, "Recompute all header fields?", "Kas arvutada üle kõik päise väljad?")
        Map_Str(safStrings.str_ComputeRowAmounts, "Recompute row amounts?", "Kas arvutada uued ridade summad?")
        Map_Str(safStrings.str_LotWarehouseNeeded, "Warehouse needed for lot selection", "Partiide valikuks peab ladu olema määratud")
        Map_Str(safStrings.str_NoClientCard, "Client card does not exist", "Kliendikaarti ei leidu")
        Map_Str(safStrings.str_ClientCardExpired, "Client card has expired", "Kliendikaart on aegunud")

        Map_Str(safStrings.str_BatchInvoiceCompany, "Company cannot be changed on batch invoice", "Koondarvel ei ole firma muutmine lubatud")
        Map_Str(safStrings.str_BatchInvoiceDoc, "Company cannot be changed: a related batch invoice exists", "Firma muutmine ei ole lubatud: dokumendiga on seotud koondarve")

        Map_Str(safStrings.str_CreditLimitExceeded, "Company '%s' credit limit is exceeded: unpaid invoices %s - credit limit %s",
                                                   "Firma '%s' krediidilimiit on ületatud: tasumata arveid %s - krediidilimiit %s")
        Map_Str(safStrings.str_SaveDocument, "Save document?", "Kas salvestada dokument?")
        ' Three placeholders filled in order. For example SStr(str_ScriptError, "Calc", 13, "Type
        ' mismatch") gives Error in script 'Calc': (13) Type mismatch.
        Map_Str(safStrings.str_ScriptError, "Error in script '%s': (%s) %s", "Viga skriptis '%s': (%s) %s")
        Map_Str(safStrings.str_ProductionCostsMsg, "Find production costs?", "Kas korrastada toodangu hinnad?")
        Map_Str(safStrings.str_ProductionCostsStatus, "Finding production costs...", "Korrastatakse toodangu hindu...")
        Map_Str(safStrings.str_ProductionCostsLog, "Updating production costs", "Toodangu hindade korrastamine")
        Map_Str(safStrings.str_EmptySet, "Set rows are missing", "Puuduvad komplekti read")
        Map_Str(safStrings.str_NoPrePaymentInvoices, "No prepayment invoices", "Ettemaksuarveid pole")
        Map_Str(safStrings.str_NoPreReservations, "Pre-reservations not allowed", "Eelreserveeringud ei ole lubatud")
        Map_Str(safStrings.str_SettingFilter, "Setting filter...", "Rakendatakse filtrit...")

        Map_Str(safStrings.str_NegativeLotsExist, "Lots with negative quantity exist. No new lots can be added.",
                "Partiides esineb negatiivseid koguseid, partiide lisamine pole võimalik")
        Map_Str(safStrings.str_LotsAreCurrentlyAdded, "Lots are currently added by another user", "Partiisid juba lisatakse teise kasutaja poolt")
        Map_Str(safStrings.str_AddingLots, "Adding lots...", "Lisatakse partiisid...")

        Map_Str(safStrings.str_NoMultiCurrencyLicense, "No multicurrency license", "Puudub mitme valuuta litsents")
        Map_Str(safStrings.str_CurrencyChanged, "%s documents can be entered up to %s", "%s dokumente tohib teha kuni %s")

        Map_Str(safStrings.str_WholeNumberRequired, "Whole number is required for '%s'", "'%s' peab olema täisarv")
        Map_Str(safStrings.str_ErrReferenceNoIsEmpty, "Reference no. is empty! Save document?", "Viitenumber on täitmata! Kas salvestada dokument?")
        Map_Str(safStrings.str_MissingStoreForBookedOrder, "Missing store on a booked order", "Dokumenti ei saa broneeringusse lisada, ladu täitmata")
        Map_Str(safStrings.str_QuantityIsBooked, "Warehouse '%s' has item '%s' on hand, including bookings %s %s",
                                                 "Laos '%s' on '%s' broneeringutega laoseis %s %s")
        Map_Str(safStrings.str_FileIsNotDeletable, "This file is not deletable", "See fail ei ole eemaldatav")
        ' From here on the Estonian argument is empty, so Map_Str stores the English template in
        ' the Estonian column as well and Estonian users see these messages in English.
        Map_Str(safStrings.safMsgBeforeMovement, "On hand after this movement %s is below the minimum quantity %s", "")
        Map_Str(safStrings.str_AskClearRows2, "Clear %s in the rows?", "")
        Map_Str(safStrings.str_AskFillRows, "Fill %s in the rows?", "")
        Map_Str(safStrings.str_CannotStartProductionCosts, "Production costs cannot be found: document %s is locked by user %s", "")
        Map_Str(safStrings.str_ChangeInAllRows, "Change %s in all rows?", "")
        Map_Str(safStrings.str_ChangeInRows, "Change %s in the rows?", "")
        Map_Str(safStrings.str_ComplRowsLowAdaos, "The elements of set '%s' are below the minimum markup: the amount must be at least %s", "")
        Map_Str(safStrings.str_DoYouWantToCopyMemoData, "Do you want to copy the %s to the rows?", "")
        Map_Str(safStrings.str_DoYouWantToDeleteMemoData, "Do you want to delete the %s in the rows?", "")
        Map_Str(safStrings.str_EUR_EEK_Msg, "%s documents can be entered up to %s. Save the document?", "")
        Map_Str(safStrings.str_InvoiceNoNotCorrect, "Invoice no. is not correct, the last figure must be %s", "")
        Map_Str(safStrings.str_LotQNotAvailable, "Item '%s' lot '%s' in warehouse '%s'." & vbCrLf & "Required quantity %s lot on hand %s", "")
        Map_Str(safStrings.str_NoQuantityOnHandLot, "Item set '%s' element '%s' is not on hand in warehouse '%s'." & vbCrLf & "Required quantity %s on hand %s", "")
        Map_Str(safStrings.str_NoQuantityOnHand, "Warehouse '%s' has not enough of item '%s'." & vbCrLf & "Required quantity %s on hand %s %s", "")
        Map_Str(safStrings.str_NoReserveForLot, "Item '%s' lot '%s' is not reserved enough in warehouse '%s'." & vbCrLf & "Required quantity %s reserved %s", "")
        Map_Str(safStrings.str_StockResNotValidBooking, "Warehouse '%s' has item '%s' on hand only in bookings %s %s", "")

    End Sub


    ''' <summary>
    ''' Returns the text for pID in the current language, with %s markers replaced by pParams in
    ''' order. Any ID at or beyond either sentinel yields an empty string without loading the table.
    ''' </summary>
    Public Function SStr(pID As safStrings, ParamArray pParams() As Object) As String

        ' Static keeps this flag between calls, so LoadSAFStrings runs only once, on the first
        ' lookup with a valid ID.
        Static strLangLoaded As Boolean
        SStr = ""
        If pID > safStrings.str_First AndAlso pID < safStrings.str_Last Then

            If Not strLangLoaded Then
                LoadSAFStrings()
                strLangLoaded = True
            End If

            ' The range check relies on the numeric order of the language enum values. A language
            ' outside it leaves SStr empty, so the next step supplies the English text.
            If gSAFLanguage >= SAFLanguageEnum.saflangEnglish AndAlso gSAFLanguage <= SAFLanguageEnum.saflangRussian Then
                SStr = strArray(pID, gSAFLanguage)
            End If

            ' Catches out-of-range languages and any empty cell. Map_Str already copies English
            ' into empty Estonian and Russian cells, so for mapped rows this mainly serves the
            ' language-range case.
            If Len(SStr) = 0 Then
                SStr = strArray(pID, SAFLanguageEnum.saflangEnglish)
            End If

            ' A ParamArray called with no arguments is an empty array whose UBound is -1, so the
            ' template comes back with its %s markers untouched. For example SStr(str_AskFillRows)
            ' returns Fill %s in the rows?.
            If UBound(pParams) >= 0 Then

                ' vbTextCompare makes the match case-insensitive, so %S also counts as a marker. A
                ' template with n markers splits into n+1 pieces, and the last piece is empty when
                ' the template ends with %s.
                Dim strTemp() As String = Split(SStr, "%s", , vbTextCompare)
                SStr = ""
                Dim i As Integer
                ' j becomes the larger of the two upper bounds so that no piece and no argument is
                ' skipped. Surplus arguments are appended after the final piece. Surplus markers
                ' vanish, because their neighbouring pieces are joined with nothing between them.
                Dim j As Integer = UBound(pParams)
                If UBound(strTemp) > j Then j = UBound(strTemp)

                ' Worked example: On hand %s, critical %s with arguments 5 and 2 splits into three
                ' pieces, On hand , then , critical , then an empty one, so j = 2. The iterations
                ' add On hand 5, then , critical 2, then nothing, giving On hand 5, critical 2.
                For i = 0 To j
                    If i <= UBound(strTemp) Then SStr &= strTemp(i)
                    ' Argument i goes right after piece i, which puts it where the i-th marker
                    ' was. CStr converts each argument, so callers may pass numbers or other
                    ' values directly.
                    If i <= UBound(pParams) Then SStr &= CStr(pParams(i))
                Next

            End If

        End If

    End Function

    ''' <summary>
    ''' Writes one table row. English is stored as given, while Estonian and Russian are stored only
    ''' when they are non-empty and otherwise take the English text. The ByRef parameters are only
    ''' read here, never assigned.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")

        strArray(sID, SAFLanguageEnum.saflangEnglish) = s_Eng
        ' Len of an empty or Nothing string is 0, so either one falls back to the English text.
        strArray(sID, SAFLanguageEnum.saflangEstonian) = If(Len(s_Est) > 0, s_Est, s_Eng)
        ' Russian defaults to an empty string when omitted, so a three-argument call fills this
        ' column with English.
        strArray(sID, SAFLanguageEnum.saflangRussian) = If(Len(s_Rus) > 0, s_Rus, s_Eng)

    End Sub


#End Region

End Module
