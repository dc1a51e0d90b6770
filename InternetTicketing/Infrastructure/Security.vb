Imports System.Security.Principal
Imports System.Web.Security

Namespace Infrastructure.Security

    Public Interface IInternetTicketingPrincipal
        Inherits IPrincipal
    End Interface

    Public Interface IFormsAuthentication
        Function CreatePrincipal() As IInternetTicketingPrincipal
    End Interface

    Public Class InternetTicketingPrincipal
        Implements IInternetTicketingPrincipal

        Public Sub New(identity As IIdentity)
            Me.Identity = identity
        End Sub

        Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity

        Public Function IsInRole(role As String) As Boolean Implements IPrincipal.IsInRole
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
            If ticket Is Nothing Then Return New InternetTicketingPrincipal(New GenericIdentity(""))
            Return New InternetTicketingPrincipal(New FormsIdentity(ticket))
        End Function

        Private Function ReadTicket() As FormsAuthenticationTicket
            Dim cookie = _httpContext.Request.Cookies(FormsAuthentication.FormsCookieName)
            If cookie Is Nothing OrElse cookie.Value = "" Then Return Nothing
            Try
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
