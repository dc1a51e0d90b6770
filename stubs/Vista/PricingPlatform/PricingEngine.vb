' Stand-in for the maker's Vista.PricingPlatform.PricingEngine library (not available here): only the types and members this site uses.
Imports Ninject.Modules

Namespace PricingPlatform.PricingEngine

    Public Interface IPricingPlatformConfigurationValidator
    End Interface

    Public Interface IPricingPlatformSettings
    End Interface

    Public Class DisabledPricingPlatformSettings
        Implements IPricingPlatformSettings
    End Class

    Public Class PricingPlatformConfigurationValidator
        Implements IPricingPlatformConfigurationValidator
    End Class

    ''' <summary>
    ''' The pricing engine's own bindings. With the disabled platform settings bound by the site,
    ''' the engine has nothing more to register.
    ''' </summary>
    Public Class PricingEngineDependencyModule
        Inherits NinjectModule

        Public Overrides Sub Load()
        End Sub
    End Class

End Namespace
