' Provides two loyalty sign-in user controls that check a member's credentials and sign them in.
' SignInRequiredWidget appears only when buying tickets requires a login. SignInWidget is the
' optional form, and after a successful sign-in it can also update the Order the host page
' assigns. In both controls, Page_Load fills the labels and builds Model from the posted
' "username" and "password" values. The click handler reads Model later, which works because
' ASP.NET raises Load before postback events. PreRender then decides visibility from the
' authentication state, which can only change after a sign-in's redirect.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Domain.Services.Requests.Authentication
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Localisation
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Security
Imports Ninject
Imports Vista.Connect
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Connect.Utilities
Imports Vista.Web


Public Class SignInRequiredWidget
    Inherits UserControl

#Region "Dependencies"

    ''' <summary>
    ''' These dependencies are resolved from the shared Ninject kernel as each control instance is
    ''' constructed, once per request.
    ''' </summary>
    Private ReadOnly _authenticationService As IAuthenticationService = DependencyModule.Kernel.Get(Of IAuthenticationService)()
    Private ReadOnly _formsAuthentication As IFormsAuthentication = DependencyModule.Kernel.Get(Of IFormsAuthentication)()
    Private ReadOnly _internetTicketingConfiguration As IInternetTicketingConfigurationService = DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    ''' <summary>
    ''' The helper is given its own IConfigurationService resolved from the kernel, separate from
    ''' the _configurationService field below.
    ''' </summary>
    Private ReadOnly _signInWidgetHelper As SignInWidgetHelper = New SignInWidgetHelper(DependencyModule.Kernel.Get(Of IConfigurationService))
    Private ReadOnly _configurationService As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
    Private ReadOnly _signInUserInterfaceService As SignInUserInterfaceService = DependencyModule.Kernel.Get(Of SignInUserInterfaceService)()

#End Region

#Region "Control Variables"

    ''' <summary>
    ''' The protected WithEvents fields are filled in by ASP.NET from controls in the markup with
    ''' matching IDs.
    ''' </summary>
    Protected WithEvents signinRequiredPanel As Panel

    'Labels
    Protected WithEvents lblWidgetTitle As Label
    Protected WithEvents lblWidgetSubtitle As Label
    Protected WithEvents lblWidgetBlurb As Label

    'Signin form
    Protected WithEvents ulSignInErrors As HtmlControls.HtmlGenericControl
    Protected WithEvents lblSignInErrors As Label

    Protected WithEvents forgotPasswordLink As HyperLink
    Protected WithEvents signUpLink As HyperLink
    Protected WithEvents signInButton As Button
#End Region

#Region "Properties"
    Protected Property Model As SignInWidgetViewModel

#End Region

    Protected Sub New()
    End Sub

#Region "Events"
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        'Set up all the literals
        lblWidgetTitle.Text = $"{LoyaltySignIn.TitleText1} {LoyaltySignIn.TitleText2}"
        ' Writes the hidden backing field that VB creates for the WithEvents lblWidgetSubtitle
        ' declaration, so it refers to the same Label.
        _lblWidgetSubtitle.Text = LoyaltySignIn.Login
        lblWidgetBlurb.Text = LoyaltySignIn.SignInRequiredBlurb

        signInButton.Text = LoyaltySignIn.Login

        forgotPasswordLink.Text = LoyaltySignIn.ForgotPassword
        forgotPasswordLink.NavigateUrl = BrowsingUrls.GetLoyaltyForgotPasswordPageUrl()

        signUpLink.Text = LoyaltySignIn.SignUp
        signUpLink.NavigateUrl = _signInUserInterfaceService.GetSignUpOptions().DefaultSignUpUrl
        ' The sign-up link is disabled when no default sign-up URL is configured.
        signUpLink.Enabled = Not String.IsNullOrWhiteSpace(signUpLink.NavigateUrl)

        ' The third argument is True here and False in SignInWidget. Request(key) looks the value
        ' up in the query string and form collections, among others.
        Model = _signInWidgetHelper.BuildModel(Request("username"), Request("password"), True)
    End Sub

    Protected Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' All three conditions must hold: the user is not signed in, loyalty integration is on,
        ' and a login is required to buy tickets. After a successful sign-in redirect,
        ' IsAuthenticated makes this false and the widget hides.
        If Not _formsAuthentication.IsAuthenticated AndAlso _configurationService.HasLoyaltyIntegration AndAlso _internetTicketingConfiguration.RequireLoginForTicketPurchase Then
            Visible = True
        Else
            Visible = False
        End If
    End Sub

    ''' <summary>
    ''' If validation fails, the error list is shown and the page stays as it is. If it succeeds,
    ''' the member is signed in and the browser is sent back to the same raw URL, so the page
    ''' reloads as authenticated.
    ''' </summary>
    Private Sub OnSignInClicked(sender As Object, e As EventArgs) Handles signInButton.Click
        'Check if member is signed in
        'If not show form otherwise hide sign in widget and continue with purchase
        Dim request = New ValidateCredentialsRequest()
        ' Unlike SignInWidget, blank values are passed to ValidateCredentials unchanged.
        request.Username = Model.Username
        request.Password = Model.Password

        Dim response = _authenticationService.ValidateCredentials(request)

        If Not response.ValidationSuccessful Then
            ulSignInErrors.Visible = True
            lblSignInErrors.Text = response.LocalisedErrorMessage
        Else
            _authenticationService.SignIn(New SignInRequest() With {
                .ValidatedMember = response.ValidatedMember,
                .SessionExpiryDate = response.ValidatedMemberSessionExpiryDate
            })

            Me.Response.Redirect(Me.Request.RawUrl)
        End If
    End Sub

#End Region
End Class

''' <summary>
''' This is the optional loyalty sign-in form. After a sign-in it attaches the member to Order and
''' may re-apply concession promotions before redirecting.
''' </summary>
Public Class SignInWidget
    Inherits UserControl

#Region "Dependencies"

    Private ReadOnly _authenticationService As IAuthenticationService = DependencyModule.Kernel.Get(Of IAuthenticationService)()
    Private ReadOnly _formsAuthentication As IFormsAuthentication = DependencyModule.Kernel.Get(Of IFormsAuthentication)()
    Private ReadOnly _signInWidgetHelper As SignInWidgetHelper = New SignInWidgetHelper(DependencyModule.Kernel.Get(Of IConfigurationService))
    Private ReadOnly _configurationService As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
    Private ReadOnly _signInUserInterfaceService As SignInUserInterfaceService = DependencyModule.Kernel.Get(Of SignInUserInterfaceService)()
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService = DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    Private ReadOnly _userSessionService As IUserSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
    Private ReadOnly _concessionPromotionService As IConcessionPromotionService = DependencyModule.Kernel.Get(Of IConcessionPromotionService)()
    Private ReadOnly _orderConcessionService As IOrderConcessionService = DependencyModule.Kernel.Get(Of IOrderConcessionService)()
    Private ReadOnly _webClientUtilities As WebClientUtilities = DependencyModule.Kernel.Get(Of WebClientUtilities)()
    Private ReadOnly _loyaltyMemberRepository As ILoyaltyMemberSessionRepository = DependencyModule.Kernel.Get(Of ILoyaltyMemberSessionRepository)()
#End Region

#Region "Control Variables"

    'Labels
    Protected WithEvents widgetTitleLabel As Label
    Protected WithEvents widgetBlurbLabel As Label

    'Toggle sign in form
    Protected WithEvents signInTogglerLink As HyperLink

    'Signin form
    Protected WithEvents signInFormContainer As Panel
    Protected WithEvents signInErrorsList As HtmlControls.HtmlGenericControl
    Protected WithEvents signInError As Label
    Protected WithEvents forgotPasswordLink As HyperLink
    Protected WithEvents signUpLink As HyperLink
    Protected WithEvents signInButton As Button
#End Region

#Region "Properties"
    Protected Property Model As SignInWidgetViewModel
    Public Property Order As Order
#End Region

    Protected Sub New()
    End Sub

#Region "Instance Methods"
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form is hidden with an inline style on every load, and only a failed sign-in shows
        ' it again. The control stays rendered, unlike setting Visible to False.
        CssToggle(signInFormContainer, False)

        'Set up all the literals
        widgetTitleLabel.Text = LoyaltySignIn.TitleText1 + " " + LoyaltySignIn.TitleText2
        widgetBlurbLabel.Text = LoyaltySignIn.SignInOptionalBlurb

        signInButton.Text = LoyaltySignIn.Login

        signInTogglerLink.Text = LoyaltySignIn.Login
        ' Setting the link to "#" keeps a click on the current page.
        signInTogglerLink.NavigateUrl = "#"

        forgotPasswordLink.Text = LoyaltySignIn.ForgotPassword
        forgotPasswordLink.NavigateUrl = BrowsingUrls.GetLoyaltyForgotPasswordPageUrl()

        signUpLink.Text = LoyaltySignIn.SignUp
        signUpLink.NavigateUrl = _signInUserInterfaceService.GetSignUpOptions().DefaultSignUpUrl
        signUpLink.Enabled = Not String.IsNullOrWhiteSpace(signUpLink.NavigateUrl)

        Model = _signInWidgetHelper.BuildModel(Request("username"), Request("password"), False)
    End Sub

    Protected Sub Page_PreRender(sender As Object, e As EventArgs) Handles MyBase.PreRender
        ' Unlike SignInRequiredWidget, this does not depend on RequireLoginForTicketPurchase. The
        ' non-short-circuit And evaluates both operands.
        Visible = _configurationService.HasLoyaltyIntegration And Not _formsAuthentication.IsAuthenticated
    End Sub

    Protected Sub lnkBtnSignIn_Click(sender As Object, e As EventArgs) Handles signInButton.Click
        'Check if member is signed in
        'If not show form otherwise hide sign in widget and continue with purchase
        Dim request = New ValidateCredentialsRequest()
        ' A blank username is replaced by a fixed placeholder and a blank password by
        ' String.Empty, so ValidateCredentials never receives a blank or Nothing username.
        request.Username = If(String.IsNullOrWhiteSpace(Model.Username), "some-fake-username-which-doesnt-ex1st", Model.Username)
        request.Password = If(String.IsNullOrWhiteSpace(Model.Password), String.Empty, Model.Password)

        Dim response = _authenticationService.ValidateCredentials(request)

        If Not response.ValidationSuccessful Then
            signInErrorsList.Visible = True
            signInError.Text = response.LocalisedErrorMessage
            ' The form is shown again so the error message is visible next to the fields.
            CssToggle(signInFormContainer, True)
        Else
            _authenticationService.SignIn(New SignInRequest() With {
                .ValidatedMember = response.ValidatedMember,
                .SessionExpiryDate = response.ValidatedMemberSessionExpiryDate
            })

            ' This runs after SignIn, so the loyalty member is read back through the current user
            ' session id.
            UpdateOrderWithSignedInLoyaltyMember()

            ' Concession promotions are only recalculated when promotion codes are disabled in
            ' configuration.
            If Not _internetTicketingConfigurationService.AllowPromotionCodes Then
                RecalculateOrderForDiscounts()
            End If

            ' VB calls GetAfterSignInRedirectUrl here even without parentheses.
            Me.Response.Redirect(GetAfterSignInRedirectUrl)
        End If
    End Sub
#End Region

#Region "Private methods"

    ''' <summary>
    ''' With no third-party sign-in URI configured, the user returns to the current raw URL.
    ''' Otherwise the configured URI keeps its existing query, and UserSessionId and an absolute
    ''' ReturnUrl are appended to it. For example, a query of a=1 becomes
    ''' a=1&amp;UserSessionId=&lt;id&gt;&amp;ReturnUrl=&lt;encoded current URL&gt;. The values are
    ''' URL-encoded by the collection's ToString, and Add leaves any existing key of the same name
    ''' in place, so that key would appear twice.
    ''' </summary>
    Private Function GetAfterSignInRedirectUrl() As String
        Dim thirdPartySignInUrlAsString = _internetTicketingConfigurationService.ThirdPartySignInUri

        If String.IsNullOrEmpty(thirdPartySignInUrlAsString) Then
            Return Request.RawUrl
        End If

        Dim thirdPartySignInUrl As UriBuilder = New UriBuilder(thirdPartySignInUrlAsString)
        Dim thirdPartySignInUrlQueryString = System.Web.HttpUtility.ParseQueryString(thirdPartySignInUrl.Query)

        Dim userSessionId = _userSessionService.GetUserSessionId()
        thirdPartySignInUrlQueryString.Add("UserSessionId", userSessionId)
        ' Resolving RawUrl against Request.Url gives an absolute URL with the current scheme and
        ' host.
        thirdPartySignInUrlQueryString.Add("ReturnUrl", New Uri(Request.Url, Request.RawUrl).ToString())

        thirdPartySignInUrl.Query = thirdPartySignInUrlQueryString.ToString

        Return thirdPartySignInUrl.ToString
    End Function


    ''' <summary>
    ''' Toggles only the inline display style, so the control is still rendered in the HTML either
    ''' way.
    ''' </summary>
    Private Shared Sub CssToggle(control As WebControl, show As Boolean)
        If (show) Then
            control.Style("display") = "block"
        Else
            control.Style("display") = "none"
        End If
    End Sub

    ''' <summary>
    ''' This does nothing when the host page has not assigned Order. Otherwise the order's
    ''' LoyaltyMember is replaced with whatever the repository returns for the current user session
    ''' id, with Nothing passed as the second argument.
    ''' </summary>
    Private Sub UpdateOrderWithSignedInLoyaltyMember()
        If Order Is Nothing Then
            Return
        End If

        Dim currentUserSessionId As String = _userSessionService.GetUserSessionId()
        Dim loyaltyMember = _loyaltyMemberRepository.GetLoyaltyMemberFromUserSessionId(currentUserSessionId, Nothing)

        Order.LoyaltyMember = loyaltyMember
    End Sub

    ''' <summary>
    ''' This returns early unless Order is set, it has a current session id, and it contains at
    ''' least one concession. In that case promotions are applied to the concessions, the order is
    ''' converted to its web client form, and all concessions are saved, in that order.
    ''' </summary>
    Private Sub RecalculateOrderForDiscounts()
        If Order Is Nothing Then
            Return
        End If

        If Not Order.CurrentSessionId.HasValue Then
            Return
        End If

        If Order.AllConcessions.Any Then
            _concessionPromotionService.ApplyPromotionsToOrderConcessions(Order)

            Dim webOrder = _webClientUtilities.GetWebClientOrderFromConnectOrder(Order, False)
            _orderConcessionService.SaveAllConcessionsAddedToOrder(Order, webOrder)
        End If
    End Sub
#End Region
End Class
