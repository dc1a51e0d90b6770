' The stand-in server's data seen as the maker's entities (see CinemaServer.vb).
Imports Vista.Connect

Namespace Global.StandIn

    Friend Module EntityMaps

        Private Function Text(primary As String, alternate As String) As Translation
            Return New Translation With {.Primary = primary, .Alternate = alternate}
        End Function

        Friend Function ToCinema(cinema As CinemaData) As Cinema
            Return New Cinema With {.ID = cinema.Id, .Name = Text(cinema.Name, cinema.NameAlt), .HasConcessions = cinema.HasConcessions, .DisplaySofaSeats = cinema.SofaEnabled, .IsGiftStore = cinema.IsGiftStore,
                .IsOnlineSalesAvailable = cinema.Status = "Open"}
        End Function

        Friend Function ToSession(server As CinemaServer, session As SessionData) As Session
            Dim screen = server.GetScreen(session)
            Dim film = server.FindFilm(session.FilmId)
            Return New Session With {.SessionId = CStr(session.Id), .CinemaId = session.CinemaId, .ScheduledFilmId = session.FilmId,
                .FilmTitle = Text(film.Title, film.TitleAlt), .Showtime = session.Showtime, .ScreenNumber = screen.Number,
                .ScreenName = Text(screen.Name, screen.NameAlt), .IsAllocatedSeating = session.IsAllocatedSeating, .PriceGroupCode = session.PriceGroupCode}
        End Function

        Friend Function ToScheduledFilm(film As FilmData) As ScheduledFilm
            Return New ScheduledFilm With {.ScheduledFilmId = film.Id, .FilmHOPK = film.HOPK, .FilmHOCode = film.Code,
                .Title = Text(film.Title, film.TitleAlt), .Rating = Text(film.Rating, film.RatingAlt)}
        End Function

        Friend Function ToSessionTicketType(ticketType As TicketTypeData, session As SessionData) As SessionTicketType
            Dim isThirdParty = ticketType.Category = "ThirdParty"
            Return New SessionTicketType With {.IsPackageTicket = ticketType.Children.Count > 0,
                .DisplaySequence = CinemaServer.Current.GetTicketTypes(session).IndexOf(ticketType) + 1,
                .ThirdPartyMemberTicketType = If(isThirdParty, ThirdPartyMemberTicketTypes.Loyalty, ThirdPartyMemberTicketTypes.Undefined),.TicketTypeCode = ticketType.Code, .Description = ticketType.Description, .DescriptionAlt = ticketType.DescriptionAlt,
                .PriceInCents = ticketType.PriceInCents, .TicketFeeInCents = ticketType.FeeInCents, .BookingFeeInCents = ticketType.BookingFeeInCents,
                .TicketCategory = DirectCast([Enum].Parse(GetType(TicketCategories), ticketType.Category), TicketCategories),
                .AreaCategoryCode = ticketType.AreaCategoryCode, .AreaCategorySequence = CInt(ticketType.AreaCategoryCode),
                .SeatCount = ticketType.SeatCount, .IsAllocatableSeating = session.IsAllocatedSeating,
                .ThirdPartyMembershipName = If(ticketType.MembershipName, "")}
        End Function

        Friend Function ToTicket(ticket As TicketRecord) As Ticket
            Return New Ticket With {.Id = ticket.Id, .SessionId = ticket.SessionId, .TicketTypeCode = ticket.TicketTypeCode,
                .Description = ticket.Description, .DescriptionAlt = ticket.DescriptionAlt,
                .TicketCategory = DirectCast([Enum].Parse(GetType(TicketCategories), ticket.Category), TicketCategories),
                .PriceEachInCents = ticket.PriceInCents, .TotalTicketFeeAmountInCents = ticket.FeeInCents, .BookingFeeInCents = ticket.BookingFeeInCents,
                .SeatCount = ticket.SeatCount, .IsAllocatedSeat = ticket.IsAllocatable,
                .Seats = ticket.Seats.Select(AddressOf SeatName).ToList(),
                .LoyaltyRecognitionId = If(ticket.LoyaltyRecognitionId, ""), .VoucherBarcode = ticket.VoucherBarcode, .VoucherPIN = ticket.VoucherPIN,
                .ThirdPartyMembershipName = If(ticket.MembershipName, ""), .ThirdPartyMemberCardNumber = ticket.MemberCard, .ThirdPartyMemberCardHash = ticket.MemberCardHash}
        End Function

        Friend Function ToConcessionItem(item As ConcessionItemData) As ConcessionItem
            Return New ConcessionItem With {.Id = item.Id, .Description = item.Description, .DescriptionAlt = item.DescriptionAlt,
                .ExtendedDescription = item.ExtendedDescription, .ExtendedDescriptionAlt = item.ExtendedDescriptionAlt, .PriceInCents = item.PriceInCents,
                .TabId = item.TabId, .TabName = Text(item.TabName, item.TabNameAlt), .ImageUri = item.Image, .RestrictToLoyalty = item.LoyaltyOnly,
                .RecognitionId = item.RecognitionId, .IsElectronicallyDelivered = item.IsElectronic}
        End Function

        Friend Function ToConcession(concession As ConcessionRecord) As Concession
            Return New Concession With {.ItemId = concession.ItemId, .SessionId = concession.SessionId, .Quantity = concession.Quantity,
                .PriceInCents = concession.PriceInCents, .Description = concession.Description, .DescriptionAlt = concession.DescriptionAlt,
                .RecognitionId = concession.RecognitionId, .PromotionCode = concession.PromotionCode}
        End Function

        ''' <summary>A delivery as the order database stores it: recipient, sender, message and postal address.</summary>
        Friend Function ToDeliveryRecord(delivery As OrderDelivery) As DeliveryRecord
            Dim address = delivery.DeliveryAddress
            Return New DeliveryRecord With {.Code = delivery.Code, .Name = address.Name, .Email = address.Email, .SenderName = delivery.BillingAddress.Name,
                .GiftMessage = delivery.GiftMessage, .Address1 = address.Address1, .Address2 = address.Address2, .Town = address.Town, .Postcode = address.Postcode, .Country = address.Country}
        End Function

        Friend Function ToGiftStoreConcession(concession As ConcessionRecord) As GiftStoreConcession
            Return New GiftStoreConcession With {.ItemId = concession.ItemId, .Quantity = concession.Quantity, .PriceInCents = concession.PriceInCents,
                .Description = concession.Description, .DescriptionAlt = concession.DescriptionAlt, .DeliveryCode = concession.DeliveryCode,
                .IsGift = concession.IsGift, .IsElectronicallyDelivered = concession.IsElectronic}
        End Function

        ''' <summary>The stored order an order entity was read from: the completed one of its booking, else the user session's.</summary>
        Friend Function FindRecord(order As Order) As OrderRecord
            Dim completed = If(order.BookingNumber.HasValue, CinemaServer.Current.GetOrderHistory(order.CinemaId, order.BookingNumber.Value), Nothing)
            Return If(completed, CinemaServer.Current.GetOrder(order.UserSessionId))
        End Function

        ''' <summary>The points the order's tickets and concessions are paid with.</summary>
        Friend Function PointsUsed(record As OrderRecord) As Decimal
            Return record.Sessions.Sum(Function(s) s.Tickets.Where(Function(t) t.DiscountApplied).Sum(Function(t) New Global.Vista.Connect.WebClient.Ticket(t).DiscountPointsCost) +
                s.Concessions.Sum(Function(c) c.DiscountQuantity * New Global.Vista.Connect.WebClient.Concession(c).DiscountPointsCost))
        End Function

        ''' <summary>A held seat ("area|row|seat") as the customer reads it: "row-seat".</summary>
        Friend Function SeatName(seat As String) As String
            Dim parts = seat.Split("|"c)
            Return parts(1) & "-" & parts(2)
        End Function

        ''' <summary>Tickets, booking fees, concessions and the delivery fee of a stored order; what is paid with points costs nothing.</summary>
        Friend Function OrderTotalInCents(record As OrderRecord) As Integer
            Dim tickets = record.Sessions.SelectMany(Function(s) s.Tickets).ToList()
            Return tickets.Sum(Function(t) If(t.DiscountApplied, 0, t.PriceInCents) + t.BookingFeeInCents) + record.FreightInCents +
                record.Sessions.SelectMany(Function(s) s.Concessions).Sum(Function(c) (c.Quantity - c.DiscountQuantity) * c.PriceInCents) +
                record.GiftStoreConcessions.Sum(Function(c) c.Quantity * c.PriceInCents)
        End Function

        ''' <summary>A session's concession as the order database stores it.</summary>
        Friend Function ToConcessionRecord(concession As Concession, sessionId As Integer) As ConcessionRecord
            Return New ConcessionRecord With {.ItemId = concession.ItemId, .SessionId = sessionId, .Quantity = concession.Quantity, .PriceInCents = concession.PriceInCents,
                .Description = concession.Description, .DescriptionAlt = concession.DescriptionAlt, .RecognitionId = concession.RecognitionId, .PromotionCode = concession.PromotionCode}
        End Function

        ''' <summary>
        ''' Fills an order entity from the stored order: its sessions (tickets are loaded apart) and totals.
        ''' </summary>
        Friend Sub CopyToOrder(server As CinemaServer, record As OrderRecord, order As Order)
            Dim tickets = record.Sessions.SelectMany(Function(s) s.Tickets).ToList()
            order.UserSessionId = record.UserSessionId
            order.CinemaId = record.CinemaId
            order.IsOnlineShopOrder = If(server.FindCinema(record.CinemaId)?.IsGiftStore, False)
            order.IsLoyaltyActivationPurchase = server.IsMembershipPurchase(record)
            order.CurrentSessionId = If(record.CurrentSessionId = "", CType(Nothing, Integer?), CInt(record.CurrentSessionId))
            order.LastUpdatedTime = record.LastUpdated
            order.PaymentStarted = record.PaymentStarted
            order.BookingFeeInCents = tickets.Sum(Function(t) t.BookingFeeInCents)
            order.FreightValueInCents = record.FreightInCents
            order.DeliveryMethodCode = record.DeliveryMethodCode
            order.TotalPrice = OrderTotalInCents(record)
            order.BookingNumber = record.BookingNumber
            order.CustomerName = record.CustomerName
            order.CustomerEmail = record.CustomerEmail
            order.Sessions = record.Sessions.Select(Function(s) New SessionOrder With {.Id = s.SessionId, .SeatSelectionDone = s.SeatSelectionDone = "Y",
                .Session = ToSession(server, server.FindSession(s.SessionId))}).ToList()
        End Sub

    End Module

End Namespace
