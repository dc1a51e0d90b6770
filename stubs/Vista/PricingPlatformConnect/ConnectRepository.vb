' Stand-in for the maker's VistaPricingPlatform.ConnectRepository library (not available here): only the types and members this site uses.
Imports Ninject.Modules

Namespace Global.VistaPricingPlatform.ConnectRepository

    ''' <summary>
    ''' The pricing engine's repositories over Connect. With the pricing platform disabled there are
    ''' none to register.
    ''' </summary>
    Public Class PricingEngineConnectRepositoryDependencyModule
        Inherits NinjectModule

        Public Overrides Sub Load()
        End Sub
    End Class

End Namespace
