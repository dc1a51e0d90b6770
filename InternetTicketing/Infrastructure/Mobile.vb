Namespace Infrastructure.Mobile

    ''' <summary>
    ''' One installation of the site, named after the virtual directory it runs in.
    ''' </summary>
    Public Class VistaWebInstance
        Public Property Name As String
        Public Property ApplicationVirtualPath As String
    End Class

    Public Class WebConfigVistaWebInstanceProvider

        ''' <summary>
        ''' The name is appSetting VistaWebInstanceName when set, else the last segment of the
        ''' virtual path ("Default" at the site root).
        ''' </summary>
        Public Function GetCurrentInstance(applicationVirtualPath As String) As VistaWebInstance
            Dim name = ConfigurationManager.AppSettings("VistaWebInstanceName")
            If String.IsNullOrEmpty(name) Then name = If(applicationVirtualPath, "").Trim("/"c).Split("/"c).Last()
            If name = "" Then name = "Default"
            Return New VistaWebInstance With {.Name = name, .ApplicationVirtualPath = applicationVirtualPath}
        End Function
    End Class

End Namespace
