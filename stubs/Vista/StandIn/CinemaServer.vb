' The in-process stand-in server (see the README): it plays the cinema's sales server, the order
' database, the loyalty server and the payment gateway that the maker's libraries talk to. One
' instance per application, created from the XML files in the folder that the appSetting
' StandInDataFolder names (relative to the site's folder). Orders and everything they hold live in
' memory; which seats are taken is worked out from the orders.
Imports System.Globalization
Imports System.Xml.Linq

Namespace Global.StandIn

    Public Class CinemaServer
        Private Shared ReadOnly _createLock As New Object
        Private Shared _current As CinemaServer

        ''' <summary>Sales-server answers to a booking request.</summary>
        Public Const BookingOk As Integer = 0
        Public Const BookingInsufficientSeats As Integer = 1
        Public Const BookingMemberRequired As Integer = 2

        ''' <summary>Sales-server answers to a seat request.</summary>
        Public Const SeatsOk As Integer = 0
        Public Const SeatsUnavailable As Integer = 3
        Public Const SeatsInvalid As Integer = 4

        Private ReadOnly _dataFolder As String
        Private ReadOnly _orders As New Dictionary(Of String, OrderRecord)
        ''' <summary>Completed orders (the order history), which keep what they bought.</summary>
        Private ReadOnly _history As New List(Of OrderRecord)
        ''' <summary>Seats held by temporary sales-server transactions, by transaction and session.</summary>
        Private ReadOnly _reservations As New Dictionary(Of String, Dictionary(Of Integer, List(Of String)))
        Private _nextTicketId As Integer

        ''' <summary>System settings of the order database, by name.</summary>
        Public ReadOnly Property Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The error-log table that DataServices.ClientErrorMgr writes to.</summary>
        Public ReadOnly Property ErrorLog As New List(Of ErrorLogEntry)
        Public ReadOnly Property Cinemas As New List(Of CinemaData)
        Public ReadOnly Property Films As New List(Of FilmData)
        Public ReadOnly Property Sessions As New List(Of SessionData)
        Public ReadOnly Property PriceGroups As New Dictionary(Of String, List(Of TicketTypeData))
        Public ReadOnly Property Vouchers As New List(Of VoucherData)
        Public ReadOnly Property ConcessionItems As New List(Of ConcessionItemData)
        Public ReadOnly Property Promotions As New List(Of PromotionData)
        Public ReadOnly Property MemberProviders As New List(Of MemberProviderData)
        Public ReadOnly Property DeliveryMethods As New List(Of DeliveryMethodData)
        Public ReadOnly Property Languages As New List(Of Global.Vista.Connect.Language)
        Public ReadOnly Property Payment As New PaymentSettingsData
        Public ReadOnly Property WalletCards As New List(Of WalletCardData)
        Public ReadOnly Property LoyaltyClubs As New List(Of Global.Vista.Connect.Loyalty.Club)
        Public ReadOnly Property SiteGroups As New List(Of SiteGroupData)
        Public ReadOnly Property LoyaltyMembers As New List(Of LoyaltyMemberData)
        Public ReadOnly Property LoyaltyPrograms As New List(Of LoyaltyProgramData)
        ''' <summary>The loyalty server's rewards, with their types, item classes and item groups.</summary>
        Public ReadOnly Property Rewards As New List(Of Global.Vista.Connect.Loyalty.ManualReward)
        Public ReadOnly Property RecognitionTypes As New List(Of Global.Vista.Loyalty.Interpreter.DataTypes.RecognitionType)
        Public ReadOnly Property ItemClasses As New List(Of Global.Vista.Loyalty.Interpreter.DataTypes.ItemClass)
        Public ReadOnly Property ItemGroups As New List(Of Global.Vista.Loyalty.Interpreter.DataTypes.ItemGroup)
        ''' <summary>The member signed in on each user session, with the end of their loyalty session.</summary>
        Private ReadOnly _memberSessions As New Dictionary(Of String, KeyValuePair(Of String, Date))
        ''' <summary>The id of each user session's loyalty session, given when its member signs in.</summary>
        Private ReadOnly _loyaltySessionIds As New Dictionary(Of String, String)
        ''' <summary>The mobile phones SMS tickets can be sent to, as make and model.</summary>
        Public ReadOnly Property MobilePhones As New List(Of KeyValuePair(Of String, String))
        ''' <summary>3-D Secure authentications under way: the order's user session and amount, by request id.</summary>
        Private ReadOnly _threeDSecureRequests As New Dictionary(Of String, KeyValuePair(Of String, Integer))
        Private _nextBookingNumber As Integer = 100000

        Public Shared ReadOnly Property Current As CinemaServer
            Get
                SyncLock _createLock
                    If _current Is Nothing Then
                        Dim folder = If(ConfigurationManager.AppSettings("StandInDataFolder"), "")
                        _current = New CinemaServer(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder)))
                    End If
                    Return _current
                End SyncLock
            End Get
        End Property

        Public Sub New(dataFolder As String)
            _dataFolder = dataFolder
            For Each setting In Load("settings.xml").Elements("setting")
                Settings(setting.@name) = setting.@value
            Next
            Dim data = Load("cinema.xml")
            For Each cinema In data.<cinemas>.<cinema>
                Cinemas.Add(ReadCinema(cinema))
            Next
            For Each film In data.<films>.<film>
                Films.Add(New FilmData With {.Id = film.@id, .HOPK = film.@hopk, .Code = film.@code, .Title = film.@title, .TitleAlt = film.@titleAlt, .Rating = film.@rating, .RatingAlt = film.@ratingAlt})
            Next
            For Each group In data.<priceGroups>.<priceGroup>
                PriceGroups(group.@code) = group.<ticket>.Select(AddressOf ReadTicketType).ToList()
            Next
            For Each session In data.<sessions>.<session>
                Sessions.Add(New SessionData With {
                    .Id = CInt(session.@id), .CinemaId = session.@cinema, .FilmId = session.@film, .ScreenNumber = CInt(session.@screen),
                    .Showtime = Date.Today.AddDays(CInt(session.@day)).Add(TimeSpan.Parse(session.@time, CultureInfo.InvariantCulture)),
                    .PriceGroupCode = session.@priceGroup, .IsAllocatedSeating = session.@allocated = "Y", .SoldOut = session.@soldOut = "Y"})
            Next
            For Each concessions In data.<concessions>
                For Each item In concessions.<item>
                    Dim concession As New ConcessionItemData With {.Id = item.@id, .CinemaId = concessions.@cinema, .TabId = CInt(item.@tab),
                        .TabName = item.@tabName, .TabNameAlt = item.@tabNameAlt, .Description = item.@description, .DescriptionAlt = item.@descriptionAlt,
                        .ExtendedDescription = item.@extended, .ExtendedDescriptionAlt = item.@extendedAlt, .PriceInCents = CInt(item.@price),
                        .Image = item.@image, .LoyaltyOnly = item.@loyaltyOnly = "Y", .IsElectronic = item.@electronic = "Y", .RecognitionId = If(item.@recognition Is Nothing, CType(Nothing, Integer?), CInt(item.@recognition)),
                        .PointsCost = If(item.@points Is Nothing, CType(Nothing, Decimal?), CDec(item.@points))}
                    For Each child In item.<child>
                        concession.Children.Add(New KeyValuePair(Of String, Integer)(child.@code, CInt(child.@quantity)))
                    Next
                    ConcessionItems.Add(concession)
                Next
            Next
            ' A promotion's or a loyalty programme's price of an item: its price, discount or amount off.
            Dim itemPrice = Function(item As XElement) New PromotionItemData With {.ItemId = item.@id,
                .PriceInCents = If(item.@price Is Nothing, CType(Nothing, Integer?), CInt(item.@price)),
                .DiscountPercent = If(item.@discount Is Nothing, CType(Nothing, Decimal?), CDec(item.@discount)),
                .PriceOffInCents = If(item.@priceOff Is Nothing, CType(Nothing, Integer?), CInt(item.@priceOff))}
            For Each promotion In data.<promotions>.<promotion>
                Dim promotionData As New PromotionData With {.Code = promotion.@code, .CinemaId = promotion.@cinema, .ReportCode = promotion.@reportCode}
                For Each item In promotion.<item>
                    promotionData.Items.Add(itemPrice(item))
                Next
                Promotions.Add(promotionData)
            Next
            For Each program In data.<loyaltyPrograms>.<program>
                Dim programData As New LoyaltyProgramData With {.ClubId = CInt(program.@club), .JoinItemId = program.@joinItem, .RenewItemId = program.@renewItem}
                For Each item In program.<item>
                    programData.MemberPrices.Add(itemPrice(item))
                Next
                LoyaltyPrograms.Add(programData)
            Next
            For Each element In data.<memberProviders>.<provider>
                Dim providerData As New MemberProviderData With {.Name = element.@name, .CardPattern = element.@cardPattern, .MaxPerSession = CInt(element.@maxPerSession),
                    .PriceInCents = CInt(element.@price), .RefusedMessage = element.@refusedMessage, .LimitMessage = element.@limitMessage}
                providerData.RefusedCards.AddRange(Split(element.@refused))
                MemberProviders.Add(providerData)
            Next
            For Each method In data.<deliveryMethods>.<method>
                DeliveryMethods.Add(New DeliveryMethodData With {.Code = method.@code, .Description = method.@description, .DescriptionAlt = method.@descriptionAlt,
                    .FeeInCents = CInt(method.@fee), .IsElectronic = method.@electronic = "Y"})
            Next
            For Each language In data.<languages>.<language>
                Languages.Add(New Global.Vista.Connect.Language With {.FileName = language.@fileName, .IETFTag = language.@ietfTag})
            Next
            For Each element In data.<payment>
                Me.Payment.BankService = element.@bankService
                Me.Payment.TwoPhase = element.@twoPhase
                Me.Payment.InputFields = element.@inputFields
                Me.Payment.OutputFields = element.@outputFields
                Me.Payment.ReturnFields = element.@returnFields
                Me.Payment.ThreeDSecurePrefixes.AddRange(Split(element.@threeDSecurePrefixes))
                Me.Payment.IssuerUrl = element.@issuerUrl
                Me.Payment.LinkPage = element.@linkPage
                Me.Payment.CardDetailsInVista = element.@cardDetailsInVista
                Me.Payment.ResultPages = element.@resultPages
            Next
            For Each phone In data.<mobilePhones>.<phone>
                MobilePhones.Add(New KeyValuePair(Of String, String)(phone.@make, phone.@model))
            Next
            For Each club In data.<loyaltyClubs>.<club>
                LoyaltyClubs.Add(New Global.Vista.Connect.Loyalty.Club With {.ID = club.@id, .Name = club.@name, .NameAlt = club.@nameAlt})
            Next
            For Each group In data.<siteGroups>.<siteGroup>
                SiteGroups.Add(New SiteGroupData With {.Id = group.@id, .Name = group.@name, .CinemaIds = group.<cinema>.Select(Function(c) c.@id).ToList()})
            Next
            For Each member In data.<loyaltyMembers>.<member>
                LoyaltyMembers.Add(New LoyaltyMemberData With {.Id = member.@id, .CardNumber = member.@card, .Email = member.@email, .Username = member.@username, .Password = member.@password,
                    .FirstName = member.@firstName, .LastName = member.@lastName, .ClubId = CInt(member.@club), .Points = CDec(member.@points), .Activated = member.@activated <> "N"})
            Next
            ReadRewards(data.<loyaltyRewards>.Single())
            For Each card In data.<walletCards>.<card>
                WalletCards.Add(New WalletCardData With {.Token = card.@token, .MemberId = card.@member, .CardType = card.@type, .MaskedCardNumber = card.@number})
            Next
            For Each voucher In data.<vouchers>.<voucher>
                Vouchers.Add(New VoucherData With {.Barcode = voucher.@barcode, .Pin = voucher.@pin, .TicketTypeCode = voucher.@ticket})
            Next
        End Sub

        Private Sub ReadRewards(element As XElement)
            For Each type In element.<type>
                RecognitionTypes.Add(New Global.Vista.Loyalty.Interpreter.DataTypes.RecognitionType With {.Name = type.@name, .NameAlt = type.@nameAlt})
            Next
            For Each group In element.<group>
                ItemGroups.Add(New Global.Vista.Loyalty.Interpreter.DataTypes.ItemGroup With {.Name = group.@name})
            Next
            For Each itemClass In element.<class>
                ItemClasses.Add(New Global.Vista.Loyalty.Interpreter.DataTypes.ItemClass With {.Code = itemClass.@code, .Name = itemClass.@name, .NameAlt = itemClass.@nameAlt, .ItemGroupName = itemClass.@group})
            Next
            For Each reward In element.<reward>
                Rewards.Add(New Global.Vista.Connect.Loyalty.ManualReward With {.Name = reward.@name, .NameAlt = reward.@nameAlt, .Description = reward.@description, .DescriptionAlt = reward.@descriptionAlt,
                    .Recognition = New Global.Vista.Loyalty.Interpreter.DataTypes.Recognition With {.Id = CInt(reward.@id), .RecognitionTypeName = reward.@type,
                        .Item = New Global.Vista.Loyalty.Interpreter.DataTypes.RecognitionItem With {.Code = reward.@item, .ItemClassCode = reward.@class},
                        .PointsCost = CDec(reward.@points), .BalanceTypeId = CInt(If(reward.@balanceType, "1")), .DisplayRecognition = reward.@display <> "N",
                        .TotalAvailable = If(reward.@quantity Is Nothing, Global.Vista.Loyalty.Interpreter.DataTypes.Recognition.Unlimited, CInt(reward.@quantity)),
                        .LatestAvailableDate = If(reward.@days Is Nothing, CType(Nothing, Date?), Date.Today.AddDays(CInt(reward.@days))), .ImageName = reward.@image,
                        .IsCollected = reward.@collected = "Y", .DaysToCollect = If(reward.@daysToCollect Is Nothing, CType(Nothing, Integer?), CInt(reward.@daysToCollect)),
                        .CollectionInstructions = reward.@instructions, .CollectionInstructionsAlt = reward.@instructionsAlt}})
            Next
        End Sub

        Private Function Load(fileName As String) As XElement
            Return XDocument.Load(Path.Combine(_dataFolder, fileName)).Root
        End Function

        Private Shared Function ReadCinema(element As XElement) As CinemaData
            Dim cinema As New CinemaData With {.Id = element.@id, .Name = element.@name, .NameAlt = element.@nameAlt,
                .HasConcessions = element.@concessions = "Y", .SofaEnabled = element.@sofaEnabled = "Y", .Status = element.@status,
                .PrintAtHome = element.@printAtHome = "Y", .IsGiftStore = element.@giftStore = "Y", .PhoneCountryCode = element.@phoneCountryCode, .RemovePhoneLeadingDigits = CInt(If(element.@removePhoneLeadingDigits, "0"))}
            For Each screenElement In element.<screen>
                Dim screen As New ScreenData With {.Number = CInt(screenElement.@number), .Name = screenElement.@name, .NameAlt = screenElement.@nameAlt,
                    .Capacity = CInt(If(screenElement.@capacity, "0"))}
                For Each areaElement In screenElement.<area>
                    Dim area As New AreaData With {.Number = CInt(areaElement.@number), .CategoryCode = areaElement.@category, .Name = areaElement.@name, .NameAlt = areaElement.@nameAlt}
                    For Each rowElement In areaElement.<row>
                        area.Rows.Add(ReadRow(rowElement, area.Rows.Count + 1))
                    Next
                    screen.Areas.Add(area)
                Next
                cinema.Screens.Add(screen)
            Next
            Return cinema
        End Function

        Private Shared Function ReadRow(element As XElement, index As Integer) As RowData
            Dim row As New RowData With {.Id = element.@id, .Index = index}
            Dim unavailable = Split(element.@unavailable)
            Dim column = 0
            For Each token In Split(element.@seats)
                column += 1
                If token <> "_" Then row.Seats.Add(New SeatPlace With {.Number = token, .Column = column, .Unavailable = unavailable.Contains(token)})
            Next
            For Each sofa In Split(element.@sofas)
                Dim pair = sofa.Split("+"c)
                row.Seats.Single(Function(s) s.Number = pair(0)).SofaPartner = pair(1)
                row.Seats.Single(Function(s) s.Number = pair(1)).SofaPartner = pair(0)
            Next
            Return row
        End Function

        Private Shared Function Split(value As String) As String()
            Return If(value, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Private Shared Function ReadTicketType(element As XElement) As TicketTypeData
            Dim ticketType As New TicketTypeData With {.Code = element.@code, .Description = element.@description, .DescriptionAlt = element.@descriptionAlt,
                .PriceInCents = CInt(element.@price), .FeeInCents = CInt(element.@fee), .BookingFeeInCents = CInt(element.@bookingFee),
                .Category = element.@category, .AreaCategoryCode = element.@areaCategory, .MembershipName = element.@membership,
                .PointsCost = If(element.@points Is Nothing, CType(Nothing, Decimal?), CDec(element.@points))}
            For Each child In element.<child>
                ticketType.Children.Add(New KeyValuePair(Of String, Integer)(child.@code, CInt(child.@quantity)))
            Next
            For Each child In element.<childItem>
                ticketType.ChildItems.Add(New KeyValuePair(Of String, Integer)(child.@code, CInt(child.@quantity)))
            Next
            ticketType.Barcodes.AddRange(Split(element.@barcodes))
            Return ticketType
        End Function

#Region "Look-ups"

        Public Function GetSetting(name As String) As String
            Dim value As String = Nothing
            Settings.TryGetValue(name, value)
            Return value
        End Function

        Public Function FindCinema(cinemaId As String) As CinemaData
            Return Cinemas.FirstOrDefault(Function(c) c.Id = cinemaId)
        End Function

        Public Function FindSession(sessionId As Integer) As SessionData
            Return Sessions.FirstOrDefault(Function(s) s.Id = sessionId)
        End Function

        Public Function FindFilm(filmId As String) As FilmData
            Return Films.FirstOrDefault(Function(f) f.Id = filmId)
        End Function

        Public Function GetScreen(session As SessionData) As ScreenData
            Return FindCinema(session.CinemaId).Screens.Single(Function(s) s.Number = session.ScreenNumber)
        End Function

        ''' <summary>The session's ticket types; none when its price group has none.</summary>
        Public Function GetTicketTypes(session As SessionData) As List(Of TicketTypeData)
            Dim ticketTypes As List(Of TicketTypeData) = Nothing
            Return If(PriceGroups.TryGetValue(session.PriceGroupCode, ticketTypes), ticketTypes, New List(Of TicketTypeData))
        End Function

        Public Function FindVoucher(barcode As String) As VoucherData
            Return Vouchers.FirstOrDefault(Function(v) String.Equals(v.Barcode, barcode, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Whether another visitor's order holds the voucher.</summary>
        Public Function IsVoucherHeldElsewhere(barcode As String, userSessionId As String) As Boolean
            SyncLock _orders
                Return AllOrders().Any(Function(o) o.UserSessionId <> userSessionId AndAlso
                    o.Sessions.Any(Function(s) s.Tickets.Any(Function(t) String.Equals(t.VoucherBarcode, barcode, StringComparison.OrdinalIgnoreCase))))
            End SyncLock
        End Function

        ''' <summary>The tickets that all orders hold for the session on the member card.</summary>
        Public Function CountMemberCardTickets(sessionId As Integer, cardNumber As String) As Integer
            SyncLock _orders
                Return (From o In AllOrders() From s In o.Sessions Where s.SessionId = sessionId
                        From t In s.Tickets Where t.MemberCard = cardNumber).Count()
            End SyncLock
        End Function

#End Region

#Region "Order database"

        ''' <summary>
        ''' Adds a row to the error-log table, from this server, for the sales channel the appSetting
        ''' ClientClass names.
        ''' </summary>
        Public Sub LogError(errorNumber As Integer, message As String, source As String, appId As String, loggingMethod As String)
            SyncLock ErrorLog
                ErrorLog.Add(New ErrorLogEntry With {.Id = ErrorLog.Count + 1, .Logged = Date.Now, .ErrorNumber = errorNumber, .Message = message, .Source = source, .AppId = appId,
                    .LoggingMethod = loggingMethod, .SalesChannel = ConfigurationManager.AppSettings("ClientClass"), .ServerName = Environment.MachineName,
                    .Version = GetType(CinemaServer).Assembly.GetName().Version.ToString()})
            End SyncLock
        End Sub

        ''' <summary>
        ''' A copy of the user session's stored order, or Nothing when it has none.
        ''' </summary>
        Public Function GetOrder(userSessionId As String) As OrderRecord
            SyncLock _orders
                Dim order As OrderRecord = Nothing
                Return If(_orders.TryGetValue(If(userSessionId, ""), order), order.Clone(), Nothing)
            End SyncLock
        End Function

        ''' <summary>
        ''' Stores a copy of the order, numbering its new tickets, and stamps its update time unless
        ''' only its customer's details changed (isChange False).
        ''' </summary>
        Public Sub SaveOrder(order As OrderRecord, Optional isChange As Boolean = True)
            SyncLock _orders
                For Each ticket In order.Sessions.SelectMany(Function(s) s.Tickets).Where(Function(t) t.Id = 0)
                    _nextTicketId += 1
                    ticket.Id = _nextTicketId
                Next
                If isChange Then order.LastUpdated = Date.Now
                _orders(order.UserSessionId) = order.Clone()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Cancels the order: it is removed with everything it held. False when it was already paid for.
        ''' </summary>
        Public Function CancelOrder(userSessionId As String) As Boolean
            SyncLock _orders
                Dim order As OrderRecord = Nothing
                If _orders.TryGetValue(If(userSessionId, ""), order) AndAlso order.IsCompleted Then Return False
                _orders.Remove(If(userSessionId, ""))
                Return True
            End SyncLock
        End Function

        Friend Function NextBookingNumber() As Integer
            SyncLock _orders
                _nextBookingNumber += 1
                Return _nextBookingNumber
            End SyncLock
        End Function

        ''' <summary>A copy of the completed order of the cinema with the booking number, or Nothing.</summary>
        Public Function GetOrderHistory(cinemaId As String, bookingNumber As Integer) As OrderRecord
            SyncLock _orders
                Dim record = _history.FirstOrDefault(Function(o) o.CinemaId = cinemaId AndAlso o.BookingNumber = bookingNumber)
                Return If(record Is Nothing, Nothing, record.Clone())
            End SyncLock
        End Function

        Public Sub MarkConfirmationEmailSent(cinemaId As String, bookingNumber As Integer)
            SyncLock _orders
                Dim record = _history.FirstOrDefault(Function(o) o.CinemaId = cinemaId AndAlso o.BookingNumber = bookingNumber)
                If record IsNot Nothing Then record.ConfirmationEmailSent = True
            End SyncLock
        End Sub

        ''' <summary>The user session's last completed order, if any.</summary>
        Public Function GetCompletedOrder(userSessionId As String) As OrderRecord
            SyncLock _orders
                Dim record = _history.LastOrDefault(Function(o) o.UserSessionId = userSessionId)
                Return If(record Is Nothing, Nothing, record.Clone())
            End SyncLock
        End Function

        ''' <summary>
        ''' The print stream of a completed order, as the sales server prints it: sections split by "^",
        ''' fields "key=value" split by "~". The first section holds the cinema and booking, each middle
        ''' one a ticket (a field repeated for each of its seats), or with vouchers also one concession
        ''' item, and the last the customer.
        ''' </summary>
        Public Function GetPrintStream(record As OrderRecord, includeVouchers As Boolean) As String
            Dim cinema = FindCinema(record.CinemaId)
            Dim money = Function(cents As Integer) GetSetting("CurrencySymbol") & (cents / 100).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            Dim sections As New List(Of String) From {String.Format("V~Cinema={0}~CinemaAlt={1}~BookingNumber={2}~pdfTitle={0} {2}~pdfAuthor={0}", cinema.Name, cinema.NameAlt, record.BookingNumber)}
            For Each orderSession In record.Sessions
                Dim session = FindSession(orderSession.SessionId)
                Dim film = FindFilm(session.FilmId)
                Dim shown = String.Format("Film={0}~FilmAlt={1}~SessionTime={2:yyyy-MM-dd HH:mm}~Screen={3}~ScreenAlt={4}", film.Title, film.TitleAlt, session.Showtime, GetScreen(session).Name, GetScreen(session).NameAlt)
                sections.AddRange(orderSession.Tickets.Select(Function(t) String.Concat(shown, "~TicketType=", t.Description, "~TicketTypeAlt=", t.DescriptionAlt, "~Price=", money(t.PriceInCents),
                    String.Concat(t.Seats.Select(Function(s) "~Seat=" & SeatName(s))))))
                If includeVouchers Then
                    sections.AddRange(From c In orderSession.Concessions From unit In Enumerable.Range(1, c.Quantity)
                                      Select String.Concat(shown, "~TicketType=", c.Description, "~TicketTypeAlt=", c.DescriptionAlt, "~Price=", money(c.PriceInCents)))
                End If
            Next
            sections.Add("Customer=" & record.CustomerName)
            Return String.Join("^", sections)
        End Function

        ''' <summary>Orders in progress and completed ones: all that hold seats and vouchers.</summary>
        Private Function AllOrders() As IEnumerable(Of OrderRecord)
            Return _orders.Values.Union(_history)
        End Function

        ''' <summary>
        ''' Completes the user session's order: it is booked for good and given a booking number.
        ''' </summary>
        Public Function CompleteOrder(userSessionId As String) As Integer
            SyncLock _orders
                Dim record = GetOrder(userSessionId)
                If Not record.BookingNumber.HasValue Then record.BookingNumber = NextBookingNumber()
                record.IsCompleted = True
                record.PaymentStarted = False
                SaveOrder(record)
                _history.Add(_orders(userSessionId))
                Return record.BookingNumber.Value
            End SyncLock
        End Function

#End Region

#Region "Loyalty server"

        ''' <summary>The member whose e-mail address, username or card number is given, with that password; Nothing when there is none.</summary>
        Public Function ValidateMember(login As String, password As String) As LoyaltyMemberData
            Return LoyaltyMembers.FirstOrDefault(Function(m) (String.Equals(m.Email, login, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(m.Username, login, StringComparison.OrdinalIgnoreCase) OrElse
                m.CardNumber = login) AndAlso m.Password = password)
        End Function

        Public Function FindMember(memberId As String) As LoyaltyMemberData
            Return LoyaltyMembers.FirstOrDefault(Function(m) m.Id = memberId)
        End Function

        ''' <summary>The member as the loyalty server describes them, with their points balance.</summary>
        Public Function ToLoyaltyMember(member As LoyaltyMemberData) As Global.Vista.Loyalty.Interpreter.LoyaltyMember
            If member Is Nothing Then Return Nothing
            SyncLock LoyaltyMembers
                Return New Global.Vista.Loyalty.Interpreter.LoyaltyMember With {.MemberId = member.Id, .CardNumber = member.CardNumber, .Username = member.Username, .Email = member.Email, .Password = member.Password,
                    .FirstName = member.FirstName, .LastName = member.LastName, .ClubID = member.ClubId, .CurrentClubId = member.ClubId, .RequiresActivation = Not member.Activated,
                    .BalanceList = New ArrayList From {New Global.Vista.Loyalty.Interpreter.BalanceType With {.BalanceTypeID = PointsBalanceTypeId, .Name = "Points", .PointsRemaining = member.Points}}}
            End SyncLock
        End Function

        ''' <summary>
        ''' The member price of the item for members of the club, from the club's loyalty programme: its
        ''' price, else its percentage discount, else its amount off; Nothing when it has none.
        ''' </summary>
        Public Function GetMemberPrice(clubId As Integer, itemId As String, priceInCents As Integer) As Integer?
            Dim price = LoyaltyPrograms.Where(Function(p) p.ClubId = clubId).SelectMany(Function(p) p.MemberPrices).FirstOrDefault(Function(i) i.ItemId = itemId)
            If price Is Nothing Then Return Nothing
            If price.PriceInCents.HasValue Then Return price.PriceInCents.Value
            If price.DiscountPercent.HasValue Then Return CInt(Math.Round(priceInCents * (100D - price.DiscountPercent.Value) / 100D, MidpointRounding.AwayFromZero))
            Return Math.Max(0, priceInCents - If(price.PriceOffInCents, 0))
        End Function

        ''' <summary>The order buys a loyalty membership: it holds the join item of a club's loyalty programme.</summary>
        Public Function IsMembershipPurchase(order As OrderRecord) As Boolean
            Return order.Sessions.SelectMany(Function(s) s.Concessions).Concat(order.GiftStoreConcessions).Any(Function(c) LoyaltyPrograms.Any(Function(p) p.JoinItemId = c.ItemId))
        End Function

        ''' <summary>Keeps whether the member's account is activated, and the activation code sent to them.</summary>
        Public Sub SetMemberActivation(memberId As String, activated As Boolean, activationCode As String)
            SyncLock LoyaltyMembers
                Dim member = FindMember(memberId)
                member.Activated = activated
                member.ActivationCode = activationCode
            End SyncLock
        End Sub

        ''' <summary>Takes the points from the member's balance.</summary>
        Public Sub UsePoints(memberId As String, points As Decimal)
            SyncLock LoyaltyMembers
                FindMember(memberId).Points -= points
            End SyncLock
        End Sub

        ''' <summary>The balance type of the members' points.</summary>
        Public Const PointsBalanceTypeId As Integer = 1

        ''' <summary>The reward with that recognition id; Nothing when there is none.</summary>
        Public Function FindReward(recognitionId As Integer) As Global.Vista.Connect.Loyalty.ManualReward
            Return Rewards.FirstOrDefault(Function(r) r.Recognition.Id = recognitionId)
        End Function

        ''' <summary>Answers to a reward purchase.</summary>
        Public Enum RewardPurchase
            Bought
            NotFound
            NoLongerAvailable
            InsufficientPoints
        End Enum

        ''' <summary>
        ''' Sells the member that many of the reward: the points leave their balance (a reward paid in
        ''' another balance type than theirs is beyond it) and, unless unlimited, the reward's quantity falls.
        ''' </summary>
        Public Function BuyReward(memberId As String, recognitionId As Integer, quantity As Integer) As RewardPurchase
            SyncLock LoyaltyMembers
                Dim reward = FindReward(recognitionId)
                If reward Is Nothing Then Return RewardPurchase.NotFound
                Dim recognition = reward.Recognition
                If recognition.TotalAvailable < quantity OrElse recognition.LatestAvailableDate < Date.Now Then Return RewardPurchase.NoLongerAvailable
                Dim member = FindMember(memberId)
                If recognition.BalanceTypeId <> PointsBalanceTypeId OrElse member.Points < recognition.PointsCost * quantity Then Return RewardPurchase.InsufficientPoints
                member.Points -= recognition.PointsCost * quantity
                If Not recognition.IsUnlimitedReward() Then recognition.TotalAvailable -= quantity
                Return RewardPurchase.Bought
            End SyncLock
        End Function

        ''' <summary>Signs the member in on the user session until the expiry, or signs the session's member out when memberId is Nothing.</summary>
        Public Sub SetSessionMember(userSessionId As String, memberId As String, expiry As Date)
            SyncLock _memberSessions
                Dim current As KeyValuePair(Of String, Date)
                If memberId IsNot Nothing AndAlso Not (_memberSessions.TryGetValue(userSessionId, current) AndAlso current.Key = memberId) Then _loyaltySessionIds(userSessionId) = Guid.NewGuid().ToString("N")
                If memberId Is Nothing Then _memberSessions.Remove(userSessionId) Else _memberSessions(userSessionId) = New KeyValuePair(Of String, Date)(memberId, expiry)
            End SyncLock
        End Sub

        ''' <summary>The loyalty session of the member signed in on the user session, while it lasts; "" without one.</summary>
        Public Function GetLoyaltySessionId(userSessionId As String) As String
            SyncLock _memberSessions
                Return If(GetSessionMember(userSessionId) Is Nothing, "", _loyaltySessionIds(userSessionId))
            End SyncLock
        End Function

        ''' <summary>The member signed in on the user session, while their loyalty session lasts.</summary>
        Public Function GetSessionMember(userSessionId As String) As LoyaltyMemberData
            SyncLock _memberSessions
                Dim session As KeyValuePair(Of String, Date)
                Return If(_memberSessions.TryGetValue(If(userSessionId, ""), session) AndAlso session.Value > Date.Now, FindMember(session.Key), Nothing)
            End SyncLock
        End Function

#End Region

#Region "Payment gateway"

        ''' <summary>Gateway answers to a payment request.</summary>
        Public Const PaymentOk As Integer = 0
        Public Const PaymentDeclined As Integer = -14

        ''' <summary>
        ''' Why the gateway declines the card: its number fails the Luhn check, or it has expired;
        ''' Nothing when it is accepted.
        ''' </summary>
        Public Shared Function GetDeclineReason(cardNumber As String, expiry As Date?) As String
            Dim digits = If(cardNumber, "")
            If digits.Length < 12 OrElse Not digits.All(AddressOf Char.IsDigit) Then Return "The card number is not valid."
            Dim sum = 0
            For i = 0 To digits.Length - 1
                Dim digit = AscW(digits(digits.Length - 1 - i)) - AscW("0"c)
                If i Mod 2 = 1 Then digit = If(digit * 2 > 9, digit * 2 - 9, digit * 2)
                sum += digit
            Next
            If sum Mod 10 <> 0 Then Return "The card number is not valid."
            If Not expiry.HasValue OrElse New Date(expiry.Value.Year, expiry.Value.Month, 1).AddMonths(1) <= Date.Today Then Return "The card has expired."
            Return Nothing
        End Function

        Public Function IsEnrolledIn3DSecure(cardNumber As String) As Boolean
            Return Payment.ThreeDSecurePrefixes.Any(Function(p) If(cardNumber, "").StartsWith(p))
        End Function

        ''' <summary>Starts the card holder's 3-D Secure authentication; the id goes to the issuer as PaReq.</summary>
        Public Function Begin3DSecure(userSessionId As String, amountInCents As Integer) As String
            SyncLock _threeDSecureRequests
                Dim id = Guid.NewGuid().ToString("N")
                _threeDSecureRequests(id) = New KeyValuePair(Of String, Integer)(userSessionId, amountInCents)
                Return id
            End SyncLock
        End Function

        ''' <summary>
        ''' Ends an authentication with the issuer's answer (PaRes "id|Y" or "id|N"): True when the
        ''' card holder passed it for this order and amount. Each answer counts once.
        ''' </summary>
        Public Function Finish3DSecure(userSessionId As String, amountInCents As Integer, paRes As String) As Boolean
            Dim parts = If(paRes, "").Split("|"c)
            SyncLock _threeDSecureRequests
                Dim request As KeyValuePair(Of String, Integer)
                If parts.Length <> 2 OrElse Not _threeDSecureRequests.TryGetValue(parts(0), request) Then Return False
                _threeDSecureRequests.Remove(parts(0))
                Return parts(1) = "Y" AndAlso request.Key = userSessionId AndAlso request.Value = amountInCents
            End SyncLock
        End Function

        ''' <summary>Records a payment the gateway took for the order; its reference is returned.</summary>
        Public Function RecordPayment(userSessionId As String, amountInCents As Integer, cardType As String, cardNumber As String) As String
            Dim record = GetOrder(userSessionId)
            Dim reference = "P" & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant()
            record.Payments.Add(New PaymentRecord With {.AmountInCents = amountInCents, .CardType = cardType, .Reference = reference,
                .MaskedCardNumber = New String("*"c, Math.Max(0, cardNumber.Length - 4)) & cardNumber.Substring(Math.Max(0, cardNumber.Length - 4))})
            SaveOrder(record)
            Return reference
        End Function

        Public Sub RecordFailedPayment(userSessionId As String)
            Dim record = GetOrder(userSessionId)
            record.FailedPaymentAttempts += 1
            SaveOrder(record)
        End Sub

#End Region

#Region "Sales server"

        ''' <summary>
        ''' Seats that other orders, and other orders' seat reservations, hold for the session, as
        ''' "area|row|seat".
        ''' </summary>
        Public Function GetTakenSeats(sessionId As Integer, excludingUserSessionId As String) As HashSet(Of String)
            SyncLock _orders
                Dim ownTransaction = If(_orders.ContainsKey(If(excludingUserSessionId, "")), _orders(excludingUserSessionId).TempTransactionId, Nothing)
                Dim taken = New HashSet(Of String)(From o In AllOrders() Where o.UserSessionId <> excludingUserSessionId OrElse o.IsCompleted
                                                   From s In o.Sessions Where s.SessionId = sessionId
                                                   From t In s.Tickets From seat In t.Seats Select seat)
                For Each reservation In _reservations.Where(Function(r) r.Key <> ownTransaction AndAlso r.Value.ContainsKey(sessionId))
                    taken.UnionWith(reservation.Value(sessionId))
                Next
                Return taken
            End SyncLock
        End Function

        ''' <summary>
        ''' The seats a seat-data string names ("|count|category|area|row|column|..."), as
        ''' "area|row|seat"; Nothing when it is malformed or names a seat the plan does not have.
        ''' </summary>
        Public Function ParseSeatData(session As SessionData, seatData As String) As List(Of String)
            Dim parts = If(seatData, "").Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim count As Integer
            If parts.Length = 0 OrElse Not Integer.TryParse(parts(0), count) OrElse parts.Length <> 1 + count * 4 Then Return Nothing
            Dim seats As New List(Of String)
            Dim screen = GetScreen(session)
            For i = 0 To count - 1
                Dim areaNumber, rowIndex, column As Integer
                If Not Integer.TryParse(parts(2 + i * 4), areaNumber) OrElse Not Integer.TryParse(parts(3 + i * 4), rowIndex) OrElse Not Integer.TryParse(parts(4 + i * 4), column) Then Return Nothing
                Dim area = screen.Areas.FirstOrDefault(Function(a) a.Number = areaNumber AndAlso a.CategoryCode = parts(1 + i * 4))
                Dim row = If(area Is Nothing, Nothing, area.Rows.FirstOrDefault(Function(r) r.Index = rowIndex))
                Dim seat = If(row Is Nothing, Nothing, row.Seats.FirstOrDefault(Function(p) p.Column = column))
                If seat Is Nothing Then Return Nothing
                seats.Add(SeatKey(area.Number, row.Id, seat.Number))
            Next
            Return seats
        End Function

        ''' <summary>
        ''' Gives the order's allocatable tickets of the session the chosen seats, in order: the seats
        ''' must be as many as the tickets take, in their areas, and free. The order is changed only
        ''' on success.
        ''' </summary>
        Public Function SetSelectedSeats(order As OrderRecord, sessionId As Integer, seatData As String) As Integer
            Dim session = FindSession(sessionId)
            Dim orderSession = order.Sessions.FirstOrDefault(Function(s) s.SessionId = sessionId)
            If session Is Nothing OrElse orderSession Is Nothing Then Return SeatsInvalid
            Dim seats = ParseSeatData(session, seatData)
            If seats Is Nothing Then Return SeatsInvalid
            Dim tickets = orderSession.Tickets.Where(Function(t) t.IsAllocatable).ToList()
            If seats.Count <> tickets.Sum(Function(t) t.SeatCount) OrElse seats.Distinct().Count() <> seats.Count Then Return SeatsInvalid
            SyncLock _orders
                Dim free = New HashSet(Of String)(GetFreeSeats(session, order.UserSessionId).Select(Function(f) f.Key))
                If Not seats.All(Function(s) free.Contains(s)) Then Return SeatsUnavailable
                Dim areaOf = Function(seat As String) GetScreen(session).Areas.First(Function(a) CStr(a.Number) = seat.Split("|"c)(0)).CategoryCode
                Dim bySeatArea = seats.GroupBy(areaOf).ToDictionary(Function(g) g.Key, Function(g) New Queue(Of String)(g))
                For Each ticket In tickets
                    Dim areaSeats As Queue(Of String) = Nothing
                    If Not bySeatArea.TryGetValue(ticket.AreaCategoryCode, areaSeats) OrElse areaSeats.Count < ticket.SeatCount Then Return SeatsInvalid
                Next
                For Each ticket In tickets
                    ticket.Seats = Enumerable.Range(1, ticket.SeatCount).Select(Function(i) bySeatArea(ticket.AreaCategoryCode).Dequeue()).ToList()
                Next
                Return SeatsOk
            End SyncLock
        End Function

        ''' <summary>
        ''' Starts a temporary sales-server transaction that can hold seats before tickets are booked.
        ''' </summary>
        Public Function StartTransaction() As String
            SyncLock _orders
                Dim id = Guid.NewGuid().ToString("N")
                _reservations(id) = New Dictionary(Of Integer, List(Of String))
                Return id
            End SyncLock
        End Function

        ''' <summary>
        ''' Holds the chosen seats of the session for the transaction, or releases what it holds; the
        ''' seats must be free.
        ''' </summary>
        Public Function ReserveSeats(transactionId As String, sessionId As Integer, seatData As String, release As Boolean) As Integer
            SyncLock _orders
                Dim held As Dictionary(Of Integer, List(Of String)) = Nothing
                If Not _reservations.TryGetValue(If(transactionId, ""), held) Then Return SeatsInvalid
                If release Then
                    held.Remove(sessionId)
                    Return SeatsOk
                End If
                Dim session = FindSession(sessionId)
                Dim seats = If(session Is Nothing, Nothing, ParseSeatData(session, seatData))
                If seats Is Nothing Then Return SeatsInvalid
                Dim holder = _orders.Values.FirstOrDefault(Function(o) o.TempTransactionId = transactionId)
                Dim free = New HashSet(Of String)(GetFreeSeats(session, If(holder Is Nothing, "", holder.UserSessionId)).Select(Function(f) f.Key))
                For Each other In _reservations.Where(Function(r) r.Key <> transactionId AndAlso r.Value.ContainsKey(sessionId))
                    free.ExceptWith(other.Value(sessionId))
                Next
                If Not seats.All(Function(s) free.Contains(s)) Then Return SeatsUnavailable
                held(sessionId) = seats
                Return SeatsOk
            End SyncLock
        End Function

        ''' <summary>The seats the transaction holds for the session.</summary>
        Public Function GetReservedSeats(transactionId As String, sessionId As Integer) As List(Of String)
            SyncLock _orders
                Dim held As Dictionary(Of Integer, List(Of String)) = Nothing
                If transactionId Is Nothing OrElse Not _reservations.TryGetValue(transactionId, held) OrElse Not held.ContainsKey(sessionId) Then Return New List(Of String)
                Return New List(Of String)(held(sessionId))
            End SyncLock
        End Function

        Private Function TakeReservedSeats(order As OrderRecord, sessionId As Integer) As List(Of String)
            Dim held As Dictionary(Of Integer, List(Of String)) = Nothing
            If order.TempTransactionId Is Nothing OrElse Not _reservations.TryGetValue(order.TempTransactionId, held) OrElse Not held.ContainsKey(sessionId) Then Return New List(Of String)
            Dim seats = held(sessionId)
            held.Remove(sessionId)
            Return seats
        End Function

        ''' <summary>
        ''' Seats of the session that can still be sold to the given order: all seats of the plan less
        ''' the unavailable ones and those other orders hold; none when the session is sold out.
        ''' </summary>
        Public Function GetFreeSeats(session As SessionData, userSessionId As String) As List(Of FreeSeat)
            Dim free As New List(Of FreeSeat)
            If session.SoldOut Then Return free
            Dim taken = GetTakenSeats(session.Id, userSessionId)
            For Each area In GetScreen(session).Areas
                For Each row In area.Rows
                    For Each seat In row.Seats.Where(Function(s) Not s.Unavailable)
                        Dim key = SeatKey(area.Number, row.Id, seat.Number)
                        If Not taken.Contains(key) Then free.Add(New FreeSeat With {.Key = key, .Area = area, .Row = row, .Seat = seat})
                    Next
                Next
            Next
            Return free
        End Function

        Public Shared Function SeatKey(areaNumber As Integer, rowId As String, seatNumber As String) As String
            Return areaNumber & "|" & rowId & "|" & seatNumber
        End Function

        ''' <summary>
        ''' Seats a free-seating session has left for the given order.
        ''' </summary>
        Public Function GetRemainingCapacity(session As SessionData, userSessionId As String) As Integer
            If session.SoldOut Then Return 0
            SyncLock _orders
                Dim sold = (From o In AllOrders() Where o.UserSessionId <> userSessionId OrElse o.IsCompleted
                            From s In o.Sessions Where s.SessionId = session.Id
                            From t In s.Tickets Where t.IsOrdered Select t.SeatCount).Sum()
                Return GetScreen(session).SeatCount - sold
            End SyncLock
        End Function

        ''' <summary>
        ''' Books the order's new tickets for the session: they must fit in the seats left and, for
        ''' allocated seating, take the seats the order's transaction reserved, else are given seats
        ''' next to each other where a row has room (unless autoAllocate is off, when the visitor picks
        ''' them). Loyalty tickets need a signed-in member. The order's first booking gives it its booking number.
        ''' Returns BookingOk or the reason the booking failed; the order is changed only on success.
        ''' </summary>
        Public Function BookTickets(order As OrderRecord, sessionId As Integer, autoAllocate As Boolean, hasLoyaltyMember As Boolean) As Integer
            Dim session = FindSession(sessionId)
            Dim orderSession = order.Sessions.FirstOrDefault(Function(s) s.SessionId = sessionId)
            If session Is Nothing OrElse orderSession Is Nothing Then Return BookingInsufficientSeats
            Dim newTickets = orderSession.Tickets.Where(Function(t) Not t.IsOrdered).ToList()
            If Not hasLoyaltyMember AndAlso newTickets.Any(Function(t) t.Category = "Loyalty") Then Return BookingMemberRequired
            SyncLock _orders
                Dim seatsNeeded = newTickets.Sum(Function(t) t.SeatCount)
                If Not session.IsAllocatedSeating Then
                    Dim held = orderSession.Tickets.Where(Function(t) t.IsOrdered).Sum(Function(t) t.SeatCount)
                    If held + seatsNeeded > GetRemainingCapacity(session, order.UserSessionId) Then Return BookingInsufficientSeats
                Else
                    Dim free = GetFreeSeats(session, order.UserSessionId)
                    Dim ownSeats = New HashSet(Of String)(orderSession.Tickets.SelectMany(Function(t) t.Seats))
                    free.RemoveAll(Function(f) ownSeats.Contains(f.Key))
                    Dim reserved = New Queue(Of String)(TakeReservedSeats(order, sessionId))
                    For Each ticket In newTickets.Where(Function(t) t.IsAllocatable)
                        While ticket.Seats.Count < ticket.SeatCount AndAlso reserved.Count > 0
                            ticket.Seats.Add(reserved.Dequeue())
                        End While
                    Next
                    free.RemoveAll(Function(f) orderSession.Tickets.Any(Function(t) t.Seats.Contains(f.Key)))
                    For Each areaTickets In newTickets.Where(Function(t) t.Seats.Count = 0).GroupBy(Function(t) t.AreaCategoryCode)
                        Dim areaFree = free.Where(Function(f) f.Area.CategoryCode = areaTickets.Key).ToList()
                        Dim needed = areaTickets.Sum(Function(t) t.SeatCount)
                        If needed > areaFree.Count Then Return BookingInsufficientSeats
                        If autoAllocate Then
                            Dim chosen = ChooseSeats(areaFree, needed)
                            For Each ticket In areaTickets
                                ticket.Seats.AddRange(chosen.Take(ticket.SeatCount).Select(Function(f) f.Key))
                                chosen = chosen.Skip(ticket.SeatCount).ToList()
                            Next
                        End If
                    Next
                End If
                For Each ticket In newTickets
                    ticket.IsOrdered = True
                Next
                If Not order.BookingNumber.HasValue Then order.BookingNumber = NextBookingNumber()
                Return BookingOk
            End SyncLock
        End Function

        ''' <summary>
        ''' The best seats for a group: a run of seats side by side in one row (no gap between them),
        ''' nearest the middle of the plan; when no row has room, the first free seats row by row.
        ''' </summary>
        Private Shared Function ChooseSeats(free As List(Of FreeSeat), needed As Integer) As List(Of FreeSeat)
            Dim best As List(Of FreeSeat) = Nothing
            Dim bestDistance = Double.MaxValue
            For Each row In free.GroupBy(Function(f) f.Area.Number & "|" & f.Row.Id)
                Dim seats = row.OrderBy(Function(f) f.Seat.Column).ToList()
                Dim middleRow = row.First().Area.Rows.Count / 2.0
                For start = 0 To seats.Count - needed
                    Dim run = seats.GetRange(start, needed)
                    If run.Last().Seat.Column - run.First().Seat.Column <> needed - 1 Then Continue For
                    Dim columns = row.First().Row.Seats.Max(Function(s) s.Column)
                    Dim distance = Math.Abs((run.First().Seat.Column + run.Last().Seat.Column) / 2.0 - columns / 2.0) + Math.Abs(row.First().Row.Index - middleRow) * 2
                    If distance < bestDistance Then
                        best = run
                        bestDistance = distance
                    End If
                Next
            Next
            Return If(best, free.Take(needed).ToList())
        End Function

#End Region

    End Class

    Public Class FreeSeat
        Public Property Key As String
        Public Property Area As AreaData
        Public Property Row As RowData
        Public Property Seat As SeatPlace
    End Class

End Namespace
