''' <summary>
''' Checks the concessions page: adding and removing items, promotion codes, refused orders, the
''' redirect when there is no order, and the item and ticket pop-ups. The order tests start from
''' VisitorWithTickets and post quantities as item-code fields through PostItems, which reloads the
''' page before each postback.
''' </summary>
Public Class ConcessionTests
    Private Const Page As String = "visSelectConcessions.aspx"
    Private Const PromotionCodeMethod As String = "visSelectConcessions.aspx/AddPromotionCode"

    ''' <summary>A visitor with two adult tickets for session 1003 (kr 270.00 and kr 20.00 booking fee).</summary>
    Private Shared Function VisitorWithTickets() As HttpClient
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003", "ticket-0001;rid-;seq-0=2")
        Return visitor
    End Function

    Private Shared Function PostItems(visitor As HttpClient, ParamArray items As String()) As HttpResponseMessage
        Return PostBack(visitor, Page, visitor.GetStringAsync(Page).Result, "btnConcessionsNext", items)
    End Function

    <Fact>
    Public Sub ChosenItemsJoinTheOrderAndZeroRemovesThem()
        Dim visitor = VisitorWithTickets()
        Dim list = GetPage(visitor, Page)
        Assert.Contains("<legend>Snacks</legend>", list)
        Assert.Contains("name=""item-C101""", list)

        ' The tickets' kr 290.00 plus two popcorn at kr 45.00 and one C101 item makes kr 415.00,
        ' so C101 costs kr 35.00. Posting C001=0 then drops the popcorn, and the total falls to kr
        ' 325.00.
        Assert.Equal("/Confirm.aspx", PostItems(visitor, "item-C001=2", "item-C101=1").Headers.Location.OriginalString)
        Dim cart = GetPage(visitor, Page)
        Assert.Contains("2 x Popcorn, small</span> <span class=""cart-price"">kr 90.00", cart)
        Assert.Contains("Total <span>kr 415.00", cart)

        PostItems(visitor, "item-C001=0", "item-C101=1")
        cart = GetPage(visitor, Page)
        Assert.DoesNotContain("Popcorn, small</span>", cart)
        Assert.Contains("Total <span>kr 325.00", cart)
    End Sub

    <Fact>
    Public Sub APromotionCodeDiscountsItsItemsAndAnUnknownCodeIsCleared()
        Dim visitor = VisitorWithTickets()
        ' An unknown code gives an empty promotions list and no discounted price. popcorn20
        ' returns a promotion on C001: the list shows kr 45.00 struck through beside kr 36.00, the
        ' code field is locked, and the cart carries the kr 36.00 price.
        Assert.Contains("""promotions"":[]", PostJson(visitor, PromotionCodeMethod, "{""promotionCode"":""NOSUCHCODE""}"))
        Assert.DoesNotContain("kr 36.00", GetPage(visitor, Page))

        Assert.Contains("""ItemId"":""C001""", PostJson(visitor, PromotionCodeMethod, "{""promotionCode"":""popcorn20""}"))
        Dim list = GetPage(visitor, Page)
        Assert.Contains("<del>kr 45.00</del> kr 36.00", list)
        Assert.Contains("value=""popcorn20"" disabled", list)
        PostItems(visitor, "item-C001=1")
        Assert.Contains("1 x Popcorn, small</span> <span class=""cart-price"">kr 36.00", GetPage(visitor, Page))
    End Sub

    <Fact>
    Public Sub LimitsUnknownItemsAndMemberRewardsAreRefused()
        Dim visitor = VisitorWithTickets()
        ' Eleven of one item exceeds the per-item limit of 10, and nine of C201 exceeds the kr
        ' 1,000.00 total. An unknown code is reported as no longer sold, and a recognition-C401-7
        ' reward is refused to a visitor who is not signed in and never joins the order.
        Assert.Contains("You can order at most 10 of each item.", PostItems(visitor, "item-C001=11").Content.ReadAsStringAsync().Result)
        Assert.Contains("can cost at most kr 1,000.00 in all.", PostItems(visitor, "item-C201=9").Content.ReadAsStringAsync().Result)
        Assert.Contains("no longer sold", PostItems(visitor, "item-NOSUCHITEM=1").Content.ReadAsStringAsync().Result)
        Assert.Contains("Free soda (member reward): only for signed-in members.", PostItems(visitor, "recognition-C401-7=1").Content.ReadAsStringAsync().Result)
        Assert.Contains("name=""item-C301"" value=""0"" disabled", GetPage(visitor, Page))
        Assert.DoesNotContain("x Free soda", GetPage(visitor, Page))
    End Sub

    <Fact>
    Public Sub WithoutAnOrderThePageGoesToTheCart()
        ' A visitor with no order is sent to the cart with message 6 instead of seeing the list.
        Assert.Equal("/OrderCart.aspx?cartMessage=6", NewClient().GetAsync(Page).Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub ThePopUpsDescribeTheItemOrTicketInTheirLanguage()
        Dim visitor = NewClient()
        ' visLang=2 gives the item's alternate-language name. The ticket pop-up lists the
        ' package's adult count of 2 and its popcorn.
        Dim image = GetPage(visitor, "visConcessionImage.aspx?visLang=2&visCinemaId=0001&visItemCode=C002&visImage=Images/Concessions/popcorn.png")
        Assert.Contains("Popcorn, stor", image)
        Assert.Contains("src=""Images/Concessions/popcorn.png""", image)
        Assert.Contains("sold to loyalty members only", GetPage(visitor, "visConcessionContents.aspx"))
        Dim package = GetPage(visitor, "visTicketContents.aspx?visCinId=0001&visTickId=0004&visSessId=1002")
        Assert.Contains(">Adult</td><td colspan=""1""></td><td class=""PContentTicket"" colspan=""1"">2</td>", package)
        Assert.Contains("Popcorn, large", package)
        Assert.Contains("CINEMAGIFT", GetPage(visitor, "visTicketContents.aspx?visCinId=0001&visTickId=0007&visMode=barcode&visLang=2"))
    End Sub

End Class
