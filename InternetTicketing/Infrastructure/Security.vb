Imports System.Security.Principal
Imports System.Web.Security
Imports Vista.Connect.Loyalty

Namespace Infrastructure.Security

    ''' <summary>
    ''' Adds IsAuthenticated to IPrincipal so callers can test sign-in without going through
    ''' Identity.
    ''' </summary>
    Public Interface IInternetTicketingPrincipal
        Inherits IPrincipal
        ReadOnly Property IsAuthenticated As Boolean
    End Interface

    ''' <summary>
    ''' AspFormsAuthentication implements this over the request's cookies.
    ''' </summary>
    Public Interface IFormsAuthentication
        Function CreatePrincipal() As IInternetTicketingPrincipal
        ReadOnly Property CurrentUser As IInternetTicketingPrincipal
        ReadOnly Property IsAuthenticated As Boolean
        Function GetLoyaltyMemberContext(userSessionId As String) As ILoyaltyMemberContext
        Sub ResetAuthenticationTicketExpiry(expiry As Date)
        Sub SignIn(name As String, expiry As Date)
        Sub SignOut()
    End Interface

    ''' <summary>
    ''' The visitor as the loyalty server sees them: a signed-in member or not.
    ''' </summary>
    Public Class LoyaltyMemberContext
        Implements ILoyaltyMemberContext

        ''' <summary>
        ''' Is built from the forms-authentication state by
        ''' AspFormsAuthentication.GetLoyaltyMemberContext.
        ''' </summary>
        Public Sub New(isAuthenticated As Boolean, userSessionId As String)
            Me.IsAuthenticated = isAuthenticated
            Me.UserSessionId = userSessionId
        End Sub

        Public ReadOnly Property IsAuthenticated As Boolean Implements ILoyaltyMemberContext.IsAuthenticated
        Public ReadOnly Property UserSessionId As String Implements ILoyaltyMemberContext.UserSessionId
    End Class

    Public Class InternetTicketingPrincipal
        Implements IInternetTicketingPrincipal

        ''' <summary>
        ''' identity must not be Nothing, because IsAuthenticated dereferences it on every read.
        ''' </summary>
        Public Sub New(identity As IIdentity)
            Me.Identity = identity
        End Sub

        Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity

        Public ReadOnly Property IsAuthenticated As Boolean Implements IInternetTicketingPrincipal.IsAuthenticated
            Get
                Return Identity.IsAuthenticated
            End Get
        End Property

        Public Function IsInRole(role As String) As Boolean Implements IPrincipal.IsInRole
            ' No roles are used; every role check fails.
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Signs visitors in and out with an ASP.NET forms-authentication ticket.
    ''' </summary>
    Public Class AspFormsAuthentication
        Implements IFormsAuthentication

        Private ReadOnly _httpContext As HttpContextBase

        Public Sub New(httpContext As HttpContextBase)
            _httpContext = httpContext
        End Sub

        ''' <summary>
        ''' The visitor named in a valid, unexpired ticket, or an anonymous visitor.
        ''' </summary>
        Public Function CreatePrincipal() As IInternetTicketingPrincipal Implements IFormsAuthentication.CreatePrincipal
            Dim ticket = ReadTicket()
            ' A GenericIdentity with an empty name reports IsAuthenticated False, which makes this
            ' the anonymous visitor.
            If ticket Is Nothing Then Return New InternetTicketingPrincipal(New GenericIdentity(""))
            Return New InternetTicketingPrincipal(New FormsIdentity(ticket))
        End Function

        ''' <summary>
        ''' The principal of the request, as Application_PostAuthenticateRequest set it.
        ''' </summary>
        Public ReadOnly Property CurrentUser As IInternetTicketingPrincipal Implements IFormsAuthentication.CurrentUser
            Get
                ' Prefers the principal already on the context. If the context user is some other
                ' IPrincipal, or Nothing, the ticket cookie is read again for each access.
                Return If(TryCast(_httpContext.User, IInternetTicketingPrincipal), CreatePrincipal())
            End Get
        End Property

        Public ReadOnly Property IsAuthenticated As Boolean Implements IFormsAuthentication.IsAuthenticated
            Get
                Return CurrentUser.IsAuthenticated
            End Get
        End Property

        Public Function GetLoyaltyMemberContext(userSessionId As String) As ILoyaltyMemberContext Implements IFormsAuthentication.GetLoyaltyMemberContext
            Return New LoyaltyMemberContext(IsAuthenticated, userSessionId)
        End Function

        ''' <summary>The signed-in visitor's ticket runs until the new expiry.</summary>
        Public Sub ResetAuthenticationTicketExpiry(expiry As Date) Implements IFormsAuthentication.ResetAuthenticationTicketExpiry
            Dim ticket = ReadTicket()
            ' Re-issues the ticket under its existing name with the new expiry. Without a valid,
            ' unexpired ticket, nothing is written, so anonymous visitors stay signed out.
            If ticket IsNot Nothing Then SignIn(ticket.Name, expiry)
        End Sub

        ''' <summary>Gives the visitor a ticket in the name given, valid until the expiry.</summary>
        Public Sub SignIn(name As String, expiry As Date) Implements IFormsAuthentication.SignIn
            ' isPersistent is False, so the cookie itself has no Expires and the expiry is held
            ' only inside the encrypted ticket, which ReadTicket checks.
            Dim ticket As New FormsAuthenticationTicket(1, name, Date.Now, expiry, False, "")
            ' HttpOnly keeps page script from reading the ticket. Adding a cookie with the same
            ' name replaces any earlier one in this response.
            _httpContext.Response.Cookies.Add(New HttpCookie(FormsAuthentication.FormsCookieName, FormsAuthentication.Encrypt(ticket)) With {.HttpOnly = True})
        End Sub

        Public Sub SignOut() Implements IFormsAuthentication.SignOut
            ' An empty value with a past expiry makes the browser drop the cookie. ReadTicket also
            ' treats an empty value as no ticket.
            _httpContext.Response.Cookies.Add(New HttpCookie(FormsAuthentication.FormsCookieName, "") With {.Expires = Date.Now.AddDays(-1)})
        End Sub

        Private Function ReadTicket() As FormsAuthenticationTicket
            Dim cookie = _httpContext.Request.Cookies(FormsAuthentication.FormsCookieName)
            If cookie Is Nothing OrElse cookie.Value = "" Then Return Nothing
            Try
                ' Decrypt fails on a malformed or foreign value. The two catches below turn that
                ' into Nothing, so a bad cookie yields an anonymous visitor instead of an error.
                Dim ticket = FormsAuthentication.Decrypt(cookie.Value)
                Return If(ticket Is Nothing OrElse ticket.Expired, Nothing, ticket)
            Catch ex As ArgumentException
                Return Nothing
            Catch ex As HttpException
                Return Nothing
            End Try
        End Function
    End Class

End Namespace
