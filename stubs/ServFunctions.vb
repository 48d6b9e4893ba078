' Stand-in for the maker's server helper library (Mellaria.SAF.ServFunctions): the functions the
' project calls, written from their callers. Queries run through the connection they are given
' (ISAFConnect.Execute with a SELECT and its @parameters) against the host's database.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace ServFunctions

    Public Module SAFServFunctions

        ''' <summary>
        ''' The value of a sub-parameter. Name is one name or an array of names (a path of
        ''' sub-parameters); SubName goes one level further; "" is the bag's own value. Reading a
        ''' missing name gives Nothing, writing one adds it.
        ''' </summary>
        Public Property ParamsValue(Params As ISAFParams, Name As Object, Optional SubName As String = "") As Object
            Get
                Dim p As ISAFParams = ParamsPath(Params, Name, SubName, False)
                If p IsNot Nothing Then Return p.Value
                Return Nothing
            End Get
            Set(value As Object)
                ParamsPath(Params, Name, SubName, True).Value = value
            End Set
        End Property

        Private Function ParamsPath(Params As ISAFParams, Name As Object, SubName As String, Create As Boolean) As ISAFParams
            Dim names As New List(Of String)
            If TypeOf Name Is String() Then names.AddRange(DirectCast(Name, String())) Else names.Add(CStr(Name))
            names.Add(SubName)
            For Each n As String In names
                If Params Is Nothing Then Exit For
                If n <> "" Then Params = If(Create, Params.Add(n), Params.Item(n))
            Next
            Return Params
        End Function

        ''' <summary>Rounds half away from zero, as money is rounded.</summary>
        Public Function Round(Value As Object, Digits As Integer) As Decimal
            Return Math.Round(CDec(Value), Digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>A date as a literal of the database: 'yyyy-MM-dd', with the time when asked.
        ''' A number is an OLE date (0 = the empty date).</summary>
        Public Function SQLDate(Value As Object, Optional WithTime As Boolean = False, Optional EndOfDay As Boolean = False) As String
            Dim d As Date = If(IsNumeric(Value), Date.FromOADate(CDbl(Value)), CDate(Value))
            If EndOfDay Then d = d.Date.AddDays(1).AddSeconds(-1)
            Return "'" & d.ToString(If(WithTime OrElse EndOfDay, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A number as a literal of the database (a dot for the decimal separator).</summary>
        Public Function SQLDouble(Value As Object) As String
            Return CDec(Value).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The rate of a currency on a date: its latest rate in GRCurRate up to that date, or 0.</summary>
        Public Function CurRate(Connect As ISAFConnect, IDGRCurrency As Integer, RateDate As Date) As Decimal
            Dim rs As ISAFObject = Query(Connect, "SELECT Rate FROM GRCurRate WHERE IDGRCurrency = @IDGRCurrency AND RateDate <= @RateDate ORDER BY RateDate DESC LIMIT 1",
                                         "IDGRCurrency", IDGRCurrency, "RateDate", RateDate.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
            If rs.EOF Then Return 0
            Return CDec(rs("Rate"))
        End Function

        ''' <summary>
        ''' An amount in the base currency: Amount times Rate (divided when FromBase), then divided by
        ''' RefRate when ToReference; rounded to cents.
        ''' </summary>
        Public Function ConvertWithRates(Amount As Object, Rate As Object, RefRate As Object, ToReference As Boolean, FromBase As Boolean) As Decimal
            Dim result As Decimal = If(FromBase, CDec(Amount) / CDec(Rate), CDec(Amount) * CDec(Rate))
            If ToReference AndAlso CDec(RefRate) <> 0 Then result /= CDec(RefRate)
            Return Round(result, 2)
        End Function

        ''' <summary>
        ''' The stock of an article in a store (0 = every store) from DCurBalanceStore: the quantity
        ''' (alternative quantity with Alt) less what is reserved, and less the pre-reservations when
        ''' CountPreReservations.
        ''' </summary>
        Public Function CountStockBalance(Connect As ISAFConnect, IDGRArticle As Integer, IDDRStore As Integer, IDExclude As Integer, CountPreReservations As Object, CheckSetReserve As Boolean, Optional Alt As Boolean = False) As Decimal
            Dim q As String = If(Alt, "AltQuantity - RAltQuantity", "Quantity - RQuantity")
            If CBool(If(CountPreReservations, False)) Then q &= If(Alt, " - PAltQuantity", " - PQuantity")
            Dim rs As ISAFObject = Query(Connect, "SELECT Sum(" & q & ") AS Balance FROM DCurBalanceStore WHERE IDGRArticle = @IDGRArticle AND (@IDDRStore = 0 OR IDDRStore = @IDDRStore)",
                                         "IDGRArticle", IDGRArticle, "IDDRStore", IDDRStore)
            If rs.EOF OrElse IsDBNull(rs("Balance")) OrElse rs("Balance") Is Nothing Then Return 0
            Return CDec(rs("Balance"))
        End Function

        ''' <summary>
        ''' The cost of one unit of an article in a store (0 = every store): the balance amount over
        ''' the balance quantity of DCurBalanceStore, 0 without stock. IDGRUnit gets the article's
        ''' unit, the unit the cost is counted in.
        ''' </summary>
        Public Function CountCost(Connect As ISAFConnect, IDGRArticle As Integer, IDDRStore As Integer, IDExclude As Integer, Reference As Boolean, ArticleType As String, Optional ByRef IDGRUnit As Integer = 0) As Decimal
            Dim rs As ISAFObject = Query(Connect, "SELECT Sum(Quantity) AS Q, Sum(" & If(Reference, "AmountRef", "AmountBase") & ") AS A, (SELECT IDGRUnit FROM GRArticle WHERE ID = @IDGRArticle) AS IDGRUnit FROM DCurBalanceStore WHERE IDGRArticle = @IDGRArticle AND (@IDDRStore = 0 OR IDDRStore = @IDDRStore)",
                                         "IDGRArticle", IDGRArticle, "IDDRStore", IDDRStore)
            If rs.EOF Then Return 0
            If Not IsDBNull(rs("IDGRUnit")) AndAlso rs("IDGRUnit") IsNot Nothing Then IDGRUnit = CInt(rs("IDGRUnit"))
            If IsDBNull(rs("Q")) OrElse rs("Q") Is Nothing OrElse CDec(rs("Q")) = 0 Then Return 0
            Return CDec(rs("A")) / CDec(rs("Q"))
        End Function

        ''' <summary>The data object name of a document type's rows; "" for a type without rows.</summary>
        Public Function GetRowName(SAFType As String) As String
            Select Case SAFType
                Case "PDReceiptD", "SDConsignmD", "SDExpenseD", "DDMovement", "DDProduction", "DDStoreD"
                    Return "DDStoreDRow"
                Case "CDReceipts", "CDMovement", "CDConsumption", "CDAmortizing", "CDRebuilding"
                    Return "CADocRow"
            End Select
            If SAFType Like "[A-Z]D*" AndAlso Not SAFType Like "*Row" OrElse SAFType = "GUDocument" Then Return SAFType & "Row"
            Return ""
        End Function

        ''' <summary>The subsystem a document type belongs to (its two-letter prefix, e.g. SD for sales).</summary>
        Public Function GetSysName(SAFType As String) As String
            Return Left(SAFType, 2)
        End Function

        ''' <summary>True when the server's table information marks the type as a document.</summary>
        Public Function isDocument(Connect As ISAFConnect, Server As ISAFServer, SAFType As String) As Boolean
            If Server Is Nothing Then Server = Connect.Parent
            Return CBool(If(ParamsValue(Server.TableInfos, SAFType, "isDocument"), False))
        End Function

        ''' <summary>
        ''' The number with its last figure replaced by the check digit of the 7-3-1 method: the
        ''' other figures are weighted 7, 3, 1, ... from the right, and the digit tops their sum up
        ''' to a multiple of ten. Characters other than figures are not weighted.
        ''' </summary>
        Public Function SetTargetFigure(Number As String) As String
            Dim weights() As Integer = {7, 3, 1}
            Dim sum As Integer, w As Integer
            For i As Integer = Len(Number) - 1 To 1 Step -1
                Dim c As String = Mid(Number, i, 1)
                If c Like "#" Then
                    sum += CInt(c) * weights(w Mod 3)
                    w += 1
                End If
            Next
            Return Left(Number, Len(Number) - 1) & CStr((10 - sum Mod 10) Mod 10)
        End Function

        ''' <summary>A SELECT run through the connection with @parameters given as name, value pairs.</summary>
        Private Function Query(Connect As ISAFConnect, SQL As String, ParamArray NamesAndValues() As Object) As ISAFObject
            Dim prms As New SAFParams()
            For i As Integer = 0 To UBound(NamesAndValues) Step 2
                prms.Add(CStr(NamesAndValues(i))).Value = NamesAndValues(i + 1)
            Next
            Return Connect.Execute(SQL, prms)
        End Function

    End Module

End Namespace
