' Builds what the payment-finish stage shows and sends: order, payment and configuration values in
' string-keyed hashtables, SMS ticket text, ticket confirmation emails with optional print-at-home
' PDF and pass attachments, and gift store confirmation emails. GetPaymentFinishOrderDetails
' flattens the order's first session into pipe-delimited ticket and concession strings.
' SendConfirmationEmail and PrepareSMSTicketValues later split those strings back apart in groups
' of four and three fields. BuildSessionItemsDatatable produces the same pipe formats from stored
' order history instead of the live order. The ticket confirmation paths end in PerformEmailSend,
' which attaches files, sends the customer mail and an optional copy, then disposes the
' attachments and deletes any generated PDF. All members are Shared and keep no state between
' calls; services come from the dependency-injection kernel or visUtilities, and each method that
' creates a DataServices client disposes it itself.
#Region " Imports "

Imports System.Configuration
Imports System.Net.Mail
Imports System.Text
Imports InternetTicketing.Domain
Imports Ninject
Imports Vista.Connect.Configuration
Imports Vista.Connect.Configuration.Cinema
Imports Vista.Connect.Repositories.DCEngine
Imports Vista.Connect.Services
Imports Vista.Connect.WebClient
Imports Vista.PassManagement
Imports Vista.PassManagement.Contracts
Imports Vista.Web
Imports Vista.Web.Repository

#End Region    ' Imports

''' <summary>
''' Every member is Shared, so the class works as a module of helpers. The nested
''' GiftStoreConfirmationFields, EmailSettings and EmailResult types only carry arguments and
''' results for the methods here.
''' </summary>
Public Class visPaymentFinishCommon
    ''' <summary>
    ''' Besides naming the class, this constant is the page name BuildSessionItemsDatatable passes
    ''' to visUtilities.ReadText to look up the seat-list label, so changing it changes which text
    ''' entry is read.
    ''' </summary>
    Public Const className As String = "visPaymentFinishCommon"

    ''' <summary>
    ''' Maps the Boolean to language code "1" (primary) or "2" (alternate) and uses the order's own
    ''' CustomerPhone as the SMS number. It then copies eight of the hashtable entries into a typed
    ''' PaymentFinishOrderDetails. The SMS entries carry real values only when the barcode provider
    ''' setting is configured, because that setting gates PrepareSMSTicketValues in the hashtable
    ''' overload.
    ''' </summary>
    Public Shared Function GetPaymentFinishOrderDetails(Order As Order, IsPrimaryLang As Boolean) As PaymentFinishOrderDetails
        Dim orderDetails = GetPaymentFinishOrderDetails(Order, CStr(IIf(IsPrimaryLang, "1", "2")), Order.CustomerPhone)
        Return New PaymentFinishOrderDetails() With {
            .CustomerPhone = orderDetails("SMS_PHONE_NUMBER"),
            .BarcodeBookingNumber = orderDetails("SMS_BARCODE"),
            .SMSBodyText = orderDetails("SMS_BODY_TEXT"),
            .SMSMovieName = orderDetails("SMS_MOVIE_NAME"),
            .SMSSessionDateTime = orderDetails("SMS_DATE_TIME"),
            .SMSCinemaName = orderDetails("SMS_CINEMA_NAME"),
            .SessionDisplayDate = orderDetails("SESSION_DATE"),
            .SessionDisplayTime = orderDetails("SESSION_TIME")
        }
    End Function

    '-----------------------------------------------------------------------
    'NAME:		GetPaymentFinishOrderDetails
    'PURPOSE:	Assigns the order data from the webclient(usually session object) retrieved from the db to a hashtable
    'INPUTS:	order from the web client
    'RETURNS:	Order details hash table
    '-----------------------------------------------------------------------
    Public Shared Function GetPaymentFinishOrderDetails(Order As Order, CurrentLanguage As String, PhoneNumber As String) As Hashtable
        ' Everything computed is stored here under upper-case keys, and callers read it back by
        ' those exact strings. A Hashtable returns Nothing for a key it does not hold, so a
        ' renamed key fails quietly at the reader.
        Dim hshOrderValues As Hashtable = New Hashtable
        ' The client is created before the Try so the Finally can dispose it, whether the method
        ' returns normally or after logging an error.
        Dim client As DataServices = visUtilities.GetDataServices

        'assign the key values from the session object to variables that can be stored in a controls viewstate. 
        Dim sCinemaID As String = ""
        Dim lOrderTotal As Integer = 0
        Dim sOrderTotal As String = ""
        Dim sCurrentSessionID As String = ""
        Dim sCinemaName As String = ""
        Dim sCinemaOpName As String = ""
        Dim sCinemaOpError As String
        Dim oCurrentSession As Session
        Dim sMovieName As String = ""
        Dim sMovieClassification As String = ""
        Dim sCurrentDate As String = ""
        Dim sCurrentTime As String = ""
        Dim sTicketInfo As String = ""
        Dim lBookingFee As Integer
        Dim sConcessionInfo As String = ""
        Dim sBookingNo As String = ""
        Dim sVistaOrderID As String = ""
        Dim TransNo As String = ""
        Dim sSMS_PhoneNumber As String = ""      'may change depending on the Country prefix settings
        Dim sSMS_TicketNo As String = ""
        Dim sSMS_MovieName As String = ""
        Dim sSMS_CinemaName As String = ""
        ' Holds today's date unless PrepareSMSTicketValues runs and reads a session time from the
        ' database, in which case it is replaced ByRef.
        Dim dtSessionDate As DateTime = Today
        Dim sSMS_BodyText As String = ""
        Dim lTicketPriceInCents As Long = 0
        Dim sCurrentTkt As String = ""
        ' iCount is the number of ticket entries in the session. iAllTickets is the same count
        ' with each package replaced by the number of tickets inside it. Both go to
        ' PrepareSMSTicketValues for the ticket-count placeholders in the SMS body.
        Dim iCount As Integer = 0
        ' Size of the group being built: consecutive tickets of the same TicketType are merged
        ' into one output line, and this counts how many have been merged so far.
        Dim iGroupTicketCount As Integer = 0
        Dim iAllTickets As Integer = 0

        ' Ticket lines in groups of four pipe-separated fields: quantity, description, formatted
        ' price, and seat label with seats. SendConfirmationEmail and PrepareSMSTicketValues read
        ' fields by position, so this order must not change.
        Dim sTicketList As String = ""
        ' Comma-separated barcodes of vouchers used on the session's tickets, stored under
        ' TKT_VOUCHERS_USED.
        Dim sVoucherList As String = ""

        ' Seats of the current ticket group only; a new list is created each time a group starts,
        ' so seats never leak between groups.
        Dim oOrderItems As New List(Of OrderedSeat)
        Dim i As Integer = 0
        ' k counts tickets already processed, so k = 0 marks the first ticket, which opens the
        ' first group without flushing anything.
        Dim k As Integer = 0

        Dim sSeatList As String = ""
        ' The row/seat separator is read from configuration so seat text here matches the rest of
        ' the booking pages.
        Dim config As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
        Dim rowSeatSeparator As String = config.RowSeatSeparator

        Try
            sCinemaID = Order.CinemaID
            ' The order value is held in cents; visUtilities.FormatCcy turns the integer into the
            ' display currency text.
            lOrderTotal = CInt(Order.OrderValueinCents)
            sOrderTotal = visUtilities.FormatCcy(lOrderTotal)

            ' Only the first session is described. Tickets of further sessions are not listed, and
            ' the session count is used later only as the multi-session flag for the SMS template.
            oCurrentSession = Order.Sessions(0)

            If oCurrentSession IsNot Nothing Then

                sCurrentSessionID = CStr(oCurrentSession.SessionId)
                sCinemaName = visUtilities.GetCinemaName("", CurrentLanguage, sCurrentSessionID, sCinemaID)

                'get cinema operator name using the 'Cinema_intNum' 
                'NOTE: if more than one cinema is being ordered from, then 
                'how do we have data for two Cinema Operators?
                Try
                    ' Reads the operator name from the first row of the first table. Any failure,
                    ' including an empty result, is swallowed and leaves the name empty, so a
                    ' missing operator does not abort the order summary.
                    sCinemaOpName = CStr(client.GetCinemaOpName(sCinemaID, sCurrentSessionID, sCinemaOpError).Tables(0).Rows(0).Item("CinOperator_strName"))
                Catch ex As Exception
                    sCinemaOpName = ""
                End Try

                ' Language code "2" selects the alternate-language film title and classification;
                ' any other code uses the primary columns. The same rule picks ticket and
                ' concession descriptions below.
                If CurrentLanguage = "2" Then
                    sMovieName = oCurrentSession.AltFilmTitle
                    sMovieClassification = oCurrentSession.AltFilmClassification
                Else
                    sMovieName = oCurrentSession.FilmTitle
                    sMovieClassification = oCurrentSession.FilmClassification
                End If

                sCurrentDate = visUtilities.GetDate(oCurrentSession.SessionTime, CurrentLanguage)
                sCurrentTime = visUtilities.FormatTime(oCurrentSession.SessionTime)

                'get the ticket numbers of all the ticket types and shows them individually.
                For Each oCurrentTkt As Ticket In oCurrentSession.Tickets
                    ' Count example: a session with one adult ticket and one package holding three
                    ' child tickets gives iCount = 2 and iAllTickets = 1 + 3 = 4. The package's
                    ' own entry is subtracted before its children are added.
                    iCount += 1
                    iAllTickets += 1
                    If oCurrentTkt.IsTicketPackage Then
                        iAllTickets -= 1
                        For Each childTicket As Ticket In oCurrentTkt.PackageTickets
                            iAllTickets += 1
                        Next
                    End If
                    ' Grouping only merges adjacent tickets. If types arrive as Adult, Child,
                    ' Adult, three groups are produced, not two, because each ticket is compared
                    ' only with the type of the group in progress.
                    If k = 0 Then
                        'first ticket being processed
                        iGroupTicketCount = 1
                        sCurrentTkt = oCurrentTkt.TicketType
                        If CurrentLanguage = "2" Then
                            sTicketInfo = oCurrentTkt.AltDescription
                        Else
                            sTicketInfo = oCurrentTkt.Description
                        End If
                        ' lTicketPriceInCents holds the group's unit price in cents, so iGroupTicketCount *
                        ' lTicketPriceInCents is the line total. Example: 3 × 1250 gives 3750.
                        lTicketPriceInCents = oCurrentTkt.TicketPriceinCents

                        ' A fresh list at the start of the first group keeps this group's seat
                        ' text limited to its own tickets.
                        oOrderItems = New List(Of OrderedSeat)

                        If oCurrentSession.AllocatedSeating Then
                            Dim sSeatData As String = ""
                            Dim sSeatRowCode As String = ""
                            Dim sSeatNumber As String = ""
                            ' Seat data is split at its first hyphen, so "F-12" gives row F and
                            ' seat 12. A value with no hyphen adds no seat, and that ticket then
                            ' contributes nothing to the seat text.
                            sSeatData = oCurrentTkt.SeatDataWithSplit
                            If sSeatData.Contains("-") Then
                                sSeatRowCode = sSeatData.Substring(0, sSeatData.IndexOf("-"))
                                sSeatNumber = sSeatData.Substring(sSeatData.IndexOf("-") + 1)
                                oOrderItems.Add(New OrderedSeat(sSeatRowCode, sSeatNumber))
                            End If

                        Else
                            ' Unallocated sessions add one placeholder seat per ticket. With an
                            ' empty seat ID, it renders as the word unallocated followed by a
                            ' space.
                            oOrderItems.Add(New OrderedSeat("unallocated", ""))
                        End If

                        ' The first ticket's barcode starts the voucher list. Later tickets append
                        ' theirs after a comma only when they have one.
                        sVoucherList = oCurrentTkt.CurrentBarcode
                    Else
                        If oCurrentTkt.CurrentBarcode <> "" Then
                            sVoucherList = sVoucherList & ", " & oCurrentTkt.CurrentBarcode
                        End If

                        ' Same type as the current group: count the ticket and add its seat. The
                        ' group keeps the first ticket's unit price, so the line total is count
                        ' times that price.
                        If oCurrentTkt.TicketType = sCurrentTkt Then
                            iGroupTicketCount += 1
                            If oCurrentSession.AllocatedSeating Then
                                Dim sSeatData As String = ""
                                Dim sSeatRowCode As String = ""
                                Dim sSeatNumber As String = ""
                                sSeatData = oCurrentTkt.SeatDataWithSplit
                                If sSeatData.Contains("-") Then
                                    sSeatRowCode = sSeatData.Substring(0, sSeatData.IndexOf("-"))
                                    sSeatNumber = sSeatData.Substring(sSeatData.IndexOf("-") + 1)
                                    oOrderItems.Add(New OrderedSeat(sSeatRowCode, sSeatNumber))
                                End If
                            Else
                                oOrderItems.Add(New OrderedSeat("unallocated", ""))

                            End If

                        Else
                            ' The type changed, so the finished group is flushed. Its seats are
                            ' sorted with visUtilities.CompareSeats and joined as row, separator,
                            ' seat and a space; for example, separator "/" with seats F-11 and
                            ' F-12 gives "F/11 F/12 ". If sorting throws, the group is written
                            ' without seats.
                            Try
                                sSeatList = ""
                                Dim sortedItems() As OrderedSeat = oOrderItems.ToArray()

                                visUtilities.DoSort(sortedItems, AddressOf visUtilities.CompareSeats)
                                For i = 0 To UBound(sortedItems)
                                    sSeatList &= sortedItems(i).RowID & IIf(sortedItems(i).SeatID <> "", rowSeatSeparator & sortedItems(i).SeatID & " ", " ")
                                Next
                            Catch  'sort all the seats
                                sSeatList = ""
                            End Try
                            ' The localized seat label is put in front and the result trimmed, so
                            ' a group with no seats carries only the label text.
                            sSeatList = visUtilities.ReadText("visPayment", CurrentLanguage, "lblTicketSeatsList", "") & " " & sSeatList
                            sSeatList = sSeatList.Trim()

                            ' Flush example: two adult tickets at 1250 cents append "2|Adult|",
                            ' then FormatCcy(2500), then "|", then the label and seats. A leading
                            ' "|" is added when earlier groups already exist.
                            If sTicketList = "" Then
                                sTicketList = iGroupTicketCount & "|" & sTicketInfo & "|" _
                                    & visUtilities.FormatCcy(iGroupTicketCount * lTicketPriceInCents) & "|" & sSeatList
                            Else
                                sTicketList = sTicketList & "|" & iGroupTicketCount & "|" & sTicketInfo & "|" _
                                    & visUtilities.FormatCcy(iGroupTicketCount * lTicketPriceInCents) & "|" & sSeatList
                            End If
                            ' The ticket that broke the group starts the next one: its seat, type,
                            ' description and unit price are recorded and the count restarts at 1.
                            oOrderItems = New List(Of OrderedSeat)
                            If oCurrentSession.AllocatedSeating Then
                                Dim sSeatData As String = ""
                                Dim sSeatRowCode As String = ""
                                Dim sSeatNumber As String = ""
                                sSeatData = oCurrentTkt.SeatDataWithSplit
                                If sSeatData.Contains("-") Then
                                    sSeatRowCode = sSeatData.Substring(0, sSeatData.IndexOf("-"))
                                    sSeatNumber = sSeatData.Substring(sSeatData.IndexOf("-") + 1)
                                    oOrderItems.Add(New OrderedSeat(sSeatRowCode, sSeatNumber))
                                End If
                            Else
                                oOrderItems.Add(New OrderedSeat("unallocated", ""))
                            End If
                            sCurrentTkt = oCurrentTkt.TicketType
                            If CurrentLanguage = 2 Then
                                sTicketInfo = oCurrentTkt.AltDescription
                            Else
                                sTicketInfo = oCurrentTkt.Description
                            End If
                            lTicketPriceInCents = oCurrentTkt.TicketPriceinCents
                            iGroupTicketCount = 1

                        End If

                    End If
                    k += 1

                Next
                ' After the loop, the last group's seats are sorted and formatted the same way.
                ' The group itself is not yet in sTicketList; it is appended below together with
                ' the booking fee.
                Try
                    sSeatList = ""
                    Dim sortedItems() As OrderedSeat = oOrderItems.ToArray()

                    visUtilities.DoSort(sortedItems, AddressOf visUtilities.CompareSeats)
                    For i = 0 To UBound(sortedItems)
                        sSeatList = sSeatList & sortedItems(i).RowID & IIf(sortedItems(i).SeatID <> "", rowSeatSeparator & sortedItems(i).SeatID & " ", " ")
                    Next
                Catch  'sort all the seats
                    sSeatList = ""
                End Try
            End If

            'get the booking fee (only add if non-zero)
            Dim sBookingFee As String = visUtilities.ReadText("visPayment", CurrentLanguage, "lblBookingFee", "")
            ' The booking fee comes from the order in cents; a zero fee adds no fee group.
            lBookingFee = CInt(Order.BFeeValueinCents)

            'output values to the string builder
            Dim sbTicketOut As New Text.StringBuilder
            ' Runs only when the session had at least one ticket. Both branches append the final
            ' group followed by "|", which leaves an empty fifth field. PrepareSMSTicketValues
            ' stops reading once index plus four passes the upper bound, so without that trailing
            ' field it would skip the last group's seats.
            If iGroupTicketCount > 0 Then
                If sTicketList = "" Then
                    'StringBuilder (= ticketList is empty)
                    sbTicketOut.Append(CStr(iGroupTicketCount))
                    sbTicketOut.Append("|")
                    sbTicketOut.Append(sTicketInfo)
                    sbTicketOut.Append("|")
                    sbTicketOut.Append(visUtilities.FormatCcy(iGroupTicketCount * lTicketPriceInCents))
                    sbTicketOut.Append("|")
                    sbTicketOut.Append((visUtilities.ReadText("visPayment", CurrentLanguage, "lblTicketSeatsList", "") & " " & sSeatList).Trim & "|")

                    If lBookingFee > 0 Then
                        ' The fee becomes its own four-field group with empty quantity and seat
                        ' fields. The result reads "...|seat text||fee label|fee amount||", which
                        ' splits into the ticket group followed by "", label, amount, "". Readers
                        ' then show the fee without the "n x" prefix.
                        sbTicketOut.Append("|" & sBookingFee & "|" & visUtilities.FormatCcy(lBookingFee) & "||")
                    End If
                Else
                    'include session info
                    sbTicketOut.Append(sTicketList & "|" & iGroupTicketCount)
                    sbTicketOut.Append("|")
                    sbTicketOut.Append(sTicketInfo)
                    sbTicketOut.Append("|")
                    sbTicketOut.Append(visUtilities.FormatCcy(iGroupTicketCount * lTicketPriceInCents))
                    sbTicketOut.Append("|")
                    sbTicketOut.Append((visUtilities.ReadText("visPayment", CurrentLanguage, "lblTicketSeatsList", "") & " " & sSeatList).Trim & "|")

                    If lBookingFee > 0 Then
                        sbTicketOut.Append("|" & sBookingFee & "|" & visUtilities.FormatCcy(lBookingFee) & "||")
                    End If
                End If
                ' sTicketList is overwritten only when a ticket existed; a session without tickets
                ' leaves it empty.
                sTicketList = sbTicketOut.ToString()
            End If

            'Clear string builder for concession data
            sbTicketOut.Length = 0

            'calculate concession data
            For Each oCurrentConc As Concession In Order.Concessions

                ' Concessions come from the whole order, not just the first session. Each forms a
                ' three-field group of quantity, description and line total, with no trailing
                ' field; for example, 2 popcorn at 450 cents give "2|Popcorn|" plus
                ' FormatCcy(900).
                If sbTicketOut.Length > 0 Then
                    sbTicketOut.Append("|")
                End If

                If CurrentLanguage = "2" Then
                    sbTicketOut.Append(oCurrentConc.OrderI_intQty & "|" & oCurrentConc.Item_strItemDescriptionAlt _
                                       & "|" & visUtilities.FormatCcy(oCurrentConc.OrderI_intQty * oCurrentConc.OrderI_intPriceInCents))
                Else
                    sbTicketOut.Append(oCurrentConc.OrderI_intQty & "|" & oCurrentConc.Item_strItemDescription _
                                       & "|" & visUtilities.FormatCcy(oCurrentConc.OrderI_intQty * oCurrentConc.OrderI_intPriceInCents))
                End If

            Next
            sConcessionInfo = sbTicketOut.ToString

            sBookingNo = CStr(Order.VistaBookingNumber)

            TransNo = CStr(Order.VistaTransNumber)

            sVistaOrderID = Order.VistaBookingId

            ' SMS values are prepared only when a barcode provider assembly is configured, the
            ' same setting SendSMSTicket loads. Otherwise the SMS keys hold empty text and today's
            ' date. The multi-session flag is passed on to choose the SMS body template.
            If visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("BarcodeProviderDLL"), "") <> "" Then
                ' The phone number is passed ByRef and comes back reformatted for SMS, together
                ' with the padded barcode, names, session time and body text.
                sSMS_PhoneNumber = PhoneNumber
                PrepareSMSTicketValues(sCinemaID, sBookingNo, CurrentLanguage, sCurrentSessionID, iCount, iAllTickets, sTicketList, sSMS_PhoneNumber, sSMS_TicketNo, sSMS_MovieName _
                                    , sSMS_CinemaName, dtSessionDate, sSMS_BodyText, Order.Sessions.Count > 1)
            End If

            'Put values in the hash table ready to be used to populate the public output functions.
            hshOrderValues.Add("CINEMA_ID", visUtilities.Nz(sCinemaID, ""))
            hshOrderValues.Add("SESSION_ID", visUtilities.Nz(sCurrentSessionID, ""))
            hshOrderValues.Add("CINEMA_NAME", visUtilities.Nz(sCinemaName, ""))
            hshOrderValues.Add("CINEMAOP_NAME", visUtilities.Nz(sCinemaOpName, ""))
            ' Unlike its neighbours this entry is an Integer in cents, and SMS_DATE_TIME below is
            ' a Date, so readers must cast each key to its own type.
            hshOrderValues.Add("ORDER_VALUE_CENTS", visUtilities.Nz(lOrderTotal, 0))
            hshOrderValues.Add("ORDER_TOTAL", visUtilities.Nz(sOrderTotal, ""))
            hshOrderValues.Add("MOVIE_NAME", visUtilities.Nz(sMovieName, ""))
            hshOrderValues.Add("MOVIE_RATING", visUtilities.Nz(sMovieClassification, ""))
            hshOrderValues.Add("SESSION_DATE", visUtilities.Nz(sCurrentDate, ""))
            hshOrderValues.Add("SESSION_TIME", visUtilities.Nz(sCurrentTime, ""))
            hshOrderValues.Add("TICKET_INFO", visUtilities.Nz(sTicketList, ""))
            hshOrderValues.Add("TKT_VOUCHERS_USED", visUtilities.Nz(sVoucherList, ""))
            hshOrderValues.Add("BOOKING_NUMBER", visUtilities.Nz(sBookingNo, ""))
            hshOrderValues.Add("BOOKING_ID", visUtilities.Nz(sVistaOrderID, ""))
            hshOrderValues.Add("TRANS_NUMBER", visUtilities.Nz(TransNo, ""))
            hshOrderValues.Add("SMS_PHONE_NUMBER", visUtilities.Nz(sSMS_PhoneNumber, ""))
            hshOrderValues.Add("SMS_BARCODE", visUtilities.Nz(sSMS_TicketNo, ""))
            hshOrderValues.Add("SMS_MOVIE_NAME", visUtilities.Nz(sSMS_MovieName, ""))
            hshOrderValues.Add("SMS_CINEMA_NAME", visUtilities.Nz(sSMS_CinemaName, ""))
            hshOrderValues.Add("SMS_DATE_TIME", visUtilities.Nz(dtSessionDate, Today()))
            hshOrderValues.Add("SMS_BODY_TEXT", visUtilities.Nz(sSMS_BodyText, ""))
            hshOrderValues.Add("CONCESSION_INFO", visUtilities.Nz(sConcessionInfo, ""))

            Return hshOrderValues

        Catch ex As Exception
            ' Failures are logged through DataServices.ClientErrorMgr and Nothing is returned.
            ' Entries are added only after all the work succeeds, so callers get either every key
            ' or no table at all.
            DataServices.ClientErrorMgr(-1, ex.Message.ToString(), "visPaymentFinishCommon - GetPaymentFinishOrderDetails", ConfigurationManager.AppSettings("WebClientAppID"))
            Return Nothing
        Finally
            ' Disposal runs on both the success and failure paths.
            If client IsNot Nothing Then
                client.Dispose()
                client = Nothing
            End If
        End Try
    End Function

    '-----------------------------------------------------------------------
    'NAME:		GetPaymentFinishPayDetails
    'PURPOSE:	Gets a dataset containing stored payment data from the Order object and adds it to a hash table
    'INPUTS:	order from the web client
    'RETURNS:	hash table containing the order details
    '-----------------------------------------------------------------------
    Public Shared Function GetPaymentFinishPayDetails(Order As Order) As Hashtable

        'payment panel
        Dim tmpWebPayDataSet As System.Data.DataSet = Nothing
        Dim sCardType As String = ""
        Dim sBankService As String = ""
        Dim sCardNumber As String = ""
        Dim sExpMonth As String = "" 'standard credit card - expiry date of card - defaults to this month
        Dim sExpYear As String = "" 'standard credit card - expiry date of card - defaults to this year
        Dim sValidMonth As String = "" 'Maestro credit card - issue date
        Dim sValidYear As String = "" 'Maestro credit card - issue date
        Dim sIssueNum As String = "" 'Maestro credit card - issue number
        Dim sWSCode As String = ""
        Dim sEmailAddr As String = ""
        Dim sPhoneNumber As String = ""
        Dim sCustomerName As String = ""

        Dim sSendSMS As String = ""
        Dim sMobileMake As String = ""
        Dim sMobileModel As String = ""
        Dim sZipCode As String = ""

        Dim sLoyaltyNumber As String = ""

        Dim sCustomerLang As String = ""

        Dim sCinemaID As String = ""
        Dim hshPayValues As Hashtable = New Hashtable

        ' The initial values are assigned again here. Expiry month and year default to the current
        ' month and two-digit year, which is what the table holds when no payment row is found.
        sCardType = ""
        sBankService = ""
        sCardNumber = ""
        sExpMonth = Format(Today(), "MM")
        sExpYear = Format(Today(), "yy")
        sValidMonth = ""
        sValidYear = ""
        sIssueNum = ""
        sWSCode = ""
        sEmailAddr = ""
        sPhoneNumber = ""
        sCustomerName = ""
        sSendSMS = ""
        sMobileMake = ""
        sMobileModel = ""
        sZipCode = ""

        sLoyaltyNumber = ""

        sCustomerLang = "1" 'customer language setting 1=English 2=Welsh

        'get the card type details from databse
        Try
            Dim errMsg As String = ""
            ' Stored payment data is looked up by the order's user ID. The error message output is
            ' not examined; a lookup that returns Nothing or no rows leaves the defaults in place.
            tmpWebPayDataSet = Order.GetWebPaymentData(Order.UserId, errMsg)

            If Not tmpWebPayDataSet Is Nothing AndAlso tmpWebPayDataSet.Tables.Count > 0 Then
                If tmpWebPayDataSet.Tables(0).Rows.Count > 0 Then
                    ' Only the first row of the first table is read. A null column falls back as
                    ' follows: card number to the literal EXTERNALPAYMENT, expiry to the current
                    ' month and four-digit year, and every other column to empty text.
                    sCardType = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardType"), "")
                    sBankService = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strBankService"), "")
                    sWSCode = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strWSCode"), "")
                    sCardNumber = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardNumber"), "EXTERNALPAYMENT")
                    sExpMonth = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardExpiryMonth"), Format(Today(), "MM"))
                    sExpYear = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardExpiryYear"), Format(Today(), "yyyy"))
                    sValidMonth = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardValidMonth"), "")
                    sValidYear = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardValidYear"), "")
                    sIssueNum = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCardIssueNum"), "")
                    sEmailAddr = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strEmail"), "")
                    sPhoneNumber = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strPhone"), "")
                    sCustomerName = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strCustName"), "")
                    sSendSMS = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strSMSChecked"), "")
                    sMobileMake = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strMobileMake"), "")
                    sMobileModel = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strMobileModel"), "")
                    sZipCode = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strZipCode"), "")
                    sLoyaltyNumber = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strLoyaltyCardNumber"), "")
                    sCustomerLang = visUtilities.Nz(tmpWebPayDataSet.Tables(0).Rows(0).Item("OrderWP_strLanguage"), "")
                End If
            End If

            'Put values in the hash table.
            hshPayValues.Add("CARD_TYPE", visUtilities.Nz(sCardType, ""))
            hshPayValues.Add("BANK_SERVICE", visUtilities.Nz(sBankService, ""))
            hshPayValues.Add("WORKSTATION_CODE", visUtilities.Nz(sWSCode, ""))
            hshPayValues.Add("CARD_NUMBER", visUtilities.Nz(sCardNumber, "EXTERNALPAYMENT"))
            hshPayValues.Add("CARD_EXPIRY_MONTH", visUtilities.Nz(sExpMonth, Format(Today(), "MM")))
            hshPayValues.Add("CARD_EXPIRY_YEAR", visUtilities.Nz(sExpYear, Format(Today(), "yyyy")))
            hshPayValues.Add("CARD_VALID_MONTH", visUtilities.Nz(sValidMonth, ""))
            hshPayValues.Add("CARD_VALID_YEAR", visUtilities.Nz(sValidYear, ""))
            hshPayValues.Add("CARD_ISSUE_NUM", visUtilities.Nz(sIssueNum, ""))
            hshPayValues.Add("CUST_EMAIL", visUtilities.Nz(sEmailAddr, ""))
            hshPayValues.Add("CUST_PHONE", visUtilities.Nz(sPhoneNumber, ""))
            hshPayValues.Add("CUST_NAME", visUtilities.Nz(sCustomerName, ""))
            hshPayValues.Add("CUST_SEND_SMS", visUtilities.Nz(sSendSMS, ""))
            hshPayValues.Add("CUST_MOBILE_MAKE", visUtilities.Nz(sMobileMake, ""))
            hshPayValues.Add("CUST_MOBILE_MODEL", visUtilities.Nz(sMobileModel, ""))
            hshPayValues.Add("CUST_ZIPCODE", visUtilities.Nz(sZipCode, ""))
            hshPayValues.Add("CUST_LOYALTY_NUM", visUtilities.Nz(sLoyaltyNumber, ""))
            hshPayValues.Add("CUST_LANGUAGE", visUtilities.Nz(sCustomerLang, "1"))

            Return hshPayValues

        Catch ex As Exception
            ' On error the failure is logged and Nothing returned; the Finally still disposes the
            ' dataset.
            DataServices.ClientErrorMgr(-1, ex.Message.ToString(), "visPaymentFinishCommon - GetPaymentFinishPayDetails", ConfigurationManager.AppSettings("WebClientAppID"))
            Return Nothing
        Finally
            If tmpWebPayDataSet IsNot Nothing Then
                tmpWebPayDataSet.Dispose()
                tmpWebPayDataSet = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    '''  Gets the global payment settings for the cinema.
    ''' </summary>
    ''' <param name="CinemaID"></param>
    ''' <returns>An Hashtable containing payment setting options.</returns>
    Public Shared Function GetPaymentFinishConfigSettings(CinemaID As String) As Hashtable


        ' Returns eight entries under fixed keys; the cinema ID is the only per-order input.
        Dim hshConfigSettings As New Hashtable

        ' The repository and services are resolved from the dependency-injection kernel on every
        ' call.
        Dim cinemaRepo As IReadOnlyRepository(Of Vista.Connect.Cinema) = DependencyModule.Kernel.Get(Of IReadOnlyRepository(Of Vista.Connect.Cinema))()
        Dim service As ICinemaService = DependencyModule.Kernel.Get(Of ICinemaService)()
        Dim configService As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()

        ''payment panel settings
        'get the default Cinema Op workstation name
        Dim ticketingConfigService As InternetTicketing.Domain.Services.InternetTicketingConfigurationService = DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Services.InternetTicketingConfigurationService)()

        Dim paymentConfig As ICinemaPaymentSettings = DependencyModule.Kernel.Get(Of ICinemaPaymentSettings)()

        Dim displayPrintAtHome As Boolean
        Dim printAtHomeCfg As IPrintAtHomeSettings = DependencyModule.Kernel.Get(Of IPrintAtHomeSettings)()

        ' Example: an empty workstation name becomes WEBSERVER. With the append-cinema setting on
        ' and cinema ID 001, the client code becomes "WEBSERVER 001".
        Dim sWorkStationName As String = ticketingConfigService.WorkstationName
        If sWorkStationName = "" Then
            sWorkStationName = "WEBSERVER"
        End If

        Dim appendCinemaID As String = paymentConfig.AppendCinemaIdForPayments
        If appendCinemaID Then
            sWorkStationName = sWorkStationName + " " + CinemaID
        End If

        Dim sEmailSenderAddress As String
        Dim sEmailSenderName As String
        Dim sEmailCopyAddress As String
        Dim sPrintTemplateName As String
        ' Sender address, sender name, copy address and template name are filled ByRef from the
        ' cinema's print-at-home details. The template name is then overwritten below.
        visUtilities.GetPrintAtHomeDetails(CinemaID, sEmailSenderAddress, sEmailSenderName, sEmailCopyAddress, sPrintTemplateName)

        Dim cinema = cinemaRepo.GetById(CinemaID)

        ' The cinema service decides print-at-home availability for the cinema loaded by ID. When
        ' it is allowed, the template name comes from the print-at-home settings instead of the
        ' cinema details; when it is not, the name is cleared.
        displayPrintAtHome = service.IsCinemaPrintAtHomeAllowed(cinema)

        If displayPrintAtHome = True Then
            sPrintTemplateName = printAtHomeCfg.PrintTemplateName
        Else
            sPrintTemplateName = ""
        End If

        ' The SMS-during-payment value is the raw app setting, passed through as-is with "N" when
        ' it is absent. The confirmation email flag is turned into "Y" or "N".
        Dim sSendSMSTicketDuringPay As String = visUtilities.Nz(ConfigurationManager.AppSettings("SendSMSDuringPayment"), "N")
        Dim sendBookingConfirmationEmails = configService.SendBookingConfirmationEmails()
        Dim sSendConfirmationEmail As String

        If sendBookingConfirmationEmails = True Then
            sSendConfirmationEmail = "Y"
        Else
            sSendConfirmationEmail = "N"
        End If

        'Put values in the hash table.
        hshConfigSettings.Add("CLIENT_CODE", sWorkStationName)
        ' ENABLE_P@H holds "Y" or "N", the form SendConfirmationComponentEmail tests for with an
        ' exact comparison.
        hshConfigSettings.Add("ENABLE_P@H", If(displayPrintAtHome, "Y", "N"))
        hshConfigSettings.Add("P@H_TEMPLATE", sPrintTemplateName)
        hshConfigSettings.Add("EMAIL_SENDER_ADDR", sEmailSenderAddress)
        hshConfigSettings.Add("EMAIL_SENDER_NAME", sEmailSenderName)
        hshConfigSettings.Add("EMAIL_COPY_ADDR", sEmailCopyAddress)
        hshConfigSettings.Add("SEND_SMS_TICKET", sSendSMSTicketDuringPay)
        hshConfigSettings.Add("SEND_CONF_EMAIL", sSendConfirmationEmail)

        Return hshConfigSettings
    End Function

    '-----------------------------------------------------------------------
    'NAME:		PrepareSMSTicketValues
    'PURPOSE:	Gets the cinema and session details to send in the SMS ticket and error email
    '-----------------------------------------------------------------------
    Public Shared Sub PrepareSMSTicketValues(CinemaID As String, BookingNo As String, Language As String, SessionID As String, TicketsPurchased As Integer _
                                              , TicketsInclPackages As Integer, TicketSet As String, ByRef PhoneNumber As String, ByRef BookingNumBarcode As String _
                                              , ByRef MovieName As String, ByRef CinemaName As String, ByRef SessionDateTime As Date, ByRef SMSBodyText As String)

        'call the new overload by passing false for MultiSession 
        PrepareSMSTicketValues(CinemaID, BookingNo, Language, SessionID, TicketsPurchased, TicketsInclPackages, TicketSet, PhoneNumber, BookingNumBarcode, _
                                      MovieName, CinemaName, SessionDateTime, SMSBodyText, False)
    End Sub

    ''' <summary>
    ''' Fills the SMS outputs: phone formatted for SMS, booking number fitted to seven characters
    ''' for the barcode, primary-language movie and cinema names, session time, and body text built
    ''' from a template with its placeholders replaced. TicketSet must be the four-field pipe list
    ''' built by GetPaymentFinishOrderDetails. Missing session data clears the names and body, but
    ''' the phone and barcode are still produced.
    ''' </summary>
    Public Shared Sub PrepareSMSTicketValues(CinemaID As String, BookingNo As String, Language As String, SessionID As String, TicketsPurchased As Integer _
                                          , TicketsInclPackages As Integer, TicketSet As String, ByRef PhoneNumber As String, ByRef BookingNumBarcode As String _
                                          , ByRef MovieName As String, ByRef CinemaName As String, ByRef SessionDateTime As Date, ByRef SMSBodyText As String, MultiSession As Boolean)

        Dim arrTicketDetails As String()
        Dim iCount, i, iCounter As Integer
        Dim dsSessionData As DataSet
        Dim hshDynamicData As Hashtable
        Dim sWhereFrom As String

        Dim client As DataServices = visUtilities.GetDataServices()
        Dim objCurrentRow As DataRow
        Dim sConstructedString As String
        Dim sCurrentValue As String
        Dim sTicketSetList As String = ""

        sCurrentValue = String.Empty
        hshDynamicData = New Hashtable

        'get movie name and cinema name using cinema ID and session ID
        Try
            ' The session lookup by cinema and session ID supplies the movie, cinema and screen
            ' names and the session time. A Nothing or empty result takes the Else branch below.
            dsSessionData = client.GetSMSSessionData(CinemaID, SessionID, sWhereFrom)
            If (dsSessionData Is Nothing = False) AndAlso (dsSessionData.Tables.Count > 0) AndAlso (dsSessionData.Tables(0).Rows.Count > 0) Then

                'get the seat details of the tickets purchased from arrTicketDetails
                Try
                    ' Seat text is read from every fourth field. Trace for "2|Adult|price|label
                    ' F/11 F/12|": the upper bound is 4; at index 0 the check 0 + 4 > 4 fails, so
                    ' index 3 is read; the For step then moves to 4, where 8 > 4 ends the loop.
                    ' Commas in seat text become spaces.
                    arrTicketDetails = Split(TicketSet, "|", , CompareMethod.Binary)
                    iCount = arrTicketDetails.GetUpperBound(0)

                    sTicketSetList = "["
                    For iCounter = 0 To iCount
                        If (iCounter + 4) > iCount Then Exit For
                        iCounter += 3
                        sCurrentValue = Replace(arrTicketDetails(iCounter), ",", " ")
                        ' A seat field that is exactly "unallocated" turns the set into "[-" and
                        ' stops reading; the closing bracket below makes it "[-]".
                        If sCurrentValue = "unallocated" Then
                            sTicketSetList = "[-"
                            Exit For
                        End If
                        sTicketSetList += sCurrentValue + " "
                    Next
                    ' Closes the set. A trailing space such as "[label F/11 F/12 ]" is trimmed by
                    ' the replacements below to "[label F/11 F/12]". A fee group's empty seat
                    ' field adds one extra space, which the double-space replacement absorbs.
                    sTicketSetList += "]"
                Catch ex As Exception
                    ' Any error while reading the fields gives "[ ]", which the replacements below
                    ' turn into "[]".
                    sTicketSetList = "[ ]"
                End Try
                'Remove any duplicate spaces
                sTicketSetList = Replace(sTicketSetList, "  ", " ")
                'Remove any spaces at the end
                sTicketSetList = Replace(sTicketSetList, " ]", "]")

                'change to lookup by field name
                'fetch current row into object..
                Try
                    ' MovieName and CinemaName returned to the caller always come from the
                    ' primary-language columns, while the placeholders below switch to alternate
                    ' columns for language "2". A null session time makes CDate throw; the catch
                    ' then clears the names and body text.
                    objCurrentRow = dsSessionData.Tables(0).Rows(0)
                    MovieName = CStr(visUtilities.Nz(objCurrentRow.Item("Movie_strName"), ""))
                    CinemaName = CStr(visUtilities.Nz(objCurrentRow.Item("Cinema_strName"), ""))
                    SessionDateTime = CDate(objCurrentRow.Item("Session_dtmDate_Time"))

                    'save values to hash table which are used to format the SMS body text 
                    hshDynamicData.Add("<BOOKINGNUMBER>", BookingNo)
                    ' Each placeholder is added once, because Hashtable.Add throws on a duplicate
                    ' key. visUtilities.EmailInsertDynamicInfo later substitutes the values into
                    ' the template by these exact keys.
                    hshDynamicData.Add("<NUM_TICKETS>", TicketsPurchased)
                    'TicketsInclPackages currently only included in webClient 2.8 release, must be backward compatible with webClient 2.7 release.  
                    '(Currently webClient 2.7 release is the first one with SMS Barcode functionality).
                    hshDynamicData.Add("<NUM_TICKETS_FULL>", TicketsInclPackages)

                    If Language = "2" Then
                        hshDynamicData.Add("<MOVIE_NAME>", visUtilities.Nz(objCurrentRow.Item("Movie_strName_2"), ""))
                        hshDynamicData.Add("<MOVIE_NAME_SHORT>", visUtilities.Nz(objCurrentRow.Item("Movie_strShortName_2"), ""))
                        hshDynamicData.Add("<CIN_NAME>", visUtilities.Nz(objCurrentRow.Item("Cinema_strName_2"), ""))
                        hshDynamicData.Add("<CIN_NAME_SHORT>", visUtilities.Nz(objCurrentRow.Item("Cinema_strNameShort_2"), ""))
                    Else
                        hshDynamicData.Add("<MOVIE_NAME>", visUtilities.Nz(objCurrentRow.Item("Movie_strName"), ""))
                        hshDynamicData.Add("<MOVIE_NAME_SHORT>", visUtilities.Nz(objCurrentRow.Item("Movie_strShortName"), ""))
                        hshDynamicData.Add("<CIN_NAME>", visUtilities.Nz(objCurrentRow.Item("Cinema_strName"), ""))
                        hshDynamicData.Add("<CIN_NAME_SHORT>", visUtilities.Nz(objCurrentRow.Item("Cinema_strNameShort"), ""))
                    End If
                    hshDynamicData.Add("<SCREEN_NAME>", visUtilities.Nz(objCurrentRow.Item("Screen_strName"), ""))

                    hshDynamicData.Add("<TICKET_SET>", sTicketSetList)

                    ' For a session at 19:30, TIME_AMPM gives 7:30 PM under an English culture and
                    ' TIME_24HR gives 19:30. DAY is the day of the month as a number, and the day
                    ' and month names come from visUtilities in the requested language.
                    hshDynamicData.Add("<DAY>", DatePart(DateInterval.Day, SessionDateTime))
                    hshDynamicData.Add("<DAY_NAME>", visUtilities.GetDayName(SessionDateTime, Language))
                    hshDynamicData.Add("<MONTH_NAME>", visUtilities.GetMonthName(SessionDateTime, Language))
                    hshDynamicData.Add("<TIME_AMPM>", Format(SessionDateTime, "h:mm tt"))
                    hshDynamicData.Add("<TIME_24HR>", Format(SessionDateTime, "HH:mm"))

                    ' The body template is chosen by language and the multi-session flag, then the
                    ' placeholders above are substituted into it.
                    SMSBodyText = visUtilities.BuildSMSBody(Language, MultiSession)
                    SMSBodyText = visUtilities.EmailInsertDynamicInfo(SMSBodyText, hshDynamicData)
                Catch ex As Exception
                    MovieName = ""
                    CinemaName = ""
                    SMSBodyText = ""
                End Try

            Else 'unexpected error getting SMS data from database
                ' No session data: names and body are cleared, but execution continues, so the
                ' phone number and barcode are still produced.
                MovieName = ""
                CinemaName = ""
                SMSBodyText = ""
                sConstructedString = ""
                i = 0
            End If

            'If phone number has anything other than digit then SMS text cant be sent so remove any other
            'character other than digit.
            PhoneNumber = visUtilities.FormatPhoneForSMS(PhoneNumber, CinemaID)

            'Ensure Bookingnumber will always be 7 digits (either extend to the left or collapse to the
            'the right.
            BookingNumBarcode = BookingNo
            ' Examples: "12345" is padded on the left to "0012345". A longer number such as
            ' "123456789" keeps its rightmost seven characters, "3456789".
            If BookingNumBarcode.Length < 7 Then
                BookingNumBarcode = BookingNumBarcode.PadLeft(7, "0"c)
            ElseIf BookingNumBarcode > 7 Then
                BookingNumBarcode = BookingNumBarcode.Substring(BookingNumBarcode.Length - 7)
            End If
        Catch ex As Exception
            ' An unexpected error clears the text outputs and the barcode. PhoneNumber and
            ' SessionDateTime keep whatever they held when the error occurred.
            MovieName = ""
            CinemaName = ""
            SMSBodyText = ""
            BookingNumBarcode = ""
        Finally
            If client IsNot Nothing Then
                client.Dispose()
                client = Nothing
            End If
        End Try

    End Sub

    '-----------------------------------------------------------------------
    'NAME:		GetEmailValues
    'PURPOSE:	Gets the cinema and session details to send in the error email
    '-----------------------------------------------------------------------
    Public Shared Sub GetEmailValues(CinemaID As String, SessionID As String, ByRef MovieName As String, ByRef CinemaName As String _
                    , ByRef SessionDateTime As Date)

        Dim dsSessionData As DataSet
        Dim objCurrentRow As DataRow
        Dim client As DataServices = visUtilities.GetDataServices()


        Dim sWhereFrom As String
        Dim iCount As Integer
        Dim sConstructedString As String
        Dim sCurrentValue As String

        sCurrentValue = String.Empty

        'get movie name and cinema name using cinema ID and session ID
        Try
            ' Same lookup as PrepareSMSTicketValues, reading only the primary-language names and
            ' session time from the first row. A dataset with no tables or rows throws on the
            ' index and reaches the catch, which, like the Nothing branch, clears both names and
            ' sets the time to Now.
            dsSessionData = client.GetSMSSessionData(CinemaID, SessionID, sWhereFrom)
            If dsSessionData IsNot Nothing Then


                'change to lookup by field name
                'fetch current row into object..
                objCurrentRow = dsSessionData.Tables(0).Rows(0)
                MovieName = CStr(visUtilities.Nz(objCurrentRow.Item("Movie_strName"), ""))
                CinemaName = CStr(visUtilities.Nz(objCurrentRow.Item("Cinema_strName"), ""))
                SessionDateTime = CDate(objCurrentRow.Item("Session_dtmDate_Time"))

            Else 'unexpected error getting SMS data from database
                MovieName = ""
                SessionDateTime = Now
                CinemaName = ""
                sConstructedString = ""
                iCount = 0

            End If

        Catch ex As Exception
            MovieName = ""
            SessionDateTime = Now
            CinemaName = ""
        Finally
            If client IsNot Nothing Then
                client.Dispose()
                client = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Takes a parameter object. Symbology, network, customer names and session ID are sent empty,
    ''' and the string result becomes True only for "Success". Outcome is passed ByRef, so the
    ''' message set by the overload is copied back into smsTicketParams.Outcome.
    ''' </summary>
    Public Shared Function SendSMSTicket(smsTicketParams As SMSTicketParams) As Boolean
        Dim phoneNumber, barcodeBookingNum, bodyText, barcodeSymbology, mobileMake, mobileModel As String
        Dim mobileNetwork, custFirstName, custLastName, sessionID, sessionMovieName, sessionCinemaName As String
        Dim sessionDateTime As Date

        phoneNumber = smsTicketParams.PhoneNumber
        barcodeBookingNum = smsTicketParams.BarcodeBookingNum
        bodyText = smsTicketParams.BodyText
        barcodeSymbology = ""
        mobileMake = smsTicketParams.MobileMake
        mobileModel = smsTicketParams.MobileModel
        mobileNetwork = ""
        custFirstName = ""
        custLastName = ""
        sessionID = ""
        sessionMovieName = smsTicketParams.SessionMovieName
        sessionDateTime = smsTicketParams.SessionDateTime
        sessionCinemaName = smsTicketParams.SessionCinemaName

        Dim smsSuccess = SendSMSTicket(phoneNumber, barcodeBookingNum, bodyText, barcodeSymbology, mobileMake, mobileModel, mobileNetwork,
                           custFirstName, custLastName, sessionID, sessionMovieName, sessionDateTime, sessionCinemaName, smsTicketParams.Outcome)

        Return (smsSuccess = "Success")
    End Function

    '-----------------------------------------------------------------------
    'NAME:		SendSMSTicket
    'PURPOSE:	Sends an sms ticket to the customer
    '-----------------------------------------------------------------------
    Public Shared Function SendSMSTicket(PhoneNumber As String, BarcodeBookingNum As String, BodyText As String, BarcodeSymbology As String, MobileMake As String _
                                        , MobileModel As String, MobileNetwork As String, CustFirstName As String, CustLastName As String, SessionID As String _
                                        , SessionMovieName As String, SessionDateTime As Date, SessionCinemaName As String, ByRef Outcome As String) As String
        ' Parameters reach the provider as a Hashtable under fixed key names, so the provider
        ' assembly must read exactly these keys. The result is the text "Success" or "Fail", with
        ' details in Outcome.
        Dim hshSMSTicketParams As New Hashtable
        Dim objInterface As Object
        Dim sSMSASM As System.Reflection.Assembly
        Dim sBinDir As String
        Dim sSMSType As Type
        Dim sSMSBarcodeProvider As String

        'check to see if Bodytext has been sent
        If BodyText = "" Then
            ' An empty body stops here, before any provider assembly is loaded.
            Outcome = "Body text has not been sent. SMS not sent."
            Return "Fail"
        End If

        'Populate Hash table values and Load the related SMS interface assembly based on  
        'the mechanism defined in the DB.
        Try
            hshSMSTicketParams.Add("MobileNumber", PhoneNumber)
            hshSMSTicketParams.Add("BookingNumber", BarcodeBookingNum)
            hshSMSTicketParams.Add("SMSBodyText", BodyText)
            hshSMSTicketParams.Add("BarcodeSymbology", BarcodeSymbology)
            hshSMSTicketParams.Add("MobileMake", MobileMake)
            hshSMSTicketParams.Add("MobileModel", MobileModel)
            hshSMSTicketParams.Add("MobileNetwork", MobileNetwork)
            hshSMSTicketParams.Add("FirstName", CustFirstName)
            hshSMSTicketParams.Add("LastName", CustLastName)
            hshSMSTicketParams.Add("SessionID", SessionID)
            hshSMSTicketParams.Add("SessionMovieName", SessionMovieName)
            ' The session time is passed as text in yyyy/MM/dd HH:mm form, with a 24-hour clock.
            hshSMSTicketParams.Add("SessionDateTime", Format(SessionDateTime, "yyyy/MM/dd HH:mm"))
            hshSMSTicketParams.Add("SessionCinemaName", SessionCinemaName)

        Catch ex As Exception
            Outcome = "An error has occured assigning values to the SMS message."
            'log the error in the event log
            visUtilities.LogError(0, "Problem sending SMSTicket" & vbNewLine & "ErrorMessage: " & ex.Message.ToString & " - " & Outcome, "visPaymentFinishCommon:SendSMSTicket")
            Return "Fail"
        End Try

        'call the barcode provider component
        Try
            ' This is the same BarcodeProviderDLL setting that gates SMS preparation in
            ' GetPaymentFinishOrderDetails. An empty setting fails here with an explanatory
            ' Outcome and a logged error.
            sSMSBarcodeProvider = visUtilities.Nz(ConfigurationManager.AppSettings("BarcodeProviderDLL"), "")
            If sSMSBarcodeProvider = "" Then
                Outcome = "The name of the barcode provider to run is incorrect"
                'log the error in the event log
                visUtilities.LogError(0, "Problem sending SMSTicket" & vbNewLine & "ErrorMessage: " & Outcome, "visPaymentFinishCommon:SendSMSTicket")
                Return "Fail"
            Else
                ' A name without a dot gets ".dll" appended. The type created is the part before
                ' ".dll" plus ".Sender", so setting SmsProvider loads bin\SmsProvider.dll and
                ' creates SmsProvider.Sender. A name containing a dot but not ".dll" makes the
                ' Substring call throw, which is reported as a creation failure.
                If sSMSBarcodeProvider.IndexOf(".") < 0 Then
                    sSMSBarcodeProvider = sSMSBarcodeProvider & ".dll"
                End If

                ' The assembly is loaded from the bin folder under the application's base
                ' directory.
                sBinDir = System.AppDomain.CurrentDomain.BaseDirectory
                'load assembly and create an instance on the object
                sSMSASM = System.Reflection.Assembly.LoadFrom(sBinDir & "\bin\" & sSMSBarcodeProvider)
                sSMSType = sSMSASM.GetType(sSMSBarcodeProvider.Substring(0, sSMSBarcodeProvider.IndexOf(".dll")) & ".Sender")
                ' Execute is called late-bound on an Object. The provider type needs a public
                ' parameterless constructor and an Execute method that accepts the hashtable and a
                ' ByRef outcome string and returns a value usable as a condition.
                objInterface = Activator.CreateInstance(sSMSType)

                'run the code in the assembly object (Execute function) passing the hashtable and output string
                If objInterface.Execute(hshSMSTicketParams, Outcome) Then
                    Return "Success"
                Else
                    'log the error in the event log
                    visUtilities.LogError(0, "Problem sending SMSTicket" & vbNewLine & "ErrorMessage: " & Outcome, "visPaymentFinishCommon:SendSMSTicket")
                    Return "Fail"
                End If
            End If
        Catch ex As Exception
            Outcome = "Barcode provider could not be created."
            'log the error in the event log
            visUtilities.LogError(0, "Problem sending SMSTicket" & vbNewLine & "ErrorMessage: " & ex.Message.ToString & " - " & Outcome, "visPaymentFinishCommon:SendSMSTicket")
            Return "Fail"
        Finally
            objInterface = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Has no concession text. This overload and each one below forward with empty strings for the
    ''' parameters they lack. Every chain ends at the full overload with CinemaId empty, which skips
    ''' both the duplicate-send check and the email-sent history update.
    ''' </summary>
    Public Shared Function SendConfirmationEmail(CinemaName As String, MovieName As String, OrderTotal As String, TicketInfo As String _
                                           , SessionDate As String, SessionTime As String, BookingNumber As String, TransNumber As String _
                                           , FirstName As String, LastName As String, EmailToAddress As String, EmailFromAddress As String _
                                           , EmailDisplayName As String, EmailCopyAddress As String, EnablePrintAtHome As String, UserId As String, CurrentLanguage As String, BasePath As String, _
                                                 OutboxPath As String) As String
        Return SendConfirmationEmail(CinemaName, MovieName, OrderTotal, TicketInfo, SessionDate, SessionTime, BookingNumber,
                                                 TransNumber, FirstName, LastName, EmailToAddress, EmailFromAddress, EmailDisplayName,
                                                 EmailCopyAddress, EnablePrintAtHome, "", UserId, CurrentLanguage, BasePath, OutboxPath)
    End Function

    ''' <summary>
    ''' Adds concession text; booking ID, voucher list and pickup comments are forwarded empty.
    ''' </summary>
    Public Shared Function SendConfirmationEmail(CinemaName As String, MovieName As String, OrderTotal As String, TicketInfo As String _
                                          , SessionDate As String, SessionTime As String, BookingNumber As String, TransNumber As String _
                                          , FirstName As String, LastName As String, EmailToAddress As String, EmailFromAddress As String _
                                          , EmailDisplayName As String, EmailCopyAddress As String, EnablePrintAtHome As String, ConcessionInfo As String, UserId As String, CurrentLanguage As String, BasePath As String, _
                                                OutboxPath As String) As String
        Return SendConfirmationEmail(CinemaName, MovieName, OrderTotal, TicketInfo, SessionDate, SessionTime, BookingNumber,
                                     TransNumber, FirstName, LastName, EmailToAddress, EmailFromAddress, EmailDisplayName, EmailCopyAddress,
                                              EnablePrintAtHome, ConcessionInfo, "", "", UserId, CurrentLanguage, "", BasePath, OutboxPath)
    End Function

    ''' <summary>
    ''' Adds booking ID and voucher list; pickup comments are forwarded empty.
    ''' </summary>
    Public Shared Function SendConfirmationEmail(CinemaName As String, MovieName As String, OrderTotal As String, TicketInfo As String _
                                          , SessionDate As String, SessionTime As String, BookingNumber As String, TransNumber As String _
                                          , FirstName As String, LastName As String, EmailToAddress As String, EmailFromAddress As String _
                                          , EmailDisplayName As String, EmailCopyAddress As String, EnablePrintAtHome As String, ConcessionInfo As String _
                                          , BookingId As String, TicketVoucherList As String, UserId As String, CurrentLanguage As String, BasePath As String, OutboxPath As String) As String

        Return SendConfirmationEmail(CinemaName, MovieName, OrderTotal, TicketInfo, SessionDate, SessionTime, BookingNumber _
                                    , TransNumber, FirstName, LastName, EmailToAddress, EmailFromAddress, EmailDisplayName, EmailCopyAddress _
                                    , EnablePrintAtHome, ConcessionInfo, BookingId, TicketVoucherList, UserId, CurrentLanguage, "", BasePath, OutboxPath)

    End Function

    ''' <summary>
    ''' Adds pickup comments; CinemaId is forwarded empty.
    ''' </summary>
    Public Shared Function SendConfirmationEmail(CinemaName As String, MovieName As String, OrderTotal As String, TicketInfo As String _
                                          , SessionDate As String, SessionTime As String, BookingNumber As String, TransNumber As String _
                                          , FirstName As String, LastName As String, EmailToAddress As String, EmailFromAddress As String _
                                          , EmailDisplayName As String, EmailCopyAddress As String, EnablePrintAtHome As String,
                                              ConcessionInfo As String, BookingId As String, TicketVoucherList As String, UserId As String,
                                              CurrentLanguage As String, PickupComments As String, BasePath As String, OutboxPath As String) As String

        Return SendConfirmationEmail(CinemaName, MovieName, OrderTotal, TicketInfo, SessionDate, SessionTime, BookingNumber _
                                    , TransNumber, FirstName, LastName, EmailToAddress, EmailFromAddress, EmailDisplayName, EmailCopyAddress _
                                    , EnablePrintAtHome, ConcessionInfo, BookingId, TicketVoucherList, UserId, CurrentLanguage, PickupComments, "", BasePath, OutboxPath)

    End Function

    ''' <summary>
    ''' Builds HTML ticket and concession text from the pipe strings, fills the ORDER_CONFIRM
    ''' template, attaches any always-emailed passes and sends through PerformEmailSend. It returns
    ''' "Success", "Success - No attachment", "Fail", or a notice when the email was already sent.
    ''' EnablePrintAtHome must convert with CBool, for example "True" or "1". TransNumber must
    ''' convert with CInt when CinemaId is given. A value that does not convert is caught and
    ''' returns "Fail".
    ''' </summary>
    Public Shared Function SendConfirmationEmail(CinemaName As String, MovieName As String, OrderTotal As String, TicketInfo As String _
                                      , SessionDate As String, SessionTime As String, BookingNumber As String, TransNumber As String _
                                      , FirstName As String, LastName As String, EmailToAddress As String, EmailFromAddress As String _
                                      , EmailDisplayName As String, EmailCopyAddress As String, EnablePrintAtHome As String,
                                          ConcessionInfo As String, BookingId As String, TicketVoucherList As String, UserId As String,
                                          CurrentLanguage As String, PickupComments As String, CinemaId As String, BasePath As String, _
                                            OutboxPath As String) As String
        ' Declared outside the Try so the Finally can dispose the client on every path.
        Dim client As DataServices = Nothing
        Try

            Dim sbTicketDetails As New Text.StringBuilder
            Dim sbTicketItemList As New Text.StringBuilder
            Dim sbConcessionDetails As New Text.StringBuilder
            Dim hshDynamicData As Hashtable
            Dim sEmailBody As String = ""
            Dim TmpResult As String = ""
            Dim sStatus As String = ""
            Dim iResult As Integer
            Dim ticketInfoArray As String()
            Dim iPos As Integer
            Dim alreadySent As Boolean = False
            Dim concessionInfoArray As String()

            'Get client
            client = visUtilities.GetDataServices()

            'prevent a duplicate email from the same transaction (e.g. the User pressing the finish button on the confirmation page.)
            If (String.IsNullOrEmpty(CinemaId) = False) Then
                'get order history id
                alreadySent = client.GetOrderHistoryEmailSent(CinemaId, CInt(TransNumber))
                ' An earlier successful send for this cinema and transaction returns this notice
                ' instead of sending again. The check is skipped entirely when CinemaId is empty.
                If alreadySent Then
                    Return "Email confirmation already sent."
                End If
            End If

            'Form ticket info text
            ticketInfoArray = TicketInfo.Split("|"c)
            ' Trace for "2|Adult|price|label F/11 F/12||Booking fee|fee||" (upper bound 8). The
            ' first group gives "2 x Adult (price - label F/11 F/12)". iPos then reaches 4, still
            ' below 8, and the fee group with its empty quantity gives "Booking fee (fee)". iPos 8
            ' ends the loop.
            iPos = 0
            Try
                While iPos < ticketInfoArray.GetUpperBound(0)
                    ' Each group after the first adds a line break to the plain text and opens a
                    ' new table row with a spacer cell. Every group closes its own row at the end.
                    If iPos <> 0 Then
                        sbTicketDetails.Append("<br /> ")
                        sbTicketItemList.Append("<tr><td colspan=""2"">" & vbTab & "&nbsp </td>")
                    End If
                    If ticketInfoArray(iPos) <> "" Then
                        sbTicketDetails.Append(ticketInfoArray(iPos) & " x ")
                    End If
                    sbTicketItemList.Append("<td colspan=""1"">" & ticketInfoArray(iPos) & " ")
                    iPos += 1
                    sbTicketDetails.Append(ticketInfoArray(iPos))
                    sbTicketItemList.Append(ticketInfoArray(iPos) & "</td>")
                    iPos += 1
                    sbTicketDetails.Append(" (" & ticketInfoArray(iPos))
                    sbTicketItemList.Append("<td colspan=""1"" align=right>" & ticketInfoArray(iPos) & "</td>")
                    sbTicketItemList.Append("<td colspan=""1"" align=right> &nbsp </td>")
                    iPos += 1
                    ' The seat text is shown only when it is neither "unallocated" nor empty.
                    ' Otherwise the bracket closes without a seat part and the table gets an empty
                    ' cell.
                    If ticketInfoArray(iPos).Equals("unallocated") = False And ticketInfoArray(iPos) <> "" Then
                        sbTicketDetails.Append(" - " & ticketInfoArray(iPos) & ")")
                        sbTicketItemList.Append("<td colspan=""1"" align=left>" & ticketInfoArray(iPos) & "</td>")
                    Else
                        sbTicketDetails.Append(")")
                        sbTicketItemList.Append("<td colspan=""1"" align=left> &nbsp </td>")

                    End If


                    sbTicketItemList.Append("</tr>")
                    iPos += 1
                End While
            Catch
                ' If the string ends partway through a group, the index runs past the array. The
                ' row is closed and the text built so far is kept.
                sbTicketItemList.Append("</tr>")
            End Try


            ' Concessions are read three fields at a time and shown as, for example, "2 x Popcorn
            ' (price)". An empty string splits into one element with upper bound 0, so nothing is
            ' added. A truncated list stops silently in the empty catch.
            concessionInfoArray = ConcessionInfo.Split("|"c)
            iPos = 0
            Try
                While iPos < concessionInfoArray.GetUpperBound(0)
                    If iPos <> 0 Then
                        sbConcessionDetails.Append("<br /> ")

                    End If
                    sbConcessionDetails.Append(concessionInfoArray(iPos) & " x ")
                    iPos += 1
                    sbConcessionDetails.Append(concessionInfoArray(iPos))

                    iPos += 1
                    sbConcessionDetails.Append(" (" & concessionInfoArray(iPos) & ")")
                    iPos += 1
                End While
            Catch
            End Try

            ' Placeholder keys must match the ORDER_CONFIRM template text;
            ' visUtilities.EmailInsertDynamicInfo substitutes each value by its key.
            hshDynamicData = New Hashtable
            hshDynamicData.Add("<MBR_FNAME>", visUtilities.Nz(FirstName, ""))
            hshDynamicData.Add("<MBR_LNAME>", visUtilities.Nz(LastName, ""))
            hshDynamicData.Add("<MBR_EMAIL>", EmailToAddress)
            hshDynamicData.Add("<SESS_CINEMA>", CinemaName)
            hshDynamicData.Add("<SESS_MOVIE>", MovieName)
            hshDynamicData.Add("<SESS_TOTAL>", OrderTotal)
            hshDynamicData.Add("<SESS_TIME>", SessionTime)
            hshDynamicData.Add("<SESS_DATE>", SessionDate)
            hshDynamicData.Add("<SESS_BOOKING>", BookingNumber)
            hshDynamicData.Add("<SESS_BOOKINGID>", BookingId)
            hshDynamicData.Add("<SESS_PICKUPCOMMENTS>", PickupComments)
            hshDynamicData.Add("<SESS_TICKETDETAIL>", sbTicketDetails.ToString())
            hshDynamicData.Add("<SESS_TICKETTBL>", sbTicketItemList.ToString())
            hshDynamicData.Add("<SESS_CONCDETAIL>", sbConcessionDetails.ToString())
            hshDynamicData.Add("<SESS_TKTVOUCHERSUSED>", TicketVoucherList)

            hshDynamicData.Add("<EML_DISPLAY_NAME>", EmailDisplayName)
            sEmailBody = visUtilities.BuildEmailBody(visUtilities.EmailType.ORDER_CONFIRM, CurrentLanguage)
            sEmailBody = visUtilities.EmailInsertDynamicInfo(sEmailBody, hshDynamicData)

            ' Passes of every always-emailed type are generated from stored order history, keyed
            ' by cinema ID and booking number; language "2" requests alternate-language passes.
            ' Failures inside GetPasses are logged there and mean fewer or no passes, not a failed
            ' email.
            Dim passes = GetPasses(visUtilities.GetDBAppId(), visUtilities.GetConnectString(), CinemaId, BookingNumber, CurrentLanguage = "2")

            'send email - maybe with ticket attachment
            'NOTE: If update of history email not present in db the error has already been logged
            iResult = PerformEmailSend(EmailToAddress:=EmailToAddress, EmailFromAddress:=EmailFromAddress, EmailDisplayName:=EmailDisplayName _
                                    , EmailCopyAddress:=EmailCopyAddress, EmailBody:=sEmailBody, EmailSubject:="", EmailCopySubject:="" _
                                    , UserId:=UserId, BookingNumber:=BookingNumber, TransNumber:=TransNumber, CinemaName:=CinemaName _
                                    , CurrentLanguage:=CurrentLanguage, SendWithTicket:=(CBool(EnablePrintAtHome) And visUtilities.GetConfigurationService().SendPrintAtHomeTicketWithEmail), _
                                    BasePath:=BasePath, OutboxPath:=OutboxPath, Passes:=passes)
            ' Only a full success records the email as sent, and only when CinemaId is known. A
            ' send without the print-at-home attachment is reported but not recorded, so a later
            ' call can send again.
            Select Case iResult
                Case EmailResult.SUCCESS 'The email was sent successfully.
                    sStatus = "Success"
                    'if email copy is not attempted then no need to update
                    If String.IsNullOrEmpty(CinemaId) = False Then
                        client.UpdateOrderHistoryEmailSent(CinemaId, CInt(TransNumber))
                    End If
                Case EmailResult.SUCCESSNOATTACH 'the email was sent successfully, but the print at home ticket did not send.
                    sStatus = "Success - No attachment"
                Case EmailResult.FAIL 'The email did not get sent
                    sStatus = "Fail"
            End Select
            Return sStatus

        Catch ex As Exception
            DataServices.ClientErrorMgr(-1, ex.Message.ToString(), "visPaymentFinishCommon - SendConfirmationEmail", ConfigurationManager.AppSettings("WebClientAppID"))
            Return "Fail"
        Finally
            If client IsNot Nothing Then client.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds passes for every pass type marked as always emailed, for the stored order found by
    ''' cinema ID and booking number. Errors are logged and swallowed, so the caller gets the passes
    ''' collected before the failure, or an empty list.
    ''' </summary>
    Private Shared Function GetPasses(AppID As String, ConnectionString As String, CinemaId As String, BookingNumber As String, UseAltLang As Boolean) As List(Of Pass)
        Dim functionName As String = "GetPasses"
        Dim passes As New List(Of Pass)()

        ' The engine carries the app ID and connection string for the pass, order and ticket
        ' repositories. The Using block disposes it once the passes are built.
        Dim engine As New Vista.Data.DCEngine()
        engine.AppId = AppID
        engine.ConnectionString = ConnectionString

        Try
            Using engine
                Dim passService As New Vista.PassManagement.Service(engine)
                Dim alwaysSend = passService.GetAlwaysEmailedPassTypes().ToList()
                ' With no always-emailed types, no order is loaded and the empty list is returned.
                If alwaysSend IsNot Nothing AndAlso alwaysSend.Count > 0 Then

                    Dim passGenerator As New PassGenerationService(passService, engine)
                    Dim orderRepo As New OrderRepository(engine)

                    ' CInt(BookingNumber) throws for empty or non-numeric text. The catch below
                    ' logs it, so an email without a usable booking number simply carries no
                    ' passes.
                    Dim historicalOrder As Vista.Connect.Order = orderRepo.GetOrderHistory(CinemaId, CInt(BookingNumber)) 'order for web client type data

                    Dim ticketsRepo As New OrderTicketRepository(engine)
                    ' Tickets must be loaded into the history order before pass generation reads
                    ' them.
                    ticketsRepo.LoadTicketsForOrder(historicalOrder)


                    For Each passType As String In alwaysSend
                        passes.AddRange(passGenerator.GetPassesForOrder(passType, historicalOrder, UseAltLang))
                    Next


                End If
            End Using
        Catch ex As Exception
            visUtilities.LogError(0, "Problem generating passes" & vbNewLine & "ErrorMessage: " & ex.Message.ToString(), "visPaymentFinishCommon:" & functionName)
        End Try

        Return passes
    End Function

    ''' <summary>
    ''' Builds one email from stored history: a header, one body block per distinct session in
    ''' TicketHistory, and a footer, each from its own template, then sends it through
    ''' PerformEmailSend. Order, ticket and seat history need at least one row and inventory history
    ''' at least one table; otherwise an error is logged and FAIL is returned without sending.
    ''' </summary>
    Public Shared Function SendConfirmationComponentEmail(OrderHistory As DataSet _
                                               , TicketHistory As DataSet _
                                               , InvHistory As DataSet _
                                               , SeatHistory As DataSet _
                                               , EmailToAddress As String _
                                               , EmailFromAddress As String _
                                               , EmailDisplayName As String _
                                               , EmailCopyAddress As String _
                                               , EmailSubject As String _
                                               , EmailCopySubject As String _
                                               , UserId As String _
                                               , OrderName As String _
                                               , CurrentLanguage As String _
                                               , EnablePrintAtHome As String _
                                               , BasePath As String _
                                               , OutboxPath As String) As EmailResult

        Dim strCinOp As String
        Dim strMovie As String
        Dim dtmDate As DateTime
        Dim strScreenName As String
        Dim intScreenNum As String
        Dim intLineTotal As Integer
        Dim sbEmailBody As New StringBuilder
        Dim strBookingId As String = ""
        Dim strTransNumber As String
        Dim strCinemaId As String
        Dim sessionList As New List(Of String)
        Dim SessionTicketList As List(Of OrderedTicket)
        Dim CurrentTicket As OrderedTicket
        Dim sbTicketDetails As New StringBuilder()
        Dim sbTicketVoucherList As New StringBuilder()
        Dim sbConcession As New StringBuilder()
        Dim sbSeats As New StringBuilder()

        Dim MainTicketList As New List(Of OrderedSeat)

        Dim dvOrder As DataView
        Dim dvSeat As DataView
        Dim dvInventory As DataView
        Dim Quantity As Integer
        Dim Price As Integer
        Dim Description As String

        Dim sCurrentDate As String

        Dim config As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
        Dim rowSeatSeparator As String = config.RowSeatSeparator

        Try
            If OrderHistory Is Nothing OrElse OrderHistory.Tables.Count = 0 OrElse OrderHistory.Tables(0).Rows.Count = 0 Then
                DataServices.ClientErrorMgr(-1, "Cannot send confirmation email. Missing order history data", "visPaymentFinishCommon - SendConfirmationEmail", ConfigurationManager.AppSettings("WebClientAppID"))
                Return EmailResult.FAIL
            End If

            If TicketHistory Is Nothing OrElse TicketHistory.Tables.Count = 0 OrElse TicketHistory.Tables(0).Rows.Count = 0 Then
                DataServices.ClientErrorMgr(-1, "Cannot send confirmation email. Missing order history data", "visPaymentFinishCommon - SendConfirmationEmail", ConfigurationManager.AppSettings("WebClientAppID"))
                Return EmailResult.FAIL
            End If

            If InvHistory Is Nothing OrElse InvHistory.Tables.Count = 0 Then
                DataServices.ClientErrorMgr(-1, "Cannot send confirmation email. Missing order history data", "visPaymentFinishCommon - SendConfirmationEmail", ConfigurationManager.AppSettings("WebClientAppID"))
                Return EmailResult.FAIL
            End If

            If SeatHistory Is Nothing OrElse SeatHistory.Tables.Count = 0 OrElse SeatHistory.Tables(0).Rows.Count = 0 Then
                DataServices.ClientErrorMgr(-1, "Cannot send confirmation email. Missing order history data", "visPaymentFinishCommon - SendConfirmationEmail", ConfigurationManager.AppSettings("WebClientAppID"))
                Return EmailResult.FAIL
            End If

            ' Cinema ID, cinema name and the order numbers come from the first order-history row
            ' and describe the whole email header.
            strCinemaId = CType(visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("OrderH_strCinemaId"), ""), String)
            strCinOp = CType(visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("Cinema_strName"), ""), String)
            ' strTransNumber holds the trans number and strBookingId the booking number. Below they
            ' are passed as TransNumber and BookingNumber respectively.
            strTransNumber = CType(visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("OrderH_intVistaTransNumber"), 0), String)
            strBookingId = CType(visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("OrderH_intVistaBookingNumber"), 0), String)

            ' This one table feeds the header, every session block and the footer. Session keys
            ' are removed and re-added for each session, so the footer sees the last session's
            ' values.
            Dim dsHashTable As New Hashtable
            dsHashTable.Add("<NAME>", OrderName)
            dsHashTable.Add("<EMAIL>", EmailToAddress)
            dsHashTable.Add("<EML_DISPLAY_NAME>", EmailDisplayName)
            dsHashTable.Add("<ORDER_BOOKING>", strTransNumber)
            dsHashTable.Add("<ORDER_BOOKINGID>", visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("OrderH_strVistaBookingId"), ""))
            dsHashTable.Add("<ORDER_CINEMA>", strCinOp)
            dsHashTable.Add("<ORDER_BOOKINGFEE>", visUtilities.FormatCcy(CLng(visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("OrderH_intBFeeValueinCents"), 0))))
            dsHashTable.Add("<ORDER_TOTAL>", visUtilities.FormatCcy(CLng(visUtilities.Nz(OrderHistory.Tables(0).Rows(0).Item("OrderH_intOrderValueinCents"), 0))))

            Dim sEmailTmp As String
            sEmailTmp = visUtilities.BuildEmailBody(visUtilities.EmailType.ORDER_CONFIRM_COMPONENT_HEADER, CurrentLanguage)
            sbEmailBody.Append(visUtilities.EmailInsertDynamicInfo(sEmailTmp, dsHashTable))


            ' TicketHistory has one row per ticket. A session is rendered the first time one of
            ' its rows appears, and sessionList makes later rows of the same session skip the
            ' block, so blocks follow the order of first appearance.
            For Each rowTicketHistory As DataRow In TicketHistory.Tables(0).Rows

                sbTicketDetails.Length = 0
                sbTicketVoucherList.Length = 0
                sbConcession.Length = 0

                intLineTotal = 0

                SessionTicketList = New List(Of OrderedTicket)


                Dim SessionID As String = CType(rowTicketHistory.Item("OrderTH_intSessionId"), String)
                ' New session: the previous session's keys are removed first, because
                ' Hashtable.Add throws on a key that already exists. Removing a missing key does
                ' nothing, so the first session passes through safely.
                If sessionList.Contains(SessionID) = False Then

                    'Remove entries in hash table which may be the same as the header 
                    dsHashTable.Remove("<SESS_CINOP>")
                    dsHashTable.Remove("<SESS_MOVIE>")
                    dsHashTable.Remove("<SESS_DATE>")
                    dsHashTable.Remove("<SESS_TIME>")
                    dsHashTable.Remove("<SESS_SCREENNAME>")
                    dsHashTable.Remove("<SESS_SCREENNUM>")
                    dsHashTable.Remove("<SESS_TICKETDETAIL>")
                    dsHashTable.Remove("<SESS_TKTVOUCHERSUSED>")
                    dsHashTable.Remove("<SESS_CONCDETAIL>")
                    dsHashTable.Remove("<SESS_SUBTOTAL>")

                    ' The operator name for this session replaces strCinOp ByRef. The last
                    ' session's value also becomes the CinemaName used in the copy email's
                    ' subject.
                    visUtilities.GetCinemaOpName(strCinemaId, SessionID, CurrentLanguage, strCinOp)
                    If CurrentLanguage = "2" Then
                        strMovie = CType(rowTicketHistory.Item("OrderTH_strMovieNameAlt"), String)
                    Else
                        strMovie = CType(rowTicketHistory.Item("OrderTH_strMovieName"), String)
                    End If
                    dtmDate = CType(rowTicketHistory.Item("OrderTH_dtmSessionDateTime"), DateTime)
                    strScreenName = CType(rowTicketHistory.Item("OrderTH_strScreenName"), String)
                    intScreenNum = CType(rowTicketHistory.Item("OrderTH_intScreenNum"), String)

                    ' All ticket rows of this session are grouped by price code and loyalty
                    ' recognition ID, summing count and price. Example: two ADULT rows at 1250
                    ' cents with the same recognition ID become one ticket with Quantity 2 and
                    ' TotalPrice 2500.
                    dvOrder = New DataView(TicketHistory.Tables(0))
                    dvOrder.RowFilter = "OrderTH_intSessionId=" & SessionID
                    For Each rowOrderHistory As DataRowView In dvOrder

                        Dim PriceCode As String = CType(visUtilities.Nz(rowOrderHistory.Item("Price_strCode"), ""), String)
                        Dim LoyaltyRecognitionId As String = CType(visUtilities.Nz(rowOrderHistory.Item("OrderTH_strLoyaltyRecognitionId"), ""), String)
                        Dim PackageGroup As String = CType(visUtilities.Nz(rowOrderHistory.Item("OrderTH_intPackageGroupNo"), ""), String)

                        CurrentTicket = SessionTicketList.Find(Function(ByVal OrderedTicket As OrderedTicket) (OrderedTicket.TicketType = PriceCode) And (OrderedTicket.RecognitionId = LoyaltyRecognitionId))
                        If CurrentTicket Is Nothing Then
                            'Add Ticket to Session Ticket List
                            CurrentTicket = New OrderedTicket
                            CurrentTicket.TicketType = PriceCode
                            CurrentTicket.RecognitionId = LoyaltyRecognitionId
                            CurrentTicket.PackageGroup = PackageGroup
                            If CurrentLanguage = "2" Then
                                CurrentTicket.TicketDescription = CStr(visUtilities.Nz(rowOrderHistory.Item("Price_strDescriptionAlt"), ""))
                            Else
                                CurrentTicket.TicketDescription = CStr(visUtilities.Nz(rowOrderHistory.Item("Price_strDescription"), ""))
                            End If
                            CurrentTicket.Quantity = 1
                            CurrentTicket.TotalPrice = CInt(visUtilities.Nz(rowOrderHistory.Item("OrderTH_intTicketPriceInCents"), 0))
                            SessionTicketList.Add(CurrentTicket)
                        Else
                            CurrentTicket.Quantity += 1
                            CurrentTicket.TotalPrice += CInt(visUtilities.Nz(rowOrderHistory.Item("OrderTH_intTicketPriceInCents"), 0))
                        End If
                        ' Voucher barcodes are kept per ticket group so the voucher list can be
                        ' written group by group below.
                        If visUtilities.Nz(rowOrderHistory.Item("OrderTH_strVoucherBarcode"), "") <> "" Then
                            CurrentTicket.Vouchers.Add(CStr(rowOrderHistory.Item("OrderTH_strVoucherBarcode")))
                        End If

                        ' A ticket in a package group also carries the value of that group's
                        ' inventory items: quantity times price for each matching inventory row is
                        ' added to the ticket total. This addition happens for each ticket row of
                        ' the group.
                        If PackageGroup <> 0 AndAlso InvHistory.Tables(0).Rows.Count > 0 Then
                            dvInventory = New DataView(InvHistory.Tables(0), "OrderIH_intPackageGroupNo = '" & PackageGroup & "'", "", DataViewRowState.Unchanged)

                            For Each rowInvHistory As DataRowView In dvInventory
                                CurrentTicket.TotalPrice += CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intQty"), 0)) * CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intPriceInCents"), 0))
                            Next

                            dvInventory = Nothing

                        End If

                    Next

                    '
                    'Seats Assigned To OrderedTickets.
                    '
                    For Each SessionTicket As OrderedTicket In SessionTicketList

                        '
                        'Determine the seats of the ticket.
                        '
                        If SessionTicket.PackageGroup = "0" Then
                            ' Plain tickets match seats by session, price code and package group
                            ' 0. Package tickets match by session and parent ticket type code, so
                            ' the seats of a package's child tickets are listed under the package.
                            dvSeat = New DataView(SeatHistory.Tables(0), "OrderTH_intSessionId='" & SessionID & "' AND Price_strCode='" & SessionTicket.TicketType & "' AND OrderTH_intPackageGroupNo='0'", "", DataViewRowState.Unchanged)
                        Else
                            dvSeat = New DataView(SeatHistory.Tables(0), "OrderTH_intSessionId='" & SessionID & "' AND OrderTH_strParentTTypeCode='" & SessionTicket.TicketType & "'", "", DataViewRowState.Unchanged)
                        End If

                        '
                        'Determine the seats for the package.
                        '
                        MainTicketList = New List(Of OrderedSeat)
                        ' Only seats with both a row and a number are kept. They are then sorted
                        ' with visUtilities.CompareSeats and joined as row, separator, seat and a
                        ' space.
                        For Each rowSeatHistory As DataRowView In dvSeat
                            If (CStr(visUtilities.Nz(rowSeatHistory.Item("OrderTH_strSeatRowId"), "")) <> "") And (CStr(visUtilities.Nz(rowSeatHistory.Item("OrderTH_strSeatNum"), "")) <> "") Then MainTicketList.Add(New OrderedSeat(CStr(rowSeatHistory.Item("OrderTH_strSeatRowId")), CStr(rowSeatHistory.Item("OrderTH_strSeatNum"))))
                        Next
                        dvSeat = Nothing

                        Dim MainTicketsArray As OrderedSeat() = MainTicketList.ToArray

                        visUtilities.DoSort(MainTicketsArray, AddressOf visUtilities.CompareSeats)

                        sbSeats.Length = 0

                        If Not MainTicketsArray.Length <= 0 Then
                            sbSeats.Length = 0
                        End If

                        For Each SeatDetail As OrderedSeat In MainTicketsArray
                            sbSeats.Append(SeatDetail.RowID & IIf(SeatDetail.SeatID <> "", rowSeatSeparator & SeatDetail.SeatID & " ", " "))
                        Next

                        ' Builds, for example, "2 x Adult (" plus the formatted total, then " - ",
                        ' the seat label and the seats when any exist, then ")". Groups after the
                        ' first are separated by a line break.
                        If sbTicketDetails.Length <> 0 Then sbTicketDetails.Append("<br />")
                        sbTicketDetails.Append(CStr(SessionTicket.Quantity) & " x ")
                        sbTicketDetails.Append(SessionTicket.TicketDescription)
                        sbTicketDetails.Append(" (" & visUtilities.FormatCcy(SessionTicket.TotalPrice))

                        If sbSeats.Length = 0 Then
                            sbTicketDetails.Append(")")
                        Else
                            sbTicketDetails.Append(" - " & visUtilities.ReadText("visPayment", CurrentLanguage, "lblTicketSeatsList", "") & " " & sbSeats.ToString() & ")")
                        End If

                        ' Voucher barcodes from all ticket groups of the session are joined with
                        ' commas into one list.
                        If SessionTicket.Vouchers.Count > 0 Then
                            For Each voucher As String In SessionTicket.Vouchers

                                If sbTicketVoucherList.Length > 0 Then
                                    sbTicketVoucherList.Append(", ")
                                End If

                                sbTicketVoucherList.Append(voucher)

                            Next

                        End If

                        ' The session subtotal adds each group's total, including package items,
                        ' plus the session's own inventory below.
                        intLineTotal += SessionTicket.TotalPrice

                    Next

                    '
                    'Session Package Items Recorded.
                    '
                    dvInventory = New DataView(InvHistory.Tables(0), "OrderIH_strParentTTypeCode = '' AND OrderIH_intSessionId = '" & SessionID & "'", "", DataViewRowState.Unchanged)

                    ' Session-level items are this session's inventory rows with no parent ticket
                    ' type. Each adds, for example, "2 x Popcorn (price)". A zero quantity omits
                    ' the "n x" part and adds nothing to the subtotal.
                    For Each rowInvHistory As DataRowView In dvInventory


                        Quantity = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intQty"), 0))
                        Price = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intPriceInCents"), 0))

                        If CurrentLanguage = "2" Then
                            Description = CStr(visUtilities.Nz(rowInvHistory.Item("Item_strItemDescriptionAlt"), ""))
                        Else
                            Description = CStr(visUtilities.Nz(rowInvHistory.Item("Item_strItemDescription"), ""))
                        End If

                        If sbConcession.Length <> 0 Then sbConcession.Append("<br />")
                        If Quantity <> 0 Then sbConcession.Append(CStr(Quantity) & " x ")
                        sbConcession.Append(Description)
                        sbConcession.Append(" (" & visUtilities.FormatCcy(Quantity * Price) & ")")

                        intLineTotal += Quantity * Price

                    Next

                    dvInventory = Nothing

                    sCurrentDate = visUtilities.GetDate(dtmDate, CurrentLanguage)

                    'Update HashTable with Item DataRow.
                    dsHashTable.Add("<SESS_CINOP>", strCinOp)
                    dsHashTable.Add("<SESS_MOVIE>", strMovie)
                    dsHashTable.Add("<SESS_DATE>", visUtilities.Nz(sCurrentDate, ""))
                    dsHashTable.Add("<SESS_TIME>", visUtilities.Nz(visUtilities.FormatTime(dtmDate), ""))
                    dsHashTable.Add("<SESS_SCREENNAME>", strScreenName)
                    dsHashTable.Add("<SESS_SCREENNUM>", intScreenNum)
                    dsHashTable.Add("<SESS_TICKETDETAIL>", sbTicketDetails.ToString())
                    dsHashTable.Add("<SESS_TKTVOUCHERSUSED>", sbTicketVoucherList.ToString())
                    dsHashTable.Add("<SESS_CONCDETAIL>", sbConcession.ToString())
                    dsHashTable.Add("<SESS_SUBTOTAL>", visUtilities.FormatCcy(intLineTotal))

                    ' The session block template is filled from the shared table and appended
                    ' after the header or previous blocks.
                    sEmailTmp = visUtilities.BuildEmailBody(visUtilities.EmailType.ORDER_CONFIRM_COMPONENT_BODY, CurrentLanguage)
                    sbEmailBody.Append(visUtilities.EmailInsertDynamicInfo(sEmailTmp, dsHashTable))

                    ' Marks the session as rendered so its later ticket rows are skipped.
                    sessionList.Add(SessionID)

                End If

            Next
            '
            'End of loop through tickethistory.
            '

            '
            '  Add the footer for the email.
            '
            sEmailTmp = visUtilities.BuildEmailBody(visUtilities.EmailType.ORDER_CONFIRM_COMPONENT_FOOTER, CurrentLanguage)
            ' The footer is filled from the same table, so both header keys and the last session's
            ' keys are available to it. The print-at-home attachment below requires
            ' EnablePrintAtHome to be exactly "Y" and the configuration flag to be on.
            sbEmailBody.Append(visUtilities.EmailInsertDynamicInfo(sEmailTmp, dsHashTable))


            'send emails and return appropriate value
            Return PerformEmailSend(EmailToAddress:=EmailToAddress, EmailFromAddress:=EmailFromAddress, EmailDisplayName:=EmailDisplayName _
                                    , EmailCopyAddress:=EmailCopyAddress, EmailBody:=sbEmailBody.ToString(), EmailSubject:=EmailSubject _
                                    , EmailCopySubject:=EmailCopySubject, UserId:=UserId, BookingNumber:=strBookingId, TransNumber:=strTransNumber _
                                    , CinemaName:=strCinOp, CurrentLanguage:=CurrentLanguage _
                                    , SendWithTicket:=(EnablePrintAtHome = "Y" AndAlso visUtilities.GetConfigurationService().SendPrintAtHomeTicketWithEmail), BasePath:=BasePath, OutboxPath:=OutboxPath)
        Catch ex As Exception
            DataServices.ClientErrorMgr(-1, "Cannot send confirmation email. " & ex.Message.ToString(), "visPaymentFinishCommon - SendConfirmationEmail", ConfigurationManager.AppSettings("WebClientAppID"))
            Return EmailResult.FAIL
        End Try

    End Function

    ''' <summary>
    ''' Forwards with Passes as Nothing, so only a print-at-home PDF can be attached.
    ''' </summary>
    Public Shared Function PerformEmailSend(EmailToAddress As String, EmailFromAddress As String, EmailDisplayName As String _
                                            , EmailCopyAddress As String, EmailBody As String, EmailSubject As String _
                                            , EmailCopySubject As String, UserId As String, BookingNumber As String _
                                            , TransNumber As String, CinemaName As String, CurrentLanguage As String _
                                            , SendWithTicket As Boolean, BasePath As String, OutboxPath As String) As EmailResult

        Return PerformEmailSend(EmailToAddress:=EmailToAddress, EmailFromAddress:=EmailFromAddress, EmailDisplayName:=EmailDisplayName _
                                , EmailCopyAddress:=EmailCopyAddress, EmailBody:=EmailBody, EmailSubject:=EmailSubject _
                                , EmailCopySubject:=EmailCopySubject, UserId:=UserId, BookingNumber:=BookingNumber, TransNumber:=TransNumber _
                                    , CinemaName:=CinemaName, CurrentLanguage:=CurrentLanguage, SendWithTicket:=SendWithTicket, BasePath:=BasePath, OutboxPath:=OutboxPath, Passes:=Nothing)

    End Function

    ''' <summary>
    ''' Sends the customer email and, optionally, a copy, and returns the result of the customer
    ''' send only. Attachments are built once, shared by both sends, then disposed, and any
    ''' generated PDF is deleted afterwards.
    ''' </summary>
    Public Shared Function PerformEmailSend(EmailToAddress As String, EmailFromAddress As String, EmailDisplayName As String _
                                        , EmailCopyAddress As String, EmailBody As String, EmailSubject As String _
                                        , EmailCopySubject As String, UserId As String, BookingNumber As String _
                                          , TransNumber As String, CinemaName As String, CurrentLanguage As String _
                                          , SendWithTicket As Boolean, BasePath As String, OutboxPath As String, Passes As List(Of Pass)) As EmailResult

        Dim pdfgen As Boolean
        Dim tmpHashTab As Hashtable = Nothing
        Dim tmpResult As Integer

        Dim tgtAttachments As New List(Of Attachment)

        Dim config As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()

        If Passes IsNot Nothing Then
            ' Each pass becomes an in-memory attachment named FileName plus FileExtention. The
            ' streams stay open until the attachments are disposed at the end.
            tgtAttachments.AddRange(Passes.Select(Function(pass) New Attachment(New IO.MemoryStream(pass.GetPackage()), pass.FileName & pass.FileExtention)).ToList())
        End If

        'prepare email subject and send email
        Dim tmpSubject As String
        ' An empty subject is replaced with the localized confirmation subject text.
        If EmailSubject = "" Then
            tmpSubject = visUtilities.ReadText("visConfirmation", CurrentLanguage, "txtEmail_Subject", "") 'make generic subject line - prob from added text
        Else
            tmpSubject = EmailSubject
        End If

        Dim pdfPath As String
        Dim outputPath As String
        Dim tmpPDFName As String
        ' When a ticket is requested, the print-at-home PDF is written to the outbox as cinema ID,
        ' underscore, booking number and .pdf, for example 001_12345.pdf. It is attached only when
        ' the generator reports success through pdfgen; otherwise the mail goes without it but
        ' still counts as SUCCESS.
        If SendWithTicket = True Then
            Try
                outputPath = BasePath & "\"
                'create the invitation as pdf document
                Dim pdfDoc As ceTe.DynamicPDF.Document = Nothing
                ' pdfCreatePrintAtHome fills tmpHashTab, pdfPath and pdfgen ByRef; the cinema ID
                ' in the file name is read from tmpHashTab.
                pdfDoc = visUtilities.pdfCreatePrintAtHome(outputPath, CInt(CurrentLanguage), UserId, tmpHashTab, pdfPath, pdfgen, False)

                tmpPDFName = OutboxPath & "\" & tmpHashTab("CinemaID") & "_" & BookingNumber & ".pdf"

                pdfDoc.Draw(tmpPDFName)

                If pdfgen = True Then
                    tgtAttachments.Add(New Attachment(tmpPDFName))
                End If

                If visUtilities.SendMail(tmpSubject, EmailBody, EmailToAddress, EmailFromAddress, EmailDisplayName, tgtAttachments) Then
                    tmpResult = EmailResult.SUCCESS 'success
                Else
                    tmpResult = EmailResult.FAIL 'fail
                End If
            Catch ex As Exception
                'result from sending email
                If visUtilities.SendMail(tmpSubject, EmailBody, EmailToAddress, EmailFromAddress, EmailDisplayName, tgtAttachments) Then
                    ' Reached when anything in the block above throws. The mail is sent with the
                    ' attachments gathered so far, and a successful send is reported as
                    ' SUCCESSNOATTACH.
                    tmpResult = EmailResult.SUCCESSNOATTACH 'success - without the pdf attachment
                Else
                    tmpResult = EmailResult.FAIL 'fail
                End If
            End Try
        Else
            'send email without attachment
            'result from sending email
            If visUtilities.SendMail(tmpSubject, EmailBody, EmailToAddress, EmailFromAddress, EmailDisplayName, tgtAttachments) Then
                tmpResult = EmailResult.SUCCESS 'success
            Else
                tmpResult = EmailResult.FAIL 'fail
            End If
        End If

        'if copyEmailAddress has something in it then prepare email subject and send a copy of email there
        If EmailCopySubject = "" Then
            ' The default copy subject has the form cinema label (cinema name) - transaction label
            ' (number) - customer address, so the copy identifies both the booking and the
            ' recipient.
            tmpSubject = visUtilities.ReadText("visConfirmation", CurrentLanguage, "details_Cinema", "") & " (" & CinemaName & ") - " _
            & visUtilities.ReadText("visConfirmation", CurrentLanguage, "details_TransNo", "") _
            & " (" & TransNumber & ") - " & EmailToAddress
        Else
            tmpSubject = EmailCopySubject
        End If
        ' The copy goes out only when a copy address is set and booking confirmation emails are
        ' enabled. Its result does not affect the returned value. And evaluates both operands, so
        ' the configuration flag is read even without a copy address.
        If visUtilities.Nz(EmailCopyAddress, "") <> "" And config.SendBookingConfirmationEmails Then

            visUtilities.SendMail(tmpSubject, EmailBody, EmailCopyAddress, EmailFromAddress, EmailDisplayName, tgtAttachments)

        End If

        'delete the pdf after email sent
        Try
            ' Attachments are disposed before the delete so the pass streams and the PDF's file
            ' handle are released. In VB an unset PDF name compares equal to empty text, so
            ' nothing is deleted when no PDF was named. Errors in this clean-up are ignored.
            tgtAttachments.ForEach(Sub(attachment) attachment.Dispose())
            If tmpPDFName <> "" Then
                visUtilities.deletePDF(tmpPDFName)
            End If

        Catch ex As Exception

        End Try

        Return tmpResult
    End Function

    ''' <summary>
    ''' VoucherList must be a list supplied by the caller; barcodes are appended to it, not
    ''' replaced. TicketInfo and ConcessionInfo use the same pipe formats as
    ''' GetPaymentFinishOrderDetails, except that ticket groups have no trailing empty field unless
    ''' a booking fee is added.
    ''' </summary>
    Shared Function BuildSessionItemsDatatable(CinemaId As String, TransNumber As String, SessionId As String, CurrentLang As String, _
                                            BookingFeeInCents As Long, ByRef VoucherList As List(Of String), ByRef TicketInfo As String, _
                                            ByRef ConcessionInfo As String, ByRef VoucherInfo As String) As DataTable
        'SUMMARY: Accepts Cinema, Transaction details and config values
        '         Returns a datatable with all ordered items (tickets/concessions) in the correct display order and populates  Lists and Strings 
        '       with ticket, voucher and concession and info

        Dim wst = visUtilities.GetDataServices
        Dim newRowItem As DataRow
        Dim TickItemOut As New DataTable
        Dim SessionTicketList As List(Of OrderedTicket)
        Dim sbTickOut As New System.Text.StringBuilder
        Dim sbTickVouchers As New System.Text.StringBuilder
        Dim sbConcOut As New System.Text.StringBuilder
        Dim Seats As Integer
        Dim Price, Quantity As Integer
        Dim CurrentCode, CurrentDescription, TktPackageGroup, LoyaltyId As String

        Dim rowSeatSeparator As String

        'We need to be able to modify the rendering of the seat label that is displayed underneath
        'each ticket type i.e. 1 x Adult, Row M Seats 26 - 38. 
        'With this requirement, we want to be able to break the display of the row and seat details consistently with the rest of
        'the site for checkout and the web booking journey i.e. ‘M|38’.
        Dim service As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
        rowSeatSeparator = service.RowSeatSeparator

        SessionTicketList = New List(Of OrderedTicket)

        Dim orderHistoryId As String, lookupInfo As String

        ' The history ID and lookupInfo come back ByRef and key the ticket, inventory and seat
        ' queries. The data services object is disposed once all three datasets are in hand.
        orderHistoryId = wst.GetOrderHistoryID(CinemaId, TransNumber, String.Empty, lookupInfo)


        Dim dsTickets As DataSet = wst.GetOrderConfirmationTicketListByHID(orderHistoryId, lookupInfo)

        Dim dsInventory As DataSet = wst.GetOrderConfirmationInventoryByHID(orderHistoryId, lookupInfo)
        Dim dvInventory As DataView

        Dim dsSeats As DataSet = wst.GetOrderConfirmationSeatDataByHID(orderHistoryId, lookupInfo)

        wst.Dispose()
        ' Three text columns. ItemPrice holds an unformatted total in cents, while the pipe
        ' strings carry formatted amounts.
        TickItemOut.Columns.Add("ItemDescription")
        TickItemOut.Columns.Add("ItemPrice")
        TickItemOut.Columns.Add("ItemMiscField")

        Dim oCurrentTkt As DataRowView
        Dim dataView As DataView = New DataView(dsTickets.Tables(0))
        dataView.RowFilter = "OrderTH_intSessionId=" & SessionId

        For Each oCurrentTkt In dataView
            CurrentCode = CType(visUtilities.Nz(oCurrentTkt("Price_strCode"), ""), String)
            LoyaltyId = CType(visUtilities.Nz(oCurrentTkt("OrderTH_strLoyaltyRecognitionId"), ""), String)
            TktPackageGroup = CType(visUtilities.Nz(oCurrentTkt("OrderTH_intPackageGroupNo"), ""), String)

            ' Here CurrentDescription holds the net unit price in cents as text, ticket price
            ' minus discount; for example, 1250 - 250 gives "1000". It is part of the grouping key
            ' below, and the variable is later reused for concession descriptions.
            CurrentDescription = CType((CLng(visUtilities.Nz(oCurrentTkt("OrderTH_intTicketPriceInCents"), 0)) - CLng(visUtilities.Nz(oCurrentTkt("OrderTH_intDiscountInCents"), 0))), String)
            ' SeatCount defaults to 1 when null and is summed per group; it decides how many seats
            ' each group takes from the sorted seat list.
            Seats = CType(visUtilities.Nz(oCurrentTkt("SeatCount"), 1), Integer)

            If visUtilities.Nz(oCurrentTkt("OrderTH_strVoucherBarcode"), "") <> "" Then
                VoucherList.Add(CStr(oCurrentTkt("OrderTH_strVoucherBarcode")))

                If sbTickVouchers.Length > 0 Then
                    sbTickVouchers.Append(", ")
                End If
                sbTickVouchers.Append(CStr(oCurrentTkt("OrderTH_strVoucherBarcode")))
            End If

            'Find the matching ordered ticket in the list
            Dim ThisTicket = SessionTicketList.Find(Function(OrderedTicket) (OrderedTicket.TicketType = CurrentCode And OrderedTicket.RecognitionId = LoyaltyId And OrderedTicket.PriceEach = CurrentDescription))
            ' Groups are keyed on price code, loyalty recognition ID and net unit price, so one
            ' ticket type sold at two prices gives two rows. Example: two ADULT rows at net 1000
            ' become Quantity 2 and TotalPrice 2000, while a third at net 1250 starts a new group.
            If ThisTicket Is Nothing Then
                'This is a new ticket opion
                ThisTicket = New OrderedTicket
                ThisTicket.TicketType = CurrentCode
                ThisTicket.RecognitionId = LoyaltyId
                ThisTicket.PackageGroup = TktPackageGroup
                ThisTicket.SeatCount = Seats
                If CurrentLang = 2 Then
                    ThisTicket.TicketDescription = CStr(visUtilities.Nz(oCurrentTkt("Price_strDescriptionAlt"), ""))
                Else
                    ThisTicket.TicketDescription = CStr(visUtilities.Nz(oCurrentTkt("Price_strDescription"), ""))
                End If
                ThisTicket.Quantity = 1
                ThisTicket.PriceEach = CType(CurrentDescription, Integer)
                ThisTicket.TotalPrice = ThisTicket.PriceEach * ThisTicket.Quantity

                SessionTicketList.Add(ThisTicket)
            Else
                'Just increment the quantities in the liost 
                ThisTicket.Quantity += 1
                ThisTicket.SeatCount += Seats
                ThisTicket.TotalPrice += CType(CurrentDescription, Integer)
            End If

            'Add or update package groups 
            If CDbl(TktPackageGroup) <> 0 AndAlso dsInventory.Tables(0).Rows.Count > 0 Then
                ' Package inventory items add to the ticket group's total, with full-price and
                ' discounted units priced separately. Example: quantity 3, discount quantity 1,
                ' price 500 and discount 200 add 2 × 500 + 1 × 300 = 1300 cents.
                dvInventory = New DataView(dsInventory.Tables(0), "OrderIH_intPackageGroupNo = '" & TktPackageGroup & "'", "", DataViewRowState.Unchanged)

                For Each rowInvHistory As DataRowView In dvInventory
                    Dim fullPriceAmount = (CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intQty"), 0)) - CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountQty"), 0))) * CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intPriceInCents"), 0))
                    Dim discountedAmount = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountQty"), 0)) * (CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intPriceInCents"), 0)) - CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountInCents"), 0)))
                    ThisTicket.TotalPrice += (fullPriceAmount + discountedAmount)
                Next

                dvInventory = Nothing
            End If
        Next

        Dim dvSeats As DataView
        Dim TicketSeats As Integer
        'Build the seats 
        Dim NewSeat As System.Text.StringBuilder
        Dim Seat As OrderedSeat
        Dim MainTicketList As List(Of OrderedSeat)

        ' Seats are assigned to groups in list order. Groups with the same seat filter, such as
        ' one price code at two prices, share one sorted seat list, and TicketSeats tracks how far
        ' into that list earlier groups have taken seats.
        For Each NewOrderedTicket As OrderedTicket In SessionTicketList
            'Now we have the items 
            'Get the seat details and match them to the item in the result set
            Dim seatDatatable = dsSeats.Tables(0)

            ' Package groups take the seats of rows whose parent ticket type is this group's code.
            If NewOrderedTicket.PackageGroup = "0" Then    'This is a main ticket 
                dvSeats = New DataView(seatDatatable, "OrderTH_intSessionId='" & SessionId & "' AND Price_strCode='" & NewOrderedTicket.TicketType & "' AND OrderTH_intPackageGroupNo='0'", "", DataViewRowState.Unchanged)
            Else
                dvSeats = New DataView(seatDatatable, "OrderTH_intSessionId='" & SessionId & "' AND OrderTH_strParentTTypeCode='" & NewOrderedTicket.TicketType & "'", "", DataViewRowState.Unchanged)
            End If

            MainTicketList = New List(Of OrderedSeat)
            For Each rowSeatHistory As DataRowView In dvSeats
                If CStr(visUtilities.Nz(rowSeatHistory.Item("OrderTH_strSeatRowId"), "")) <> "" And CStr(visUtilities.Nz(rowSeatHistory.Item("OrderTH_strSeatNum"), "")) <> "" Then
                    'Add to seat collection for matching package
                    MainTicketList.Add(New OrderedSeat(CStr(rowSeatHistory.Item("OrderTH_strSeatRowId")), CStr(rowSeatHistory.Item("OrderTH_strSeatNum"))))
                End If
            Next
            dvSeats.Dispose()
            dvSeats = Nothing
            Dim MainTicketsArray As OrderedSeat() = MainTicketList.ToArray
            visUtilities.DoSort(MainTicketsArray, AddressOf visUtilities.CompareSeats)

            NewSeat = New System.Text.StringBuilder()

            If Not MainTicketsArray Is Nothing AndAlso MainTicketsArray.Length > 0 Then

                ' Takes SeatCount seats starting at the running offset. Example: with sorted seats
                ' A1, A2, A3 and groups needing 2 and 1 seats, the first group takes A1 and A2
                ' (offset becomes 2) and the second takes A3.
                For i As Integer = 0 To NewOrderedTicket.SeatCount - 1
                    Seat = MainTicketsArray(i + TicketSeats)


                    NewSeat.Append(Seat.RowID & IIf(Seat.SeatID <> "", rowSeatSeparator & Seat.SeatID & " ", " "))

                Next

                TicketSeats += NewOrderedTicket.SeatCount

                ' When the offset reaches the end of the list it resets to 0, so the next group
                ' with a different seat list starts at its first seat. The offset also resets when
                ' no seats are found.
                If TicketSeats = MainTicketsArray.Length Then
                    TicketSeats = 0
                End If
            Else
                TicketSeats = 0
            End If

            newRowItem = TickItemOut.NewRow
            ' Example row: "2 Adult", the total in cents, and the seat label from this class's
            ' text page followed by the seats, trimmed.
            newRowItem.Item("ItemDescription") = NewOrderedTicket.Quantity & " " & NewOrderedTicket.TicketDescription
            newRowItem.Item("ItemPrice") = NewOrderedTicket.TotalPrice
            newRowItem.Item("ItemMiscField") = (visUtilities.ReadText(className, CurrentLang, "lblTicketSeatsList", "") & " " & NewSeat.ToString).Trim
            TickItemOut.Rows.Add(newRowItem)

            ' Ticket groups are joined as quantity, description, formatted total and seats,
            ' separated by "|" with no trailing field; for example, "2|Adult|price|A1 A2".
            If sbTickOut.Length = 0 Then
                sbTickOut.Append(NewOrderedTicket.Quantity & "|" & NewOrderedTicket.TicketDescription & "|" & visUtilities.FormatCcy(NewOrderedTicket.TotalPrice) & "|" & NewSeat.ToString.Trim)
            Else
                sbTickOut.Append("|" & NewOrderedTicket.Quantity & "|" & NewOrderedTicket.TicketDescription & "|" & visUtilities.FormatCcy(NewOrderedTicket.TotalPrice) & "|" & NewSeat.ToString.Trim)
            End If


        Next


        'Now add the session items


        dvInventory = Nothing
        ' Session-level items are this session's inventory rows with no parent ticket type. Each
        ' can produce two table rows and two concession groups, one at full price and one at the
        ' discounted price.
        If dsInventory.Tables.Count > 0 AndAlso dsInventory.Tables(0).Rows.Count > 0 Then
            dvInventory = New DataView(dsInventory.Tables(0), "OrderIH_strParentTTypeCode = '' AND OrderIH_intSessionId = '" & SessionId & "'", "", DataViewRowState.Unchanged)

            For Each rowInvHistory As DataRowView In dvInventory

                ' The full-price quantity excludes discounted units: quantity 3 with discount
                ' quantity 1 at 500 cents gives "2 Popcorn" at 1000.
                Quantity = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intQty"), 0)) - CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountQty"), 0))
                If Quantity > 0 Then
                    newRowItem = TickItemOut.NewRow
                    Price = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intPriceInCents"), 0))
                    'Get the description 
                    If CurrentLang = "2" Then
                        CurrentDescription = CStr(visUtilities.Nz(rowInvHistory.Item("Item_strItemDescriptionAlt"), ""))
                    Else
                        CurrentDescription = CStr(visUtilities.Nz(rowInvHistory.Item("Item_strItemDescription"), ""))
                    End If

                    newRowItem.Item("ItemDescription") = Quantity.ToString() & " " & CurrentDescription
                    newRowItem.Item("ItemPrice") = Quantity * Price
                    newRowItem.Item("ItemMiscField") = ""
                    If sbConcOut.Length > 0 Then
                        sbConcOut.Append("|")
                    End If
                    sbConcOut.Append(Quantity & "|" & CurrentDescription & "|" & visUtilities.FormatCcy(Quantity * Price))

                    TickItemOut.Rows.Add(newRowItem)
                End If

                ' Discounted units get their own row at price minus discount: the same item with
                ' discount 200 gives "1 Popcorn" at 300.
                If visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountQty"), 0) > 0 Then
                    newRowItem = TickItemOut.NewRow
                    Quantity = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountQty"), 0))
                    Price = CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intPriceInCents"), 0)) - CInt(visUtilities.Nz(rowInvHistory.Item("OrderIH_intDiscountInCents"), 0))
                    'Get the description 
                    If CurrentLang = "2" Then
                        CurrentDescription = CStr(visUtilities.Nz(rowInvHistory.Item("Item_strItemDescriptionAlt"), ""))
                    Else
                        CurrentDescription = CStr(visUtilities.Nz(rowInvHistory.Item("Item_strItemDescription"), ""))
                    End If

                    newRowItem.Item("ItemDescription") = Quantity.ToString() & " " & CurrentDescription
                    newRowItem.Item("ItemPrice") = Quantity * Price
                    newRowItem.Item("ItemMiscField") = ""
                    If sbConcOut.Length > 0 Then
                        sbConcOut.Append("|")
                    End If
                    sbConcOut.Append(Quantity & "|" & CurrentDescription & "|" & visUtilities.FormatCcy(Quantity * Price))

                    TickItemOut.Rows.Add(newRowItem)
                End If
            Next

        End If

        'Now append the booking fee
        If BookingFeeInCents > 0 Then
            ' The fee is appended as an extra four-field group, "||label|fee||", with empty
            ' quantity and seat fields. This matches GetPaymentFinishOrderDetails, so
            ' SendConfirmationEmail renders the fee without "n x".
            sbTickOut.Append("||" & visUtilities.ReadText("visConfirmation", CurrentLang, "details_BookingFee", "") & "|" & visUtilities.FormatCcy(BookingFeeInCents) & "||")
        End If

        ' The three strings are returned through the ByRef parameters alongside the table.
        TicketInfo = sbTickOut.ToString
        VoucherInfo = sbTickVouchers.ToString
        ConcessionInfo = sbConcOut.ToString
        Return TickItemOut
    End Function

    ''' <summary>
    ''' Builds a gift store confirmation from three kinds of template: one item block per purchased
    ''' row, a pickup or shipping section, and a main body that embeds both. It sends the result
    ''' directly with visUtilities.SendMail, without attachments or a copy.
    ''' </summary>
    Friend Shared Function SendGiftStoreConfirmationEmail(emailSettings As EmailSettings, fields As GiftStoreConfirmationFields, currentLang As String) As Vista.Connect.Services.EmailResult

        Dim sbEmailBodyItems As New System.Text.StringBuilder()
        Const itemDescriptionField As String = "Item_strItemDescription"
        Const itemDescriptionAltField As String = "Item_strItemDescriptionAlt"

        ' Items are read only when DataServices.HasRows reports rows; language "2" selects the
        ' alternate description column. Quantity and price must be non-null, because Field(Of
        ' Integer) cannot return a null.
        If DataServices.HasRows(fields.Items) Then
            Dim emailBodyItemTemplate As String = visUtilities.BuildEmailBody(visUtilities.EmailType.GIFTSTORE_CONFIRM_ITEM, currentLang)
            For Each row As DataRow In fields.Items.Tables(0).Rows
                Dim itemDescription = row.Field(Of String)(If(currentLang = "2", itemDescriptionAltField, itemDescriptionField))

                Dim itemQuantity = row.Field(Of Integer)("OrderIH_intQty")
                Dim itemPriceInCents = row.Field(Of Integer)("OrderIH_intPriceInCents")
                ' Example: quantity 2 at 450 cents gives a subtotal of 900, and both amounts are
                ' formatted with FormatCcy.
                Dim itemSubtotalInCents = itemQuantity * itemPriceInCents

                Dim emailBodyItemFields = New Hashtable()
                emailBodyItemFields.Add("<ITEM_DESCRIPTION>", itemDescription)
                emailBodyItemFields.Add("<ITEM_QUANTITY>", itemQuantity.ToString())
                emailBodyItemFields.Add("<ITEM_PRICE>", visUtilities.FormatCcy(itemPriceInCents))
                emailBodyItemFields.Add("<ITEM_SUBTOTAL>", visUtilities.FormatCcy(itemSubtotalInCents))
                sbEmailBodyItems.Append(visUtilities.EmailInsertDynamicInfo(emailBodyItemTemplate, emailBodyItemFields))
            Next
        End If

        Dim sbEmailBodyDelivery As New StringBuilder()
        ' Pickup uses its template unchanged; delivery fills ORDER_SHIPPING with the shipping
        ' address.
        If (fields.IsPickup) Then
            Dim emailDeliveryTemplatePickup = visUtilities.BuildEmailBody(visUtilities.EmailType.GIFTSTORE_CONFIRM_PICKUP, currentLang)
            sbEmailBodyDelivery.Append(emailDeliveryTemplatePickup)
        Else
            Dim emailDeliveryTemplateShipping = visUtilities.BuildEmailBody(visUtilities.EmailType.GIFTSTORE_CONFIRM_DELIVERY, currentLang)
            Dim emailDeliveryFields = New Hashtable()
            emailDeliveryFields.Add("<ORDER_SHIPPING>", fields.ShippingAddress)
            sbEmailBodyDelivery.Append(visUtilities.EmailInsertDynamicInfo(emailDeliveryTemplateShipping, emailDeliveryFields))
        End If

        ' The main template receives the order fields plus the already-filled delivery section and
        ' item blocks as whole text values.
        Dim emailBodyMainTemplate = visUtilities.BuildEmailBody(visUtilities.EmailType.GIFTSTORE_CONFIRM_MAIN, currentLang)
        Dim emailBodyMainFields = New Hashtable()
        emailBodyMainFields.Add("<ORDER_NAME>", fields.CustomerName)
        emailBodyMainFields.Add("<ORDER_NUMBER>", fields.OrderNumber.ToString())
        emailBodyMainFields.Add("<ORDER_REFERENCE>", fields.OrderReference)
        emailBodyMainFields.Add("<BOOKING_NUMBER>", fields.BookingNumber)
        emailBodyMainFields.Add("<ORDER_ADDRESS>", fields.BillingAddress)
        emailBodyMainFields.Add("<ORDER_PHONE>", fields.BillingPhone)
        emailBodyMainFields.Add("<ORDER_DELIVERY>", fields.Delivery)
        emailBodyMainFields.Add("<ORDER_CINEMA>", fields.Cinema)
        emailBodyMainFields.Add("<ORDER_COMMENTS>", fields.PickupComments)
        emailBodyMainFields.Add("<ORDER_FREIGHT>", visUtilities.FormatCcy(fields.Freight))
        emailBodyMainFields.Add("<ORDER_TOTAL>", visUtilities.FormatCcy(fields.Total))
        emailBodyMainFields.Add("<ORDER_DELIVERY_INFORMATION>", sbEmailBodyDelivery.ToString())
        emailBodyMainFields.Add("<ORDER_ITEMS>", sbEmailBodyItems.ToString())
        Dim mainEmailBody As String = visUtilities.EmailInsertDynamicInfo(emailBodyMainTemplate, emailBodyMainFields)


        ' This SendMail overload takes an empty first argument, then subject, body, recipient,
        ' sender and display name from the settings. Its Boolean result maps to SUCCESS or FAIL.
        If visUtilities.SendMail("", emailSettings.Subject, mainEmailBody, emailSettings.ToAddress, emailSettings.FromAddress, emailSettings.Name) Then
            Return EmailResult.SUCCESS
        Else
            Return EmailResult.FAIL
        End If


    End Function

    ''' <summary>
    ''' Holds the values for the gift store email; the caller fills the public fields directly.
    ''' Freight and Total go to FormatCcy like the cent amounts elsewhere, and Items is read from
    ''' its first table using the inventory quantity, price and description columns.
    ''' </summary>
    Friend Class GiftStoreConfirmationFields
        Public CustomerName As String
        Public OrderNumber As Integer
        Public OrderReference As String

        Public BookingNumber As Integer
        Public BillingAddress As String
        Public BillingPhone As String

        Public Delivery As String
        Public Cinema As String
        Public IsPickup As Boolean

        Public ShippingAddress As String
        Public PickupComments As String

        Public Items As DataSet

        Public Freight As Integer
        Public Total As Integer
    End Class

    ''' <summary>
    ''' Recipient, sender, display name and subject for the gift store send.
    ''' </summary>
    Friend Class EmailSettings
        Public ToAddress As String
        Public FromAddress As String
        Public Name As String
        Public Subject As String
    End Class

    ''' <summary>
    ''' SendConfirmationEmail turns these into "Success", "Success - No attachment" or "Fail"; only
    ''' SUCCESS marks the order history as emailed.
    ''' </summary>
    Public Enum EmailResult
        SUCCESS = 0 'The email was sent successfully.
        SUCCESSNOATTACH = 1 'the email was sent successfully, but the print at home ticket did not send.
        FAIL = 5 'The email did not get sent
    End Enum
End Class
