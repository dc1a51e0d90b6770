' Builds the sign-in form model, holding field metadata for a username and a password plus the
' values that were posted. The username field's label and email validation follow the
' LoyaltySignInUsingEmail setting from the injected configuration service, and the required flag
' applies to both fields alike.
Imports Vista.Connect.Services
Imports Vista.Web.Metadata

Public Class SignInWidgetHelper
    Private ReadOnly _configurationService As IConfigurationService

    Public Sub New(configurationService As IConfigurationService)
        _configurationService = configurationService
    End Sub

    ''' <summary>
    ''' Posted values are stored unchanged, including Nothing, and Fields is created anew on each
    ''' call so separate models do not share metadata.
    ''' </summary>
    Public Function BuildModel(postedUsername As String, postedPassword As String, required As Boolean) As SignInWidgetViewModel
        Dim viewModel As New SignInWidgetViewModel()
        viewModel.Fields = New FieldMetadata(Of SignInWidgetViewModel)()

        Dim username As InputFieldMetadata
        username = New InputFieldMetadata()
        username.IsDisplayed = True
        username.IsRequired = required
        username.LabelText = If(_configurationService.LoyaltySignInUsingEmail, InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.Email, InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.Username)
        username.IsEmail = _configurationService.LoyaltySignInUsingEmail
        viewModel.Fields.Add(Function(m) m.Username, username)

        Dim password As InputFieldMetadata
        password = New InputFieldMetadata()
        password.IsDisplayed = True
        password.IsRequired = required
        password.IsPassword = True
        password.LabelText = InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.Password
        viewModel.Fields.Add(Function(m) m.Password, password)

        viewModel.Username = postedUsername
        viewModel.Password = postedPassword

        Return viewModel
    End Function
End Class

''' <summary>
''' Username and Password hold the form values, and Fields holds their display and validation rules
''' keyed by property.
''' </summary>
Public Class SignInWidgetViewModel
    Public Property Username As String
    Public Property Password As String
    Public Property Fields As FieldMetadata(Of SignInWidgetViewModel)
End Class
