' Stand-in for the maker's visWebSeatingControl library (not available here): a small seat-map control.
' It draws the session's seat plan (free, taken, the order's own and unavailable seats; sofas as one
' group) and with a short script lets the visitor pick SeatsToAllocate seats per area category (or,
' for seat-first ordering, up to MaxTickets seats in one category). The picked seats are written into
' the page's hidden field txtSeatInfo as "|count|category|area|row|column|..." and the category into
' the form field seating-area.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.visWebSeatingControl

    Public Class SeatingControl
        Inherits WebControl

        Public Enum YesOrNo
            No = 0
            Yes = 1
            yNo = 0
            yYes = 1
        End Enum

        Public Enum SeatMovementTypeEnum
            Continuous
            SameRowAdjacent
            Jump
        End Enum

        Public Property SeatDataModel As visSeatingData.Theatre
        Public Property CinemaSofaEnabled As YesOrNo
        Public Property AreaCategoryNames As IDictionary(Of String, String)
        Public Property SeatFirstOrder As Boolean
        Public Property MaxTickets As Integer
        Public Property MsgIncorrectNumOfSeatsSelected As String
        Public Property AllSeatsAllocatedMsg As String

        ' Settings the stand-in map takes but does not act on.
        Public Property ImageStore As String
        Public Property ImageFormat As String
        Public Property RowDescriptionWidth As Integer
        Public Property SeatImageSizes As Integer()
        Public Property SeatMovementType As SeatMovementTypeEnum
        Public Property WheelChairSelected As String
        Public Property InvalidSeatSelectedMsg As String
        Public Property InvalidAreaSelectedMsg As String
        Public Property PartiallySelectedSofaMsg As String
        Public Property AllowSingleSeatBetweenSeats As Boolean
        Public Property AllowSingleSeatBetweenSeatsMsg As String
        Public Property AllowSingleSeatGapFromAisle As Boolean
        Public Property AllowSingleSeatGapFromAisleMsg As String
        Public Property AllowSingleSeatGapFromSoldSeats As Boolean
        Public Property AllowSingleSeatGapFromSoldSeatsMsg As String
        Public Property SpecialSeatsFollowLogic As Boolean
        Public Property ShowWheelchairSeats As Boolean
        Public Property AllowWheelchairSeatPurchase As Boolean
        Public Property RequireWheelchairToPurchaseCompanionSeat As Boolean
        Public Property RequireWheelchairToPurchaseCompanionSeatMsg As String
        Public Property WarnCompanionSeatsRemovedWithWheelchairMsg As String
        Public Property WarnCompanionSeatWithoutWheelchairSeat As Boolean
        Public Property WarnCompanionSeatWithoutWheelchairSeatMsg As String
        Public Property CreateLegacyCompanionSeats As Boolean
        Public Property ValidationMultipleNumberOfSeats As String
        Public Property UnallocatedAreaSelected As String
        Public Property SinglePartiallyFilledSofa As String
        Public Property ChangeAreaGeneric As String
        Public Property ChangeAreaSpecific As String
        Public Property ShowHouseSeats As Boolean
        Public Property ShowPlaceholderSeats As Boolean
        Public Property IncludeSeatName As Boolean
        Public Property IncludeRowDescription As Boolean
        Public Property ShowPlaceHolderSeatsStatus As Boolean
        Public Property AllowPartSelectionUnusedSofas As Boolean
        Public Property AllowPartSelectionUsedSofas As Boolean

        Private Shared Function Encode(text As String) As String
            Return HttpUtility.HtmlEncode(text)
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If SeatDataModel Is Nothing Then Return
            writer.Write(String.Format("<div id=""{0}"" class=""seat-plan"" data-seat-first=""{1}"" data-max-tickets=""{2}"" data-count-message=""{3}"">",
                ClientID, If(SeatFirstOrder, "Y", "N"), MaxTickets, Encode(If(SeatFirstOrder, AllSeatsAllocatedMsg, MsgIncorrectNumOfSeatsSelected))))
            writer.Write("<input type=""hidden"" name=""seating-area"" value="""" /><p class=""seat-plan-message""></p>")
            For Each category In SeatDataModel.AreaCategories.Values
                Dim name As String = Nothing
                If AreaCategoryNames Is Nothing OrElse Not AreaCategoryNames.TryGetValue(category.AreaCategoryCode, name) Then name = category.Name
                writer.Write(String.Format("<div class=""seat-category"" data-category=""{0}"" data-seats=""{1}""><h3>{2}</h3>", Encode(category.AreaCategoryCode), category.SeatsToAllocate, Encode(name)))
                For Each area In category.Areas
                    writer.Write("<table class=""seat-area"">")
                    For Each row In area.Rows
                        writer.Write("<tr><th>" & Encode(row.PhysicalName) & "</th>")
                        For Each seat In row.Seats
                            If seat Is Nothing Then
                                writer.Write("<td></td>")
                                Continue For
                            End If
                            Dim isSofa = CinemaSofaEnabled = YesOrNo.Yes AndAlso seat.SeatsInGroup IsNot Nothing
                            Dim key = String.Join("|", category.AreaCategoryCode, area.Number, row.Index, seat.ColumnIndex)
                            writer.Write(String.Format("<td><button type=""button"" class=""seat {0}{1}"" data-seat=""{2}"" data-group=""{3}"" title=""{4}-{5}""{6}>{5}</button></td>",
                                seat.Status.ToString().ToLowerInvariant(), If(isSofa, " sofa", ""), key,
                                If(isSofa, String.Join(",", seat.SeatsInGroup.Cast(Of visSeatingData.Seat)().Select(Function(s) String.Join("|", category.AreaCategoryCode, area.Number, row.Index, s.ColumnIndex))), key),
                                Encode(row.PhysicalName), Encode(seat.Name), If(seat.Status = visSeatingData.SeatStatus.Free OrElse seat.Status = visSeatingData.SeatStatus.Own, "", " disabled")))
                        Next
                        writer.Write("</tr>")
                    Next
                    writer.Write("</table>")
                Next
                writer.Write("</div>")
            Next
            writer.Write("</div>")
            writer.Write("<script>(function () { var plan = document.getElementById('" & ClientID & "'); " & Script & " })();</script>")
        End Sub

        Private Const Script As String =
            "var seatFirst = plan.getAttribute('data-seat-first') === 'Y', max = +plan.getAttribute('data-max-tickets'); " &
            "var chosen = function () { return Array.prototype.slice.call(plan.querySelectorAll('.seat.chosen')); }; " &
            "var write = function () { var seats = chosen(), info = document.getElementById('txtSeatInfo'); " &
            "  info.value = seats.length ? '|' + seats.length + '|' + seats.map(function (s) { return s.getAttribute('data-seat'); }).join('|') : ''; " &
            "  plan.querySelector('input[name=seating-area]').value = seats.length ? seats[0].getAttribute('data-seat').split('|')[0] : ''; }; " &
            "var limit = function (category) { return seatFirst ? (+category.getAttribute('data-seats') > 0 ? max : 0) : +category.getAttribute('data-seats'); }; " &
            "Array.prototype.forEach.call(plan.querySelectorAll('.seat.own'), function (s) { s.classList.add('chosen'); }); " &
            "plan.addEventListener('click', function (e) { var seat = e.target.closest('.seat'); if (!seat || seat.disabled) return; " &
            "  var category = seat.closest('.seat-category'), group = seat.getAttribute('data-group').split(','); " &
            "  var members = group.map(function (k) { return category.querySelector('[data-seat=\'' + k + '\']'); }).filter(Boolean); " &
            "  var on = !seat.classList.contains('chosen'); " &
            "  if (on && seatFirst) { chosen().forEach(function (s) { if (s.closest('.seat-category') !== category) s.classList.remove('chosen'); }); } " &
            "  if (on) { var inCategory = category.querySelectorAll('.seat.chosen').length; " &
            "    if (inCategory + members.length > limit(category)) { plan.querySelector('.seat-plan-message').textContent = plan.getAttribute('data-count-message'); return; } } " &
            "  members.forEach(function (s) { s.classList.toggle('chosen', on); }); plan.querySelector('.seat-plan-message').textContent = ''; write(); }); " &
            "if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', write); else write();"
    End Class

End Namespace
