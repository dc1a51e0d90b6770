' Accepts a posted card hash detail and checks it against the current user session through
' CardHashValidator. It then renders a view holding both the submitted detail and the validation
' result.
Imports System.Web
Imports System.Web.Mvc
Imports Ninject
Imports Vista.Connect
Imports Vista.Connect.CreditCard
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Web.CustomAttributes
Imports Vista.Web.Routing

Namespace Controller
Public Class CreditCardHashController
    Inherits System.Web.Mvc.Controller

    Private ReadOnly _userSessionService As IUserSessionService

    Public Sub New()
        ' The service comes from the shared Ninject kernel rather than through the constructor, so
        ' the kernel must be configured before this controller is created.
        _userSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
    End Sub
    
    <HttpPost>
    Public Function StoreCardHashDetails(cardHashDetail As CardHashDetail) As ActionResult

        ' A new validator is built for each request and shares the controller's session service.
        Dim sessionHashValidator As New CardHashValidator(_userSessionService)
        Dim viewModel As New CardHashDetailsViewModel()

        With viewModel
            .CardHashDetail = cardHashDetail
            .ValidationResult = sessionHashValidator.IsValid(cardHashDetail)
        End With

        Return View(viewModel)
    End Function

End Class

Public Class CardHashDetailsViewModel
    
    Public Property CardHashDetail() As CardHashDetail
    Public Property ValidationResult As CardHashDetailValidationResult

End Class
End Namespace
