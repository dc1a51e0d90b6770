' Stand-in for the maker's Vista.ServiceLocation library (not available here): only the types and members this site uses.
Imports Ninject

Namespace ServiceLocation

    Public Interface IServiceLocationProvider
    End Interface

    ''' <summary>
    ''' The static entry point for code that cannot take its services through a constructor.
    ''' </summary>
    Public Class ServiceLocator
        Public Shared ReadOnly Property Current As IServiceLocationProvider

        Public Shared Sub SetLocationProvider(provider As IServiceLocationProvider)
            _Current = provider
        End Sub
    End Class

    ''' <summary>
    ''' Locates services in the given kernel.
    ''' </summary>
    Public Class NinjectServiceLocatorProvider
        Implements IServiceLocationProvider

        Public Sub New(kernel As IKernel)
            Me.Kernel = kernel
        End Sub

        Public ReadOnly Property Kernel As IKernel
    End Class

End Namespace
