' Adds UserSessionIdHttpModule to the request pipeline through the pre-application start
' attribute, before the application starts.
Imports System.Web
Imports Microsoft.Web.Infrastructure.DynamicModuleHelper
Imports InternetTicketing.Domain

<Assembly: PreApplicationStartMethod(GetType(UserSessionIdHttpModuleRegistrar), "Start")>

''' <summary>
''' Class for registering the UserSessionIdHttpModule.
''' </summary>
Public Class UserSessionIdHttpModuleRegistrar

    ''' <summary>
    ''' The attribute finds this method by the string "Start", so renaming it or making it
    ''' non-Shared stops the registration.
    ''' </summary>
    Public Shared Sub Start()
        DynamicModuleUtility.RegisterModule(GetType(UserSessionIdHttpModule))
    End Sub
End Class
