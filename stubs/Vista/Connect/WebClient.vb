' Stand-in for the maker's Vista.Connect.WebClient library (not available here): only the types and members
' this site uses. Its data calls are answered by the in-process stand-in server (StandIn.CinemaServer).
Imports StandIn
Imports System.Text.RegularExpressions
Imports Vista.Loyalty.Interpreter

Namespace Connect.WebClient

    Public Interface ILogger
    End Interface

    ''' <summary>
    ''' The web-client library's logger; it writes to the same file as the site's logger.
    ''' </summary>
    Public Class Logger
        Inherits Vista.Web.Logger
        Implements ILogger

        Public Sub New(logFilePath As String, traceLog As Boolean)
            MyBase.New(logFilePath, traceLog)
        End Sub
    End Class

    Public Class Utility
        ''' <summary>
        ''' The default for Nothing, DBNull and "".
        ''' </summary>
        Public Shared Function Nz(value As Object, defaultValue As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) OrElse value.Equals("") Then Return defaultValue
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Data calls against the order database; each returns a DataSet with the columns the callers read.
    ''' </summary>
    Public Class DataServices
        Implements IDisposable

        Private ReadOnly _appId As String

        Public Sub New(appId As String)
            _appId = appId
        End Sub

        Public Sub New(appId As String, connectString As String)
            Me.New(appId)
        End Sub

        Private Shared Function Table(columns As String(), ParamArray rows As Object()()) As DataSet
            Dim data As New DataSet
            Dim result = data.Tables.Add("Table")
            For Each column In columns
                result.Columns.Add(column)
            Next
            For Each row In rows
                result.Rows.Add(row)
            Next
            Return data
        End Function

        Public Shared Function HasRows(data As DataSet) As Boolean
            Return data IsNot Nothing AndAlso data.Tables.Count > 0 AndAlso data.Tables(0).Rows.Count > 0
        End Function

        ''' <summary>
        ''' Writes a row to the error-log table.
        ''' </summary>
        Public Shared Sub ClientErrorMgr(errorNumber As Integer, message As String, source As String, appId As String)
            CinemaServer.Current.LogError(errorNumber, message, source, appId, "Client Error")
        End Sub

        ''' <summary>
        ''' Answers a query of the error-log table, tblLogVistaWebClient, of the form SELECT TOP n
        ''' [PERCENT] * FROM tblLogVistaWebClient [WHERE column = 'text' [AND ...]] [ORDER BY column
        ''' [ASC|DESC]]; message "OK", else what could not be answered. Every column is text, the
        ''' time as yyyy-MM-dd HH:mm:ss.fff, which sorts as time does.
        ''' </summary>
        Public Function GetSQLDataSet(sql As String, ByRef message As String) As DataSet
            Dim query = Regex.Match(If(sql, ""), "^\s*SELECT\s+TOP\s+(\d+)(\s+PERCENT)?\s+\*\s+FROM\s+tblLogVistaWebClient(?:\s+WHERE\s+(.+?))?(?:\s+ORDER\s+BY\s+(\w+)(?:\s+(ASC|DESC))?)?\s*$", RegexOptions.IgnoreCase)
            If Not query.Success Then
                message = "Only queries of tblLogVistaWebClient can be answered."
                Return Nothing
            End If
            Dim data = Table({"Log_dtmDateTime", "Log_strServerName", "Log_strVersion", "Log_strSource", "Log_strLoggingMethod", "Log_strSalesChannel", "Log_strDetail", "Log_strTicketDetail"})
            Dim log = data.Tables(0)
            SyncLock CinemaServer.Current.ErrorLog
                For Each entry In CinemaServer.Current.ErrorLog
                    log.Rows.Add(entry.Logged.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture), entry.ServerName, entry.Version, entry.Source, entry.LoggingMethod, entry.SalesChannel, entry.Message, entry.TicketDetail)
                Next
            End SyncLock
            Dim rows = log.Rows.Cast(Of DataRow)()
            If query.Groups(3).Success Then
                For Each condition In Regex.Split(query.Groups(3).Value, "\s+AND\s+", RegexOptions.IgnoreCase)
                    Dim test = Regex.Match(condition, "^(\w+)\s*=\s*'((?:[^']|'')*)'$")
                    If Not test.Success OrElse Not log.Columns.Contains(test.Groups(1).Value) Then
                        message = "Cannot answer the condition " & condition
                        Return Nothing
                    End If
                    Dim column = test.Groups(1).Value, value = test.Groups(2).Value.Replace("''", "'")
                    rows = rows.Where(Function(r) String.Equals(Convert.ToString(r(column)), value, StringComparison.OrdinalIgnoreCase))
                Next
            End If
            If query.Groups(4).Success Then
                Dim column = query.Groups(4).Value
                rows = If(String.Equals(query.Groups(5).Value, "DESC", StringComparison.OrdinalIgnoreCase),
                    rows.OrderByDescending(Function(r) r(column), Comparer(Of Object).Default), rows.OrderBy(Function(r) r(column), Comparer(Of Object).Default))
            End If
            Dim selected = rows.ToList()
            Dim count = CInt(query.Groups(1).Value)
            If query.Groups(2).Success Then count = CInt(Math.Ceiling(selected.Count * count / 100.0))
            Dim result = log.Clone()
            For Each row In selected.Take(count)
                result.ImportRow(row)
            Next
            data.Tables.Clear()
            data.Tables.Add(result)
            message = "OK"
            Return data
        End Function

        ''' <summary>
        ''' Column Cinema_strIsSofaEnabled (Y/N) of the cinema; isFound "Y" when the cinema exists.
        ''' </summary>
        Public Function GetCinemaSofaSetting(cinemaId As String, ByRef isFound As String) As DataSet
            Dim cinema = CinemaServer.Current.FindCinema(cinemaId)
            isFound = If(cinema Is Nothing, "N", "Y")
            If cinema Is Nothing Then Return Table({"Cinema_strIsSofaEnabled"})
            Return Table({"Cinema_strIsSofaEnabled"}, New Object() {If(cinema.SofaEnabled, "Y", "N")})
        End Function

        ''' <summary>
        ''' Column Item_strID of the loyalty membership card item the client sells; the stand-in's
        ''' clients sell none.
        ''' </summary>
        Public Function GetLoyaltyCardItem(clientId As String, ByRef outcome As String) As DataSet
            outcome = "OK"
            Return Table({"Item_strID"})
        End Function

        ''' <summary>The display names of the session's cinema (Cinema_strDisplayName, ...Alt).</summary>
        Public Function GetCinemaNameBySession(sessionId As Integer, cinemaId As String, includeCinemaOperator As Boolean, ByRef outcome As String) As DataSet
            Dim cinema = CinemaServer.Current.FindCinema(cinemaId)
            outcome = If(cinema Is Nothing, "Not found", "OK")
            If cinema Is Nothing Then Return Table({"Cinema_strDisplayName", "Cinema_strDisplayNameAlt"})
            Return Table({"Cinema_strDisplayName", "Cinema_strDisplayNameAlt"}, New Object() {cinema.Name, cinema.NameAlt})
        End Function

        ''' <summary>CinOperator_strName: the company running the cinema, the cinema itself here.</summary>
        Public Function GetCinemaOpName(cinemaId As String, sessionId As String, ByRef result As String) As DataSet
            Dim cinema = CinemaServer.Current.FindCinema(cinemaId)
            result = If(cinema Is Nothing, "Not found", "OK")
            If cinema Is Nothing Then Return Table({"CinOperator_strName"})
            Return Table({"CinOperator_strName"}, New Object() {cinema.Name})
        End Function

        ''' <summary>How the cinema's SMS numbers are written: its country code and the leading digits to drop.</summary>
        Public Function GetCinemaPhoneDetails(cinemaId As String, ByRef outcome As String) As DataSet
            Dim cinema = CinemaServer.Current.FindCinema(cinemaId)
            outcome = If(cinema Is Nothing, "Not found", "OK")
            If cinema Is Nothing Then Return Table({"Cinema_strPhoneCountryCode", "Cinema_intRemovePhoneLeadingDigits"})
            Return Table({"Cinema_strPhoneCountryCode", "Cinema_intRemovePhoneLeadingDigits"}, New Object() {cinema.PhoneCountryCode, cinema.RemovePhoneLeadingDigits})
        End Function

        ''' <summary>The cinema's print-at-home flag and e-mail sender (Cinema_strPrint@Home, Cinema_strP@H_...).</summary>
        Public Function GetCinemaList(cinemaOperatorId As String, siteGroupId As String, includeClosed As Boolean, includeCinemaOperator As Boolean, language As String, cinemaId As String, ByRef outcome As String) As DataSet
            Dim columns = {"Cinema_strPrint@Home", "Cinema_strP@H_EmailDisplayName", "Cinema_strP@H_EmailFromAddress", "Cinema_strP@H_EmailCopyAddress"}
            Dim cinema = CinemaServer.Current.FindCinema(cinemaId)
            outcome = If(cinema Is Nothing, "Not found", "OK")
            If cinema Is Nothing Then Return Table(columns)
            Return Table(columns, New Object() {If(cinema.PrintAtHome, "Y", "N"), cinema.Name, ConfigurationManager.AppSettings("EmailFromAddress"), ""})
        End Function

        ''' <summary>The names and time of the session for the SMS ticket.</summary>
        Public Function GetSMSSessionData(cinemaId As String, sessionId As String, ByRef whereFrom As String) As DataSet
            Dim columns = {"Movie_strName", "Movie_strName_2", "Movie_strShortName", "Movie_strShortName_2", "Cinema_strName", "Cinema_strName_2", "Cinema_strNameShort",
                "Cinema_strNameShort_2", "Screen_strName", "Session_dtmDate_Time"}
            Dim server = CinemaServer.Current
            Dim id As Integer
            Dim session = If(Integer.TryParse(sessionId, id), server.FindSession(id), Nothing)
            whereFrom = "SessionData"
            If session Is Nothing OrElse session.CinemaId <> cinemaId Then Return Table(columns)
            Dim film = server.FindFilm(session.FilmId)
            Dim cinema = server.FindCinema(cinemaId)
            Return Table(columns, New Object() {film.Title, film.TitleAlt, film.Title, film.TitleAlt, cinema.Name, cinema.NameAlt, cinema.Name, cinema.NameAlt,
                server.GetScreen(session).Name, session.Showtime})
        End Function

        ''' <summary>
        ''' WebPay_strCardDetailsInVista and WebPay_strResultPages of the card type's bank service: the
        ''' pages a web payment may return from; no row for a bank service the gateway does not run.
        ''' </summary>
        Public Function GetPayTypeServiceSettings(cardType As String, bankService As String, cinemaId As String, clientId As String) As DataSet
            Dim payment = CinemaServer.Current.Payment
            Dim columns = {"WebPay_strCardDetailsInVista", "WebPay_strResultPages"}
            Return If(bankService = payment.BankService, Table(columns, New Object() {payment.CardDetailsInVista, payment.ResultPages}), Table(columns))
        End Function

        Public Function GetOrderHistoryEmailSent(cinemaId As String, transactionNumber As Integer) As Boolean
            Dim record = CinemaServer.Current.GetOrderHistory(cinemaId, transactionNumber)
            Return record IsNot Nothing AndAlso record.ConfirmationEmailSent
        End Function

        Public Sub UpdateOrderHistoryEmailSent(cinemaId As String, transactionNumber As Integer)
            CinemaServer.Current.MarkConfirmationEmailSent(cinemaId, transactionNumber)
        End Sub

        ''' <summary>The history id of the cinema's transaction: its booking number.</summary>
        Public Function GetOrderHistoryID(cinemaId As String, transactionNumber As String, clientId As String, ByRef info As String) As String
            Dim number As Integer
            Dim record = If(Integer.TryParse(transactionNumber, number), CinemaServer.Current.GetOrderHistory(cinemaId, number), Nothing)
            info = If(record Is Nothing, "Not found", "OK")
            Return If(record Is Nothing, "", cinemaId & "|" & number)
        End Function

        Private Shared Function HistoryRecord(historyId As String) As OrderRecord
            Dim parts = If(historyId, "").Split("|"c)
            Return If(parts.Length = 2, CinemaServer.Current.GetOrderHistory(parts(0), CInt(parts(1))), Nothing)
        End Function

        ''' <summary>The tickets of a completed order, one row each.</summary>
        Public Function GetOrderConfirmationTicketListByHID(historyId As String, ByRef info As String) As DataSet
            Dim columns = {"Price_strCode", "Price_strDescription", "Price_strDescriptionAlt", "OrderTH_strLoyaltyRecognitionId", "OrderTH_intPackageGroupNo", "OrderTH_intTicketPriceInCents",
                "OrderTH_intDiscountInCents", "SeatCount", "OrderTH_strVoucherBarcode"}
            Dim record = HistoryRecord(historyId)
            info = If(record Is Nothing, "Not found", "OK")
            If record Is Nothing Then Return Table(columns)
            Return Table(columns, record.Sessions.SelectMany(Function(s) s.Tickets).Select(Function(t) New Object() {t.TicketTypeCode, t.Description, t.DescriptionAlt,
                t.LoyaltyRecognitionId, 0, t.PriceInCents, 0, t.SeatCount, t.VoucherBarcode}).ToArray())
        End Function

        ''' <summary>The concession items of a completed order, one row each.</summary>
        Public Function GetOrderConfirmationInventoryByHID(historyId As String, ByRef info As String) As DataSet
            Dim columns = {"Item_strItemDescription", "Item_strItemDescriptionAlt", "OrderIH_intQty", "OrderIH_intPriceInCents", "OrderIH_intDiscountInCents", "OrderIH_intDiscountQty"}
            Dim record = HistoryRecord(historyId)
            info = If(record Is Nothing, "Not found", "OK")
            If record Is Nothing Then Return Table(columns)
            Return Table(columns, record.Sessions.SelectMany(Function(s) s.Concessions).Select(Function(c) New Object() {c.Description, c.DescriptionAlt, c.Quantity, c.PriceInCents, 0, 0}).ToArray())
        End Function

        ''' <summary>The seats of a completed order, one row each.</summary>
        Public Function GetOrderConfirmationSeatDataByHID(historyId As String, ByRef info As String) As DataSet
            Dim columns = {"Price_strCode", "OrderTH_strSeatRowId", "OrderTH_strSeatNum"}
            Dim record = HistoryRecord(historyId)
            info = If(record Is Nothing, "Not found", "OK")
            If record Is Nothing Then Return Table(columns)
            Return Table(columns, (From s In record.Sessions From t In s.Tickets From seat In t.Seats Let p = seat.Split("|"c) Select New Object() {t.TicketTypeCode, p(1), p(2)}).ToArray())
        End Function

        ''' <summary>The makes of mobile phone SMS tickets can be sent to (Mobile_strMake); message "OK".</summary>
        Public Function GetMobileList(ByRef message As String) As DataSet
            message = "OK"
            Return Table({"Mobile_strMake"}, CinemaServer.Current.MobilePhones.Select(Function(p) p.Key).Distinct().Select(Function(m) New Object() {m}).ToArray())
        End Function

        ''' <summary>The models of the make (Mobile_strModel); message "OK".</summary>
        Public Function GetMobileList(make As String, ByRef message As String) As DataSet
            message = "OK"
            Return Table({"Mobile_strModel"}, CinemaServer.Current.MobilePhones.Where(Function(p) p.Key = make).Select(Function(p) New Object() {p.Value}).ToArray())
        End Function

        ''' <summary>Whether the cinema has promotion codes; result "OK".</summary>
        Public Function HasActivePromotions(cinemaId As String, ByRef result As String) As Boolean
            result = "OK"
            Return CinemaServer.Current.Promotions.Any(Function(p) p.CinemaId = cinemaId)
        End Function

        ''' <summary>Column CinOperator_strCode: the session's cinema operator (the cinema itself here).</summary>
        Public Function GetSessionDetail(cinemaId As String, sessionId As Integer, ByRef result As String) As DataSet
            Dim session = CinemaServer.Current.FindSession(sessionId)
            result = If(session Is Nothing, "Not found", "OK")
            If session Is Nothing Then Return Table({"CinOperator_strCode"})
            Return Table({"CinOperator_strCode"}, New Object() {session.CinemaId})
        End Function

        ''' <summary>
        ''' The items of the cinema's promotion with the code, one row each: PromotionH_strCode,
        ''' Item_strItemId, PromotionD_strRptCode, PromotionD_intPrice, PromotionD_decDiscount,
        ''' PromotionD_intPriceOff, PromotionH_strPromCode. Codes match without regard to case.
        ''' </summary>
        Public Function GetPromotionDetails(cinemaId As String, membership As String, promotionCode As String, ByRef result As String) As DataSet
            result = "OK"
            Dim data As New DataSet
            Dim rows = data.Tables.Add("Table")
            rows.Columns.Add("PromotionH_strCode")
            rows.Columns.Add("Item_strItemId")
            rows.Columns.Add("PromotionD_strRptCode")
            rows.Columns.Add("PromotionD_intPrice", GetType(Integer))
            rows.Columns.Add("PromotionD_decDiscount", GetType(Decimal))
            rows.Columns.Add("PromotionD_intPriceOff", GetType(Integer))
            rows.Columns.Add("PromotionH_strPromCode")
            For Each promotion In CinemaServer.Current.Promotions.Where(Function(p) p.CinemaId = cinemaId AndAlso String.Equals(p.Code, promotionCode, StringComparison.OrdinalIgnoreCase))
                For Each item In promotion.Items
                    rows.Rows.Add(promotion.Code, item.ItemId, promotion.ReportCode, If(item.PriceInCents.HasValue, CObj(item.PriceInCents.Value), DBNull.Value),
                        If(item.DiscountPercent.HasValue, CObj(item.DiscountPercent.Value), DBNull.Value), If(item.PriceOffInCents.HasValue, CObj(item.PriceOffInCents.Value), DBNull.Value), promotion.Code)
                Next
            Next
            Return data
        End Function

        ''' <summary>
        ''' The item's names: Item_strDescription, Item_strDescriptionAlt, Item_strExtendedDescription,
        ''' Item_strAltExtendedDescription; errorText "OK" when found.
        ''' </summary>
        Public Function GetConcessionItemDetail(cinemaId As String, itemId As String, clientId As String, ByRef errorText As String) As DataSet
            Dim columns = {"Item_strDescription", "Item_strDescriptionAlt", "Item_strExtendedDescription", "Item_strAltExtendedDescription"}
            Dim item = CinemaServer.Current.ConcessionItems.FirstOrDefault(Function(c) c.CinemaId = cinemaId AndAlso c.Id = itemId)
            errorText = If(item Is Nothing, "Not found", "OK")
            If item Is Nothing Then Return Table(columns)
            Return Table(columns, New Object() {item.Description, item.DescriptionAlt, item.ExtendedDescription, item.ExtendedDescriptionAlt})
        End Function

        ''' <summary>
        ''' The contents of a ticket package, one row each: PPack_strType "T" for a ticket
        ''' (Price_strDescription/Alt) or "I" for an item (Item_strItemDescription/Alt), with
        ''' PPack_intQuantity, PPack_strPackageDesc and Price_strTicket_Type_Description(_2).
        ''' </summary>
        Public Function GetTicketPackageDetail(cinemaId As String, sessionId As Integer, ticketTypeCode As String, ByRef result As String) As DataSet
            Dim columns = {"PPack_strPackageDesc", "PPack_strType", "PPack_intQuantity", "Price_strTicket_Type_Description", "Price_strTicket_Type_Description_2",
                           "Price_strDescription", "Price_strDescriptionAlt", "Item_strItemDescription", "Item_strItemDescriptionAlt"}
            Dim server = CinemaServer.Current
            Dim session = server.FindSession(sessionId)
            Dim ticketTypes = If(session Is Nothing OrElse session.CinemaId <> cinemaId, New List(Of TicketTypeData), server.GetTicketTypes(session))
            Dim package = ticketTypes.FirstOrDefault(Function(t) t.Code = ticketTypeCode)
            result = If(package Is Nothing, "Not found", "OK")
            If package Is Nothing Then Return Table(columns)
            Dim rows As New List(Of Object())
            For Each child In package.Children
                Dim ticket = ticketTypes.First(Function(t) t.Code = child.Key)
                rows.Add(New Object() {package.Description, "T", child.Value, package.Description, package.DescriptionAlt, ticket.Description, ticket.DescriptionAlt, "", ""})
            Next
            For Each child In package.ChildItems
                Dim item = server.ConcessionItems.First(Function(c) c.CinemaId = cinemaId AndAlso c.Id = child.Key)
                rows.Add(New Object() {package.Description, "I", child.Value, package.Description, package.DescriptionAlt, "", "", item.Description, item.DescriptionAlt})
            Next
            Return Table(columns, rows.ToArray())
        End Function

        ''' <summary>
        ''' The barcodes of a ticket type, one row each: TTypeBarcode_strBarcode and
        ''' Price_strTicket_Type_Description(_2).
        ''' </summary>
        Public Function GetTicketBarcodes(cinemaId As String, ticketTypeCode As String, ByRef result As String) As DataSet
            Dim columns = {"Price_strTicket_Type_Description", "Price_strTicket_Type_Description_2", "TTypeBarcode_strBarcode"}
            Dim ticketType = CinemaServer.Current.Sessions.Where(Function(s) s.CinemaId = cinemaId).
                SelectMany(Function(s) CinemaServer.Current.GetTicketTypes(s)).FirstOrDefault(Function(t) t.Code = ticketTypeCode)
            result = If(ticketType Is Nothing, "Not found", "OK")
            If ticketType Is Nothing Then Return Table(columns)
            Return Table(columns, ticketType.Barcodes.Select(Function(b) New Object() {ticketType.Description, ticketType.DescriptionAlt, b}).ToArray())
        End Function

        ''' <summary>The ticket type of the session: Price_strTicket_Type_Description(_2); result "OK" when it is sold.</summary>
        Public Function GetTicketTypeDetail(cinemaId As String, sessionId As Integer, ticketTypeCode As String, ByRef result As String) As DataSet
            Dim columns = {"Price_strTicket_Type_Description", "Price_strTicket_Type_Description_2"}
            Dim session = CinemaServer.Current.FindSession(sessionId)
            Dim ticketType = If(session Is Nothing OrElse session.CinemaId <> cinemaId, Nothing, CinemaServer.Current.GetTicketTypes(session).FirstOrDefault(Function(t) t.Code = ticketTypeCode))
            result = If(ticketType Is Nothing, "Not found", "OK")
            If ticketType Is Nothing Then Return Table(columns)
            Return Table(columns, New Object() {ticketType.Description, ticketType.DescriptionAlt})
        End Function

        ''' <summary>The stand-in's cinemas all take part in the loyalty programme when the site has loyalty integration.</summary>
        Public Function IsCinemaLoyaltyEnabled(cinemaId As String) As Boolean
            Return CinemaServer.Current.FindCinema(cinemaId) IsNot Nothing AndAlso CinemaServer.Current.GetSetting("HasLoyaltyIntegration") = "Y"
        End Function

        ''' <summary>The print stream of the user session's last booking with its vouchers (OrderP_... columns), no row without one; message "OK".</summary>
        Public Function GetPrintStream(browserSessionId As String, printDocumentType As String, ByRef message As String) As DataSet
            Dim columns = {"OrderP_strPrintSteam", "OrderP_strCinemaID", "OrderP_intVistaBookingNumber", "OrderP_strCustomerEmail", "OrderP_strCustomerName",
                "OrderP_strCustomerAddress1", "OrderP_strCustomerAddress2", "OrderP_strCustomerZipCode"}
            Dim record = CinemaServer.Current.GetCompletedOrder(browserSessionId)
            message = "OK"
            If record Is Nothing Then Return Table(columns)
            Dim address = Function(line As String) If(record.CustomerAddress.ContainsKey(line), record.CustomerAddress(line), "")
            Return Table(columns, New Object() {CinemaServer.Current.GetPrintStream(record, True), record.CinemaId, record.BookingNumber, record.CustomerEmail, record.CustomerName,
                address("Address1"), address("Address2"), address("ZipCode")})
        End Function

        ''' <summary>
        ''' Carries a value in digits only (for URLs and MD): SET_NUM writes each character as its
        ''' three-digit character code, GET_NUM reads such digits back.
        ''' </summary>
        Public Shared Function InvokeNum(action As String, value As String) As String
            value = If(value, "")
            Select Case action
                Case "SET_NUM"
                    Return String.Concat(value.Select(Function(c) AscW(c).ToString("000")))
                Case "GET_NUM"
                    Return String.Concat(Enumerable.Range(0, value.Length \ 3).Select(Function(i) ChrW(Integer.Parse(value.Substring(i * 3, 3)))))
                Case Else
                    Throw New ArgumentException("Unknown action " & action)
            End Select
        End Function

        ''' <summary>
        ''' The bank service web payments of the card type go through, with the fields its 3-D
        ''' Secure steps pass (WebPay_str... columns); message "OK".
        ''' </summary>
        Public Function GetPayTypeBankService(cardType As String, cinemaId As String, ByRef message As String) As DataSet
            Dim payment = CinemaServer.Current.Payment
            message = "OK"
            Return Table({"WebPay_strBankService", "WebPay_strLinkPage", "WebPay_strCCTwoPhase", "WebPay_strVista3DSInputFields2", "WebPay_strVista3DSOutputFields2", "WebPay_strVista3DSReturnFields"},
                New Object() {payment.BankService, payment.LinkPage, payment.TwoPhase, payment.InputFields, payment.OutputFields, payment.ReturnFields})
        End Function

        ''' <summary>Keeps the member's account activation at the loyalty server: whether it is activated, and its activation code.</summary>
        Public Sub CreateLoyaltyMemberActivation(memberId As String, isActivated As Boolean, activationCode As String, email As String)
            CinemaServer.Current.SetMemberActivation(memberId, isActivated, activationCode)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The visitor's order as the web-client library works on it: a copy of the stored order
    ''' that PersistOrder saves back. Bookings go to the sales server.
    ''' </summary>
    Public Class Order
        Private ReadOnly _record As OrderRecord

        ''' <summary>
        ''' Loads the user session's order, or starts a new one (stored on the first PersistOrder), with
        ''' the member signed in on the session; outcome "OK".
        ''' </summary>
        Public Sub New(sessionId As String, appId As String, ByRef outcome As String, connectString As String, debugFlag As String, keepOrderLocked As Boolean)
            Dim stored = CinemaServer.Current.GetOrder(sessionId)
            _record = If(stored Is Nothing OrElse stored.IsCompleted, New OrderRecord With {.UserSessionId = sessionId, .LastUpdated = Date.Now}, stored)
            LoyaltyMemberData = CinemaServer.Current.ToLoyaltyMember(CinemaServer.Current.GetSessionMember(sessionId))
            outcome = "OK"
        End Sub

        Public ReadOnly Property UserId As String
            Get
                Return _record.UserSessionId
            End Get
        End Property

        Public Property CinemaID As String
            Get
                Return _record.CinemaId
            End Get
            Set(value As String)
                _record.CinemaId = value
            End Set
        End Property

        Public Property CurrentSessionID As String
            Get
                Return _record.CurrentSessionId
            End Get
            Set(value As String)
                _record.CurrentSessionId = If(value, "")
            End Set
        End Property

        Public Property ClientID As String
            Get
                Return _record.ClientId
            End Get
            Set(value As String)
                _record.ClientId = value
            End Set
        End Property

        Public Property WorkstationName As String
            Get
                Return _record.WorkstationName
            End Get
            Set(value As String)
                _record.WorkstationName = value
            End Set
        End Property

        Public Property ClientClass As String
            Get
                Return _record.ClientClass
            End Get
            Set(value As String)
                _record.ClientClass = value
            End Set
        End Property

        ''' <summary>The visitor chooses seats; the sales server leaves allocation to them.</summary>
        Public Property UserSelectedSeating As Boolean

        Public ReadOnly Property LastUpdated As Date
            Get
                Return _record.LastUpdated
            End Get
        End Property

        Public ReadOnly Property PaymentStarted As Boolean
            Get
                Return _record.PaymentStarted
            End Get
        End Property

        Public ReadOnly Property OrderValueinCents As Long
            Get
                Return StandIn.OrderTotalInCents(_record)
            End Get
        End Property

        ''' <summary>The booking number of the completed order, 0 before; it numbers the sales transaction too.</summary>
        Public ReadOnly Property VistaBookingNumber As Integer
            Get
                Return If(_record.BookingNumber, 0)
            End Get
        End Property

        Public ReadOnly Property VistaTransNumber As Integer
            Get
                Return VistaBookingNumber
            End Get
        End Property

        ''' <summary>
        ''' The card details kept for the order's web payment (OrderWP_str... columns), one row;
        ''' message "OK".
        ''' </summary>
        Public Function GetWebPaymentData(userId As String, ByRef message As String) As DataSet
            Dim columns = {"BankService", "CardType", "Email", "CustName", "Phone", "MobileMake", "MobileModel", "SMSChecked", "LoyaltyCardNumber", "Language", "WSCode",
                "CardNumber", "CardExpiryMonth", "CardExpiryYear", "CardValidMonth", "CardValidYear", "CardIssueNum", "ZipCode", "GatewayAuthID", "VistaTransRef"}
            Dim data As New DataSet
            Dim table = data.Tables.Add("Table")
            For Each column In columns
                table.Columns.Add("OrderWP_str" & column)
            Next
            Dim stored = _record.WebPaymentData
            table.Rows.Add(columns.Select(Function(c) If(stored.ContainsKey("OrderWP_str" & c) AndAlso stored("OrderWP_str" & c) IsNot Nothing, CObj(stored("OrderWP_str" & c)), DBNull.Value)).ToArray())
            message = "OK"
            Return data
        End Function

        ''' <summary>
        ''' The gateway's purchase that ends a 3-D Secure payment: the issuer's answer (PA_RES) must
        ''' pass this order and amount, and the card be accepted. 0 when paid, with the payment's
        ''' reference as CONTACTREF when asked for; -14 when declined.
        ''' </summary>
        Public Function VistaPaymentRequest(action As String, amountInCents As Long, wsCode As String, cardNumber As String, cardType As String, expiryMonth As String, expiryYear As String,
                                            validMonth As String, validYear As String, issueNumber As String, cvc As String, isWebPayment As Boolean, parameters As Hashtable,
                                            outputFields As String, ByRef message As String) As Integer
            Dim server = CinemaServer.Current
            Dim month, year As Integer
            Dim expiry As Date? = If(Integer.TryParse(expiryMonth, month) AndAlso Integer.TryParse(expiryYear, year) AndAlso month >= 1 AndAlso month <= 12, New Date(year, month, 1), CType(Nothing, Date?))
            message = CinemaServer.GetDeclineReason(cardNumber, expiry)
            If message Is Nothing AndAlso Not server.Finish3DSecure(_record.UserSessionId, CInt(amountInCents), CStr(parameters("PA_RES"))) Then message = "The card holder did not pass 3-D Secure."
            If message IsNot Nothing Then
                server.RecordFailedPayment(_record.UserSessionId)
                Return CinemaServer.PaymentDeclined
            End If
            Dim reference = server.RecordPayment(_record.UserSessionId, CInt(amountInCents), cardType, cardNumber)
            If If(outputFields, "").Split(";"c).Contains("CONTACTREF") Then parameters("CONTACTREF") = reference
            message = "OK"
            Return CinemaServer.PaymentOk
        End Function

        ''' <summary>
        ''' The loyalty browser session of the user's order: that of its signed-in member; visitors
        ''' who have not signed in have none. Message "OK".
        ''' </summary>
        Public Shared Function GetLoyaltyBrowserSession(userId As String, appId As String, connectString As String, ByRef message As String) As String
            message = "OK"
            Return CinemaServer.Current.GetLoyaltySessionId(userId)
        End Function

        Public ReadOnly Property Sessions As New Sessions(Me)

        Public ReadOnly Property Concessions As New Concessions(Me)

        ''' <summary>The promotion code the visitor entered last.</summary>
        Public Property LastPromotionCode As String
            Get
                Return _record.LastPromotionCode
            End Get
            Set(value As String)
                _record.LastPromotionCode = If(value, "")
            End Set
        End Property

        Public ReadOnly Property AllTickets As IEnumerable(Of Ticket)
            Get
                Return _record.Sessions.SelectMany(Function(s) s.Tickets).Select(Function(t) New Ticket(t)).ToList()
            End Get
        End Property

        Friend ReadOnly Property Record As OrderRecord
            Get
                Return _record
            End Get
        End Property

        ''' <summary>
        ''' Saves the order, with the seats it holds, to the order database.
        ''' </summary>
        Public Function PersistOrder(ByRef outcome As String) As Boolean
            CinemaServer.Current.SaveOrder(_record)
            outcome = "OK"
            Return True
        End Function

        ''' <summary>How the order is paid: in full, not at all (paid at the cinema), or nothing to pay.</summary>
        Public Enum BookingType
            Paid
            UnPaid
            Zero_Value
        End Enum

        Public Enum ValidateLoyaltyMemberMode
            vlmmLogin
            vlmmUpdate
            Kiosk
        End Enum

        Public ReadOnly Property CustomerID As String
            Get
                Return _record.UserSessionId
            End Get
        End Property

        Public Property CustomerEmail As String
            Get
                Return _record.CustomerEmail
            End Get
            Set(value As String)
                _record.CustomerEmail = value
            End Set
        End Property

        Public Property CustomerPhone As String
            Get
                Return _record.CustomerPhone
            End Get
            Set(value As String)
                _record.CustomerPhone = value
            End Set
        End Property

        ''' <summary>The loyalty member the sales server books the order for.</summary>
        Public Property CustomerMemberCode As String
            Get
                Return If(_record.CustomerMemberCode, "")
            End Get
            Set(value As String)
                _record.CustomerMemberCode = value
            End Set
        End Property

        ''' <summary>The customer's address, kept with the order for the sales server.</summary>
        Public WriteOnly Property CustomerZipCode As String
            Set(value As String)
                _record.CustomerAddress("ZipCode") = value
            End Set
        End Property

        Public WriteOnly Property CustomerAddress1 As String
            Set(value As String)
                _record.CustomerAddress("Address1") = value
            End Set
        End Property

        Public WriteOnly Property CustomerAddress2 As String
            Set(value As String)
                _record.CustomerAddress("Address2") = value
            End Set
        End Property

        Public WriteOnly Property CustomerSuburb As String
            Set(value As String)
                _record.CustomerAddress("Suburb") = value
            End Set
        End Property

        Public WriteOnly Property CustomerCity As String
            Set(value As String)
                _record.CustomerAddress("City") = value
            End Set
        End Property

        Public WriteOnly Property CustomerState As String
            Set(value As String)
                _record.CustomerAddress("State") = value
            End Set
        End Property

        ''' <summary>The phone the customer gave; the site asks for one number only.</summary>
        Public ReadOnly Property CustomerMobilePhone As String
            Get
                Return _record.CustomerPhone
            End Get
        End Property

        Public ReadOnly Property BookingRef As String
            Get
                Return CStr(VistaBookingNumber)
            End Get
        End Property

        Public ReadOnly Property VistaBookingId As String
            Get
                Return If(_record.BookingNumber.HasValue, _record.CinemaId & "-" & _record.BookingNumber.Value, "")
            End Get
        End Property

        Public ReadOnly Property BFeeValueinCents As Integer
            Get
                Return _record.Sessions.SelectMany(Function(s) s.Tickets).Sum(Function(t) t.BookingFeeInCents)
            End Get
        End Property

        Public ReadOnly Property TicketValueinCents As Integer
            Get
                Return _record.Sessions.SelectMany(Function(s) s.Tickets).Sum(Function(t) t.PriceInCents)
            End Get
        End Property

        Public ReadOnly Property ConcessionValueinCents As Integer
            Get
                Return _record.Sessions.SelectMany(Function(s) s.Concessions).Sum(Function(c) c.Quantity * c.PriceInCents)
            End Get
        End Property

        ''' <summary>Tickets and concession items in the order.</summary>
        Public ReadOnly Property TotalOrderCount As Integer
            Get
                Return _record.Sessions.Sum(Function(s) s.Tickets.Count + s.Concessions.Sum(Function(c) c.Quantity))
            End Get
        End Property

        ''' <summary>The order buys a loyalty membership.</summary>
        Public ReadOnly Property IsLoyaltyMembershipPurchase As Boolean
            Get
                Return CinemaServer.Current.IsMembershipPurchase(_record)
            End Get
        End Property

        Public Property LoyaltyLocalTimeoutSecs As Integer

        ''' <summary>
        ''' Looks the member up at the loyalty server by card number (parameters(0)), in the club
        ''' parameters(1) when given, and keeps them on the order's user session for the loyalty
        ''' session timeout; 0 with the member's index in defaultIndex, or -1 with no member.
        ''' </summary>
        Public Function ValidateLoyaltyMember(mode As ValidateLoyaltyMemberMode, parameters As String(), ByRef defaultIndex As Integer, viaSalesServer As Boolean, localSettings As String,
                                              isLogin As Boolean, loyaltySessionId As String, ByRef group As String) As Integer
            Dim server = CinemaServer.Current
            Dim member = server.LoyaltyMembers.FirstOrDefault(Function(m) m.CardNumber = parameters(0) AndAlso (parameters.Length < 2 OrElse CStr(m.ClubId) = parameters(1)))
            LoyaltyMemberData = server.ToLoyaltyMember(member)
            defaultIndex = If(member Is Nothing, -1, 0)
            If member Is Nothing Then Return -1
            server.SetSessionMember(_record.UserSessionId, member.Id, Date.Now.AddSeconds(CInt(server.GetSetting("LoyaltySessionTimeout"))))
            Return 0
        End Function

        ''' <summary>Keeps the gateway's error text for the payment error page (OrderWP_strErrorMessage/Alt).</summary>
        Public Sub SetWebPaymentErrorMessage(message As String, messageAlt As String, ByRef outcome As String)
            _record.WebPaymentData("OrderWP_strErrorMessage") = message
            _record.WebPaymentData("OrderWP_strErrorMessageAlt") = messageAlt
            CinemaServer.Current.SaveOrder(_record)
            outcome = "OK"
        End Sub

        ''' <summary>
        ''' Commits the paid order at the sales server: it is completed with a booking number (also its
        ''' history id), its seats stay sold. An order not yet paid in full is refused unless it is an
        ''' unpaid booking. 0 when committed, with outcome "OK".
        ''' </summary>
        Public Function ActionVistaPaymentCompletionPhase(request As Services.Requests.ActionVistaPaymentCompletionPhaseRequest, commit As Boolean, includeHistory As Boolean,
                                                          finishTransaction As Boolean, ByRef orderHistoryId As String, ByRef outcome As String) As Integer
            Dim server = CinemaServer.Current
            Dim stored = server.GetOrder(_record.UserSessionId)
            If stored Is Nothing OrElse stored.IsCompleted Then
                outcome = "There is no order in progress to commit."
                Return -1
            End If
            If Not request.UnpaidBooking AndAlso stored.Payments.Sum(Function(p) p.AmountInCents) < StandIn.OrderTotalInCents(stored) Then
                outcome = "The order has not been paid in full."
                Return -1
            End If
            If Not String.IsNullOrEmpty(request.BookingName) AndAlso String.IsNullOrEmpty(stored.CustomerName) Then
                stored.CustomerName = request.BookingName
                server.SaveOrder(stored)
            End If
            If LoyaltyMemberData IsNot Nothing Then server.UsePoints(LoyaltyMemberData.MemberId, StandIn.PointsUsed(stored))
            _record.BookingNumber = server.CompleteOrder(_record.UserSessionId)
            _record.IsCompleted = True
            orderHistoryId = CStr(_record.BookingNumber)
            outcome = "OK"
            Return 0
        End Function

        ''' <summary>
        ''' Sends the order's payments to the sales server ahead of committing it (the split payment
        ''' process; ActionVistaPaymentCompletionPhase commits): the customer's details are kept, each
        ''' payment is recorded and the payment counts as started. 0 when recorded, with the booking id;
        ''' -2 when there is no order in progress.
        ''' </summary>
        Public Function ActionVistaPayment(request As Services.Requests.ActionVistaPaymentRequest, payments As PaymentData(), ByRef success As Boolean, ByRef external As Boolean,
                                           ByRef singleSignOn As Boolean, ByRef loyaltyTransactionId As String, ByRef bookingId As String) As Integer
            Dim server = CinemaServer.Current
            Dim stored = server.GetOrder(_record.UserSessionId)
            success = stored IsNot Nothing AndAlso Not stored.IsCompleted
            If Not success Then Return -2
            If Not String.IsNullOrEmpty(request.BookingName) Then _record.CustomerName = request.BookingName
            _record.PaymentStarted = True
            server.SaveOrder(_record)
            For Each payment In payments
                server.RecordPayment(_record.UserSessionId, payment.PaymentValueinCents, payment.CardType, payment.CardNumber)
            Next
            bookingId = VistaBookingId
            Return 0
        End Function

        ''' <summary>
        ''' Keeps the card and transaction details of an external payment with the order (the
        ''' OrderWP_str... columns that the finish page reads); message "OK".
        ''' </summary>
        Public Sub RecordWebPaymentData(payment As PaymentData, cardType As String, bankService As String, cardName As String, zipCode As String, mobileMake As String,
                                        mobileModel As String, sendSms As Boolean, loyaltyCardNumber As String, language As String, gatewayAuthId As String,
                                        transactionNumber As String, cardDetailsInVista As String, cardIssueNumber As String, ByRef message As String)
            Dim server = CinemaServer.Current
            Dim record = server.GetOrder(_record.UserSessionId)
            Dim data = record.WebPaymentData
            data("OrderWP_strCardType") = cardType
            data("OrderWP_strBankService") = bankService
            data("OrderWP_strCustName") = cardName
            data("OrderWP_strEmail") = record.CustomerEmail
            data("OrderWP_strPhone") = record.CustomerPhone
            data("OrderWP_strZipCode") = zipCode
            data("OrderWP_strMobileMake") = mobileMake
            data("OrderWP_strMobileModel") = mobileModel
            data("OrderWP_strSMSChecked") = If(sendSms, "Y", "N")
            data("OrderWP_strLoyaltyCardNumber") = loyaltyCardNumber
            data("OrderWP_strLanguage") = language
            data("OrderWP_strWSCode") = payment.PaymentWSCode
            data("OrderWP_strCardNumber") = payment.CardNumber
            data("OrderWP_strCardIssueNum") = cardIssueNumber
            data("OrderWP_strGatewayAuthID") = gatewayAuthId
            data("OrderWP_strVistaTransRef") = transactionNumber
            server.SaveOrder(record)
            message = "OK"
        End Sub

        ''' <summary>The loyalty members the last LoyaltyMemberSearch found.</summary>
        Public Property LoyaltyMemberList As List(Of LoyaltyMember)

        ''' <summary>
        ''' Looks up the members at the loyalty server that match every search value given (names and
        ''' e-mail address without regard to case) into LoyaltyMemberList; their number, message "OK".
        ''' </summary>
        Public Function LoyaltyMemberSearch(cardNumber As String, firstName As String, lastName As String, email As String, viaSalesServer As Boolean, localSettings As String,
                                            ByRef message As String) As Integer
            Dim matches = Function(given As String, value As String) String.IsNullOrEmpty(given) OrElse String.Equals(given, value, StringComparison.OrdinalIgnoreCase)
            Dim server = CinemaServer.Current
            LoyaltyMemberList = server.LoyaltyMembers.Where(Function(m) matches(cardNumber, m.CardNumber) AndAlso matches(firstName, m.FirstName) AndAlso matches(lastName, m.LastName) AndAlso
                matches(email, m.Email)).Select(AddressOf server.ToLoyaltyMember).ToList()
            message = "OK"
            Return LoyaltyMemberList.Count
        End Function

        ''' <summary>Keeps the order's signed-in member signed in for timeoutSeconds more.</summary>
        Public Sub RefreshBrowserSession(loyaltySessionId As String, timeoutSeconds As Integer, absoluteTimeoutSeconds As Integer, ByRef message As String)
            Dim member = CinemaServer.Current.GetSessionMember(_record.UserSessionId)
            If member IsNot Nothing Then CinemaServer.Current.SetSessionMember(_record.UserSessionId, member.Id, Date.Now.AddSeconds(timeoutSeconds))
            message = "OK"
        End Sub

        ''' <summary>Payment may start again from the beginning.</summary>
        Public Sub ResetPaymentStatus()
            _record.PaymentStarted = False
            CinemaServer.Current.SaveOrder(_record)
        End Sub

        ''' <summary>
        ''' Cancels the user session's order at the server without loading it first.
        ''' </summary>
        Public Shared Sub CancelOrderDirect(userSessionId As String, appId As String, connectString As String, ByRef queryUrl As String)
            CinemaServer.Current.CancelOrder(userSessionId)
        End Sub

        ''' <summary>
        ''' Cancels the order at the server; False, with the reason in outcome, when it cannot be.
        ''' </summary>
        Public Function Cancel(ByRef outcome As String) As Boolean
            If CinemaServer.Current.CancelOrder(_record.UserSessionId) Then
                _record.Sessions.Clear()
                outcome = "OK"
                Return True
            End If
            outcome = "The order is complete and cannot be cancelled."
            Return False
        End Function

        Public Function MoveOrderForCancelling(ByRef outcome As String) As Boolean
            Return Cancel(outcome)
        End Function

        ''' <summary>
        ''' Takes the session, with its tickets and the seats they hold, out of the order; 0 for success.
        ''' </summary>
        Public Function CancelSession(sessionId As Integer, releaseOnly As Boolean, ByRef outcome As String) As Integer
            _record.Sessions.RemoveAll(Function(s) s.SessionId = sessionId)
            outcome = "OK"
            Return 0
        End Function

        ''' <summary>
        ''' Takes the session's tickets (only those not yet booked, when onlyNew) out of the order; 0 for success.
        ''' </summary>
        Public Function RemoveTickets(sessionId As Integer, onlyNew As Boolean, ByRef outcome As String) As Integer
            For Each session In _record.Sessions.Where(Function(s) s.SessionId = sessionId)
                session.Tickets.RemoveAll(Function(t) Not onlyNew OrElse Not t.IsOrdered)
            Next
            outcome = "OK"
            Return 0
        End Function

        ''' <summary>
        ''' Takes the given tickets out of the order, saving it when persist is set; 0 for success.
        ''' </summary>
        Public Function RemoveTickets(tickets As List(Of Ticket), ByRef outcome As String, persist As Boolean) As Integer
            Dim ids = New HashSet(Of Integer)(tickets.Select(Function(t) t.Record.Id))
            For Each session In _record.Sessions
                session.Tickets.RemoveAll(Function(t) ids.Contains(t.Id))
            Next
            outcome = "OK"
            If persist Then PersistOrder(outcome)
            Return 0
        End Function

        ''' <summary>
        ''' Books the session's new tickets at the cinema's sales server; 0 for success, else the
        ''' server's reason (see StandIn.CinemaServer).
        ''' </summary>
        Public Function OrderTickets(sessionId As Integer, skipAutoAllocateSeats As Boolean, replaceOrderedTickets As Boolean, hasSeatReservations As Boolean, ByRef outcome As String) As Integer
            Dim returnCode = CinemaServer.Current.BookTickets(_record, sessionId, Not (skipAutoAllocateSeats OrElse hasSeatReservations), LoyaltyMemberData IsNot Nothing)
            outcome = If(returnCode = CinemaServer.BookingOk, "OK", "The cinema could not book the tickets (code " & returnCode & ").")
            Return returnCode
        End Function

        ''' <summary>
        ''' Gives the session's tickets the chosen seats ("|count|category|area|row|column|..."); 0 for
        ''' success, 3 when a seat has gone, 4 when the seats do not fit the tickets.
        ''' </summary>
        Public Function SetSelectedSeats(sessionId As Integer, seatData As String, ByRef outcome As String) As Integer
            Dim returnCode = CinemaServer.Current.SetSelectedSeats(_record, sessionId, seatData)
            outcome = If(returnCode = CinemaServer.SeatsOk, "OK", "The cinema could not give the tickets these seats (code " & returnCode & ").")
            Return returnCode
        End Function

        ''' <summary>The temporary sales-server transaction that holds reserved seats.</summary>
        Public ReadOnly Property TransIdTemp As String
            Get
                Return _record.TempTransactionId
            End Get
        End Property

        Public Sub SetTempTransId(tempTransactionId As String)
            _record.TempTransactionId = tempTransactionId
        End Sub

        ''' <summary>
        ''' Keeps the order's sales-server transaction going; the stand-in's transactions do not lapse,
        ''' so no buyer confirmation is ever needed.
        ''' </summary>
        Public Function TransContinue(Optional ByRef buyerConfirmationRequired As String = Nothing) As Integer
            buyerConfirmationRequired = "N"
            Return 0
        End Function

        ''' <summary>
        ''' The signed-in member may pay with points for the current session's tickets and the
        ''' order's concessions that have a points price; False when there are none or no member.
        ''' </summary>
        Public Function ItemsAvailableForLtyPointsDiscountPayment(ByRef ticketItems As ArrayList, ByRef concessionItems As ArrayList) As Boolean
            Dim current = Sessions.Cast(Of Session)().FirstOrDefault(Function(s) CStr(s.SessionId) = CurrentSessionID)
            ticketItems = New ArrayList(If(current Is Nothing, New List(Of Ticket), current.Tickets.Where(Function(t) t.DiscountPointsCost > 0).ToList()))
            concessionItems = New ArrayList(Concessions.Cast(Of Concession)().Where(Function(c) c.DiscountPointsCost > 0).ToList())
            Return LoyaltyMemberData IsNot Nothing AndAlso ticketItems.Count + concessionItems.Count > 0
        End Function

        ''' <summary>The member's points balance covers the points the order's items are paid with.</summary>
        Public Function CheckLtyPointsDiscountPaymentIsValid() As Boolean
            Return LoyaltyMemberData IsNot Nothing AndAlso StandIn.PointsUsed(_record) <= CType(LoyaltyMemberData.BalanceList(0), BalanceType).PointsRemaining
        End Function

        Public Function OrderTickets(sessionId As Integer, sofaEnabled As Boolean, ByRef outcome As String) As Integer
            Return OrderTickets(sessionId, False, False, False, outcome)
        End Function

        ''' <summary>The signed-in loyalty member the order is for, if any.</summary>
        Public Property LoyaltyMemberData As LoyaltyMember

        ''' <summary>The loyalty server's reference data: the clubs' loyalty programmes with their renewal items; error code 0.</summary>
        Public Function LoadLoyaltyMemberReferenceData(ByRef errorCode As Integer, fallbackToSite As Boolean, localMode As String, ByRef errorMessage As String, member As Object) As LoyaltyReferenceData
            errorCode = 0
            Return New LoyaltyReferenceData With {.Programs = CinemaServer.Current.LoyaltyPrograms.Select(Function(p) New LoyaltyProgram With {.RenewItemId = p.RenewItemId}).ToList()}
        End Function
    End Class

    ''' <summary>
    ''' The sessions of a web-client order.
    ''' </summary>
    Public Class Sessions
        Implements IEnumerable(Of Session)

        Private ReadOnly _order As Order

        Friend Sub New(order As Order)
            _order = order
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _order.Record.Sessions.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Session
            Get
                Return New Session(_order.Record, _order.Record.Sessions(index))
            End Get
        End Property

        ''' <summary>The order's session with this id, or Nothing.</summary>
        Public Function Session(sessionId As Integer) As Session
            Dim record = _order.Record.Sessions.FirstOrDefault(Function(s) s.SessionId = sessionId)
            Return If(record Is Nothing, Nothing, New Session(_order.Record, record))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Session) Implements IEnumerable(Of Session).GetEnumerator
            Return _order.Record.Sessions.Select(Function(s) New Session(_order.Record, s)).GetEnumerator()
        End Function

        Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>Adds the session to the order (once) and returns it; Nothing for an unknown session.</summary>
        Public Function Add(sessionId As Integer) As Session
            If CinemaServer.Current.FindSession(sessionId) Is Nothing Then Return Nothing
            If Session(sessionId) Is Nothing Then _order.Record.Sessions.Add(New OrderSessionRecord With {.SessionId = sessionId})
            Return Session(sessionId)
        End Function
    End Class

    Public Class Session
        Private ReadOnly _order As OrderRecord
        Private ReadOnly _record As OrderSessionRecord

        Friend Sub New(order As OrderRecord, record As OrderSessionRecord)
            _order = order
            _record = record
        End Sub

        Public ReadOnly Property FilmTitle As String
            Get
                Dim server = CinemaServer.Current
                Return server.FindFilm(server.FindSession(_record.SessionId).FilmId).Title
            End Get
        End Property

        Public ReadOnly Property AltFilmTitle As String
            Get
                Dim server = CinemaServer.Current
                Return server.FindFilm(server.FindSession(_record.SessionId).FilmId).TitleAlt
            End Get
        End Property

        ''' <summary>"Y" once the visitor has chosen the session's seats.</summary>
        Public Property SeatSelectionDone As String
            Get
                Return _record.SeatSelectionDone
            End Get
            Set(value As String)
                _record.SeatSelectionDone = value
            End Set
        End Property

        ''' <summary>
        ''' Seats are chosen: the visitor said so, or every ticket that takes seats has them.
        ''' </summary>
        Public ReadOnly Property SeatsSelected As Boolean
            Get
                Dim allocatable = _record.Tickets.Where(Function(t) t.IsAllocatable).ToList()
                Return _record.SeatSelectionDone = "Y" OrElse (allocatable.Any() AndAlso allocatable.All(Function(t) t.Seats.Count = t.SeatCount))
            End Get
        End Property

        ''' <summary>Some booked ticket holds its seats.</summary>
        Public ReadOnly Property SeatsOrdered As Boolean
            Get
                Return _record.Tickets.Any(Function(t) t.IsOrdered AndAlso t.Seats.Any())
            End Get
        End Property

        ''' <summary>
        ''' The session's seat plan as the visitor sees it: the order's own seats (booked or reserved),
        ''' the seats others hold, and how many seats to choose per area category.
        ''' </summary>
        Public Function GetSeatingModel(request As Services.Requests.GetLayoutDataRequest) As visSeatingData.Theatre
            Dim server = CinemaServer.Current
            Dim session = server.FindSession(_record.SessionId)
            If session.SoldOut Then Throw New visVSSProxy.SessionSoldOutException("Session " & session.Id & " is sold out.")
            Dim free = New HashSet(Of String)(server.GetFreeSeats(session, _order.UserSessionId).Select(Function(f) f.Key))
            Dim own = New HashSet(Of String)(_record.Tickets.SelectMany(Function(t) t.Seats))
            own.UnionWith(server.GetReservedSeats(_order.TempTransactionId, session.Id))
            Dim theatre As New visSeatingData.Theatre
            For Each area In server.GetScreen(session).Areas
                Dim category As visSeatingData.AreaCategory = Nothing
                If Not theatre.AreaCategories.TryGetValue(area.CategoryCode, category) Then
                    category = New visSeatingData.AreaCategory With {.AreaCategoryCode = area.CategoryCode, .Name = If(Web.Language.LanguageManager.UseAltLang, area.NameAlt, area.Name),
                        .SeatsToAllocate = _record.Tickets.Where(Function(t) t.IsAllocatable AndAlso t.AreaCategoryCode = area.CategoryCode).Sum(Function(t) t.SeatCount)}
                    theatre.AreaCategories.Add(area.CategoryCode, category)
                End If
                Dim seatArea As New visSeatingData.Area With {.Number = area.Number}
                For Each row In area.Rows
                    Dim seatRow As New visSeatingData.Row With {.Index = row.Index, .PhysicalName = row.Id}
                    For column = 1 To row.Seats.Max(Function(p) p.Column)
                        Dim place = row.Seats.FirstOrDefault(Function(p) p.Column = column)
                        If place Is Nothing Then
                            seatRow.Seats.Add(Nothing)
                            Continue For
                        End If
                        Dim key = CinemaServer.SeatKey(area.Number, row.Id, place.Number)
                        seatRow.Seats.Add(New visSeatingData.Seat With {.Name = place.Number, .ColumnIndex = place.Column,
                            .Status = If(place.Unavailable, visSeatingData.SeatStatus.Unavailable, If(own.Contains(key), visSeatingData.SeatStatus.Own, If(free.Contains(key), visSeatingData.SeatStatus.Free, visSeatingData.SeatStatus.Taken)))})
                    Next
                    If request.IncludePrioritySeats Then
                        For Each seat In seatRow.Seats.Where(Function(s) s IsNot Nothing)
                            Dim partner = row.Seats.First(Function(p) p.Column = seat.ColumnIndex).SofaPartner
                            If partner IsNot Nothing Then seat.SeatsInGroup = seatRow.Seats.Where(Function(s) s IsNot Nothing AndAlso (s Is seat OrElse s.Name = partner)).ToList()
                        Next
                    End If
                    seatArea.Rows.Add(seatRow)
                Next
                category.Areas.Add(seatArea)
            Next
            If request.OnlyAreasWithTickets AndAlso Not request.IsSeatFirstOrder Then
                For Each code In theatre.AreaCategories.Where(Function(c) c.Value.SeatsToAllocate = 0).Select(Function(c) c.Key).ToList()
                    theatre.AreaCategories.Remove(code)
                Next
            End If
            Return theatre
        End Function

        Public ReadOnly Property SessionId As Integer
            Get
                Return _record.SessionId
            End Get
        End Property

        Public ReadOnly Property SessionTime As Date
            Get
                Return CinemaServer.Current.FindSession(_record.SessionId).Showtime
            End Get
        End Property

        Public ReadOnly Property FilmClassification As String
            Get
                Dim server = CinemaServer.Current
                Return server.FindFilm(server.FindSession(_record.SessionId).FilmId).Rating
            End Get
        End Property

        Public ReadOnly Property AltFilmClassification As String
            Get
                Dim server = CinemaServer.Current
                Return server.FindFilm(server.FindSession(_record.SessionId).FilmId).RatingAlt
            End Get
        End Property

        Public ReadOnly Property AllocatedSeating As Boolean
            Get
                Return CinemaServer.Current.FindSession(_record.SessionId).IsAllocatedSeating
            End Get
        End Property

        ''' <summary>Minutes between the cinema's clock and the web server's; both run here.</summary>
        Public ReadOnly Property ServerOffsetInMins As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ScreenName As String
            Get
                Dim server = CinemaServer.Current
                Return server.GetScreen(server.FindSession(_record.SessionId)).Name
            End Get
        End Property

        Public ReadOnly Property Tickets As Tickets
            Get
                Return New Tickets(_record)
            End Get
        End Property
    End Class

    Namespace Services.Requests

        ''' <summary>What committing a paid order asks of the sales server.</summary>
        Public Class ActionVistaPaymentCompletionPhaseRequest
            Public Property BookingName As String
            Public Property UnpaidBooking As Boolean
            Public Property GetPrintData As Boolean
            Public Property PrintTemplate As String
            Public Property LoyaltyViaSalesServer As Boolean
            Public Property LoyaltyLocalSettings As String
            Public Property BrowserSession As String
            Public Property SetMemberOnPayment As Boolean
            Public Property PrintTickets As Boolean
            Public Property GenerateConcessionVoucherPrintStream As Boolean
            Public Property PrintReceipt As Boolean
            Public Property UserLanguageTag As String
            Public Property PayData As PaymentData
        End Class

        ''' <summary>What sending an order's payments asks of the sales server.</summary>
        Public Class ActionVistaPaymentRequest
            Inherits ActionVistaPaymentCompletionPhaseRequest
            Public Property SplitPaymentProcess As Boolean
        End Class

        ''' <summary>
        ''' What a seat plan request asks the sales server for.
        ''' </summary>
        Public Class GetLayoutDataRequest
            Public Sub New(includeHouseSeats As Boolean, includeSeatStatus As Boolean, includePrioritySeats As Boolean, onlyAreasWithTickets As Boolean, includeSeatName As Boolean, isSeatFirstOrder As Boolean, includeRowNames As Boolean)
                Me.IncludeHouseSeats = includeHouseSeats
                Me.IncludeSeatStatus = includeSeatStatus
                Me.IncludePrioritySeats = includePrioritySeats
                Me.OnlyAreasWithTickets = onlyAreasWithTickets
                Me.IncludeSeatName = includeSeatName
                Me.IsSeatFirstOrder = isSeatFirstOrder
                Me.IncludeRowNames = includeRowNames
            End Sub

            Public ReadOnly Property IncludeHouseSeats As Boolean
            Public ReadOnly Property IncludeSeatStatus As Boolean
            ''' <summary>Sofas are returned as seat groups.</summary>
            Public ReadOnly Property IncludePrioritySeats As Boolean
            ''' <summary>Only the area categories the order's tickets take seats in.</summary>
            Public ReadOnly Property OnlyAreasWithTickets As Boolean
            Public ReadOnly Property IncludeSeatName As Boolean
            Public ReadOnly Property IsSeatFirstOrder As Boolean
            Public ReadOnly Property IncludeRowNames As Boolean
        End Class

    End Namespace

    ''' <summary>
    ''' The tickets of one session of a web-client order.
    ''' </summary>
    Public Class Tickets
        Implements IEnumerable(Of Ticket)

        Private ReadOnly _session As OrderSessionRecord

        Public Function GetEnumerator() As IEnumerator(Of Ticket) Implements IEnumerable(Of Ticket).GetEnumerator
            Return _session.Tickets.Select(Function(t) New Ticket(t)).GetEnumerator()
        End Function

        Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Enum AddReturn
            Success
            NoSeat
            SeatTaken
            Warning
            InsufficientPoints
        End Enum

        Friend Sub New(session As OrderSessionRecord)
            _session = session
        End Sub

        ''' <summary>
        ''' Adds Qty tickets of the type, not yet booked; NoSeat when the session does not sell the type.
        ''' </summary>
        Public Function AddTicket(ticket As TicketData) As AddReturn
            Dim server = CinemaServer.Current
            Dim ticketType = server.GetTicketTypes(server.FindSession(_session.SessionId)).FirstOrDefault(Function(t) t.Code = ticket.TicketType)
            If ticketType Is Nothing Then Return AddReturn.NoSeat
            For i = 1 To ticket.Qty
                _session.Tickets.Add(New TicketRecord With {.SessionId = _session.SessionId, .TicketTypeCode = ticket.TicketType,
                    .Description = ticket.TicketDescription, .DescriptionAlt = ticket.TicketDescriptionAlt, .Category = ticketType.Category,
                    .PriceInCents = CInt(ticket.TicketPriceCents), .FeeInCents = ticket.TotalTicketFeeInCents.GetValueOrDefault(),
                    .BookingFeeInCents = ticketType.BookingFeeInCents, .SeatCount = ticketType.SeatCount, .AreaCategoryCode = ticketType.AreaCategoryCode,
                    .IsAllocatable = ticket.IsSeatAllocationOn, .VoucherBarcode = ticket.VoucherBarcode, .VoucherPIN = ticket.VoucherPIN,
                    .LoyaltyRecognitionId = ticket.LoyaltyRecognitionId, .MembershipName = ticket.MMCProviderName,
                    .MemberCard = ticket.MemberTicketCardNumber, .MemberCardHash = ticket.MemberTicketCardNumberHash,
                    .IsLoyaltyReward = ticket.IsLoyaltyReward, .LoyaltyPointsCost = ticket.LoyaltyPointsCost})
            Next
            Return AddReturn.Success
        End Function
    End Class

    Public Class Ticket
        Friend ReadOnly Record As TicketRecord

        Friend Sub New(record As TicketRecord)
            Me.Record = record
        End Sub

        Public ReadOnly Property TicketType As String
            Get
                Return Record.TicketTypeCode
            End Get
        End Property

        Public ReadOnly Property SessionId As Integer
            Get
                Return Record.SessionId
            End Get
        End Property

        Public ReadOnly Property CurrentBarcode As String
            Get
                Return Record.VoucherBarcode
            End Get
        End Property

        Public ReadOnly Property MemberCard As String
            Get
                Return Record.MemberCard
            End Get
        End Property

        Public ReadOnly Property MemberCardHash As String
            Get
                Return Record.MemberCardHash
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Record.Description
            End Get
        End Property

        Public ReadOnly Property AltDescription As String
            Get
                Return Record.DescriptionAlt
            End Get
        End Property

        Public ReadOnly Property TicketPriceinCents As Integer
            Get
                Return Record.PriceInCents
            End Get
        End Property

        Private ReadOnly Property TicketType_ As TicketTypeData
            Get
                Dim server = CinemaServer.Current
                Return server.GetTicketTypes(server.FindSession(Record.SessionId)).FirstOrDefault(Function(t) t.Code = Record.TicketTypeCode)
            End Get
        End Property

        Public ReadOnly Property IsTicketPackage As Boolean
            Get
                Return TicketType_ IsNot Nothing AndAlso TicketType_.Children.Any()
            End Get
        End Property

        ''' <summary>The tickets a package holds, one for each seat it sells.</summary>
        Public ReadOnly Property PackageTickets As IEnumerable(Of Ticket)
            Get
                Dim server = CinemaServer.Current
                Dim types = server.GetTicketTypes(server.FindSession(Record.SessionId))
                Return TicketType_.Children.SelectMany(Function(c) Enumerable.Repeat(types.First(Function(t) t.Code = c.Key), c.Value)).
                    Select(Function(t) New Ticket(New TicketRecord With {.SessionId = Record.SessionId, .TicketTypeCode = t.Code, .Description = t.Description, .DescriptionAlt = t.DescriptionAlt})).ToList()
            End Get
        End Property

        Public ReadOnly Property IsSeatAllocationOn As Boolean
            Get
                Return Record.IsAllocatable
            End Get
        End Property

        ''' <summary>A ticket type sold to signed-in loyalty members only.</summary>
        Public ReadOnly Property IsLoyaltyTicket As Boolean
            Get
                Return Record.Category = "Loyalty"
            End Get
        End Property

        Public ReadOnly Property IsLoyaltyRewardTicket As Boolean
            Get
                Return Record.IsLoyaltyReward
            End Get
        End Property

        Public ReadOnly Property LoyaltyRecognitionId As String
            Get
                Return Record.LoyaltyRecognitionId
            End Get
        End Property

        Public ReadOnly Property LoyaltyPointsCost As Decimal
            Get
                Return Record.LoyaltyPointsCost
            End Get
        End Property

        ''' <summary>The ticket is paid with DiscountPointsCost points instead of its price.</summary>
        Public Property ApplyDiscount As Boolean
            Get
                Return Record.DiscountApplied
            End Get
            Set(value As Boolean)
                Record.DiscountApplied = value
            End Set
        End Property

        ''' <summary>What the ticket costs in money when it is paid with points: nothing.</summary>
        Public ReadOnly Property DiscountPrice As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>The points its type may be paid with; 0 when it cannot.</summary>
        Public ReadOnly Property DiscountPointsCost As Decimal
            Get
                Return If(TicketType_?.PointsCost, 0D)
            End Get
        End Property

        Public ReadOnly Property TicketID As Integer
            Get
                Return Record.Id
            End Get
        End Property

        ''' <summary>The concession items a package includes, priced as sold alone.</summary>
        Public ReadOnly Property PackageConcessions As IEnumerable(Of Concession)
            Get
                Return TicketType_.ChildItems.Select(Function(c) CinemaServer.Current.ConcessionItems.First(Function(i) i.Id = c.Key)).Zip(TicketType_.ChildItems, Function(item, c) New Concession(New ConcessionRecord With {
                    .ItemId = item.Id, .SessionId = Record.SessionId, .Quantity = c.Value, .PriceInCents = item.PriceInCents, .Description = item.Description, .DescriptionAlt = item.DescriptionAlt})).ToList()
            End Get
        End Property

        ''' <summary>The ticket's first seat as "row-seat"; "" without a seat.</summary>
        Public ReadOnly Property SeatDataWithSplit As String
            Get
                Return If(Record.Seats.Any(), SeatName(Record.Seats.First()), "")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' What the site asks to add to an order: Qty tickets of one type.
    ''' </summary>
    Public Class TicketData
        Public Property TicketType As String
        Public Property Qty As Integer
        Public Property TicketDescription As String
        Public Property TicketDescriptionAlt As String
        Public Property TicketPriceCents As Long
        Public Property TotalTicketFeeInCents As Integer?
        Public Property AreaCategorySequenceNumber As Integer
        Public Property IsSeatAllocationOn As Boolean
        Public Property IsDynamicallyPriced As Boolean
        Public Property LoyaltyRecognitionId As String
        Public Property LoyaltyRecognitionSequence As Integer
        Public Property LoyaltyBalanceTypeId As Integer?
        Public Property LoyaltyPointsCost As Decimal
        Public Property IsLoyaltyReward As Boolean
        Public Property IsLoyaltyAdjustedPrice As Boolean
        Public Property VoucherBarcode As String
        Public Property VoucherPIN As String
        Public Property MMCProviderName As String
        Public Property MemberTicketCardNumber As String
        Public Property MemberTicketCardNumberHash As String
        Public Property MemberTicketBirthday As Date
    End Class

    Public Class Concession
        Friend ReadOnly Record As ConcessionRecord

        Friend Sub New(record As ConcessionRecord)
            Me.Record = record
        End Sub

        Public ReadOnly Property SessionID As String
            Get
                Return CStr(Record.SessionId)
            End Get
        End Property

        Public ReadOnly Property Item_strItemId As String
            Get
                Return Record.ItemId
            End Get
        End Property

        Public ReadOnly Property Item_strItemDescription As String
            Get
                Return Record.Description
            End Get
        End Property

        Public ReadOnly Property Item_strItemDescriptionAlt As String
            Get
                Return Record.DescriptionAlt
            End Get
        End Property

        Public ReadOnly Property OrderI_intQty As Integer
            Get
                Return Record.Quantity
            End Get
        End Property

        ''' <summary>The price of one.</summary>
        Public ReadOnly Property OrderI_intPriceInCents As Integer
            Get
                Return Record.PriceInCents
            End Get
        End Property

        ''' <summary>How many of the quantity are paid with points (DiscountPointsCost each) instead of money.</summary>
        Public Property DiscountQty As Integer
            Get
                Return Record.DiscountQuantity
            End Get
            Set(value As Integer)
                Record.DiscountQuantity = value
            End Set
        End Property

        Public ReadOnly Property ApplyDiscount As Boolean
            Get
                Return Record.DiscountQuantity > 0
            End Get
        End Property

        ''' <summary>What one costs in money when it is paid with points: nothing.</summary>
        Public ReadOnly Property DiscountPrice As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>The points one may be paid with; 0 when it cannot.</summary>
        Public ReadOnly Property DiscountPointsCost As Decimal
            Get
                Return If(CinemaServer.Current.ConcessionItems.FirstOrDefault(Function(i) i.Id = Record.ItemId)?.PointsCost, 0D)
            End Get
        End Property

        Public ReadOnly Property DeliveryCode As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property BackOrder As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property PromotionCode As String
            Get
                Return Record.PromotionCode
            End Get
        End Property

        Public ReadOnly Property PromotionReportCode As String
            Get
                Return CinemaServer.Current.Promotions.FirstOrDefault(Function(p) p.Code = Record.PromotionCode)?.ReportCode
            End Get
        End Property

        Public ReadOnly Property DiscountCodeToApply As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property LoyaltyRecognitionId As String
            Get
                Return If(Record.RecognitionId.HasValue, CStr(Record.RecognitionId.Value), "")
            End Get
        End Property

        Public ReadOnly Property LoyaltyRecognitionSequence As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The concessions of all the sessions of a web-client order.
    ''' </summary>
    Public Class Concessions
        Implements IEnumerable

        Private ReadOnly _order As Order

        Friend Sub New(order As Order)
            _order = order
        End Sub

        Private ReadOnly Property Items As List(Of ConcessionRecord)
            Get
                Return _order.Record.Sessions.SelectMany(Function(s) s.Concessions).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Concession
            Get
                Return New Concession(Items(index))
            End Get
        End Property

        Public Sub RemoveAt(index As Integer)
            Dim concession = Items(index)
            For Each session In _order.Record.Sessions
                session.Concessions.Remove(concession)
            Next
        End Sub

        ''' <summary>Adds the item to the session's concessions; the delivery and discount codes are not kept.</summary>
        Public Function Add(itemId As String, quantity As Integer, sessionId As Integer, deliveryCode As String, backOrder As Boolean, promotionCode As String, promotionReportCode As String,
                            priceInCents As Integer, discountPrice As Integer, applyDiscount As Boolean, discountQuantity As Integer, discountCodeToApply As String, discountPointsCost As Decimal,
                            recognitionId As String, recognitionSequence As Integer) As Boolean
            Dim session = _order.Record.Sessions.FirstOrDefault(Function(s) s.SessionId = sessionId)
            Dim item = CinemaServer.Current.ConcessionItems.FirstOrDefault(Function(i) i.Id = itemId)
            If session Is Nothing OrElse item Is Nothing Then Return False
            session.Concessions.Add(New ConcessionRecord With {.ItemId = itemId, .SessionId = sessionId, .Quantity = quantity, .PriceInCents = priceInCents, .Description = item.Description,
                .DescriptionAlt = item.DescriptionAlt, .PromotionCode = promotionCode, .DiscountQuantity = If(applyDiscount, discountQuantity, 0),
                .RecognitionId = If(String.IsNullOrEmpty(recognitionId), CType(Nothing, Integer?), CInt(recognitionId))})
            Return True
        End Function

        Public Sub RemoveByItemID(itemId As String)
            For Each session In _order.Record.Sessions
                session.Concessions.RemoveAll(Function(c) c.ItemId = itemId)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.Select(Function(c) New Concession(c)).GetEnumerator()
        End Function
    End Class

    ''' <summary>A payment as the web-client order passes it to the sales server.</summary>
    Public Class PaymentData
        Public Property PaymentValueinCents As Integer
        Public Property BankTransactionNumber As String
        Public Property CardNumber As String
        Public Property CardHash As String
        Public Property PaymentWSCode As String
        Public Property OfflinePayment As Boolean
        Public Property CardType As String
        Public Property CardExpiryMonth As String
        Public Property CardExpiryYear As String
        Public Property CardValidFromMonth As String
        Public Property CardValidFromYear As String
        Public Property CardIssueNumber As String
        Public Property PaymentExtraParams As New Dictionary(Of Object, Object)
    End Class

    ''' <summary>A payment that may carry gift cards; HonourForceUnpaidFlag lets the cinema book it unpaid.</summary>
    Public Class PaymentDataGiftCards
        Inherits PaymentData
        Public Property HonourForceUnpaidFlag As Boolean
    End Class

End Namespace
