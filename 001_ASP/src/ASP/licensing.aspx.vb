Namespace ASP
    ''' <summary>
    ''' Page class served for ~/licensing.aspx, joined as services_aspx and license2_aspx are:
    ''' Page_Init runs once, through its Handles Me.Init, and is not bound again by its name.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class licensing_aspx
        Inherits Global.licenseRequest

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
