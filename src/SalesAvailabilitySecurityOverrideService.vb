Imports System.Web
Imports InternetTicketing.Domain.Services

''' <summary>
''' Decides whether the current request may take the admin route around sales availability checks.
''' </summary>
Public Class SalesAvailabilitySecurityOverrideService
		Implements ISalesAvailabilitySecurityOverrideService

		'http://localhost/visPortal/visWebPayment.aspx?AdminWayAround=Y
		Private ReadOnly _request As HttpRequest
		Public Sub New(request As HttpRequest)
			_request = request
		End Sub

		Public Function IsAdminAccess() As Boolean Implements ISalesAvailabilitySecurityOverrideService.IsAdminAccess
			' Only a local request whose AdminWayAround value, looked up in any of the request's
			' collections, is exactly "Y" counts as admin access.
			Return _request.IsLocal AndAlso _request("AdminWayAround") = "Y"
		End Function
	End Class
