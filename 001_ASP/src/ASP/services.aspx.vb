' Page class for the services page that takes its behavior from the services base class, records
' its markup and code files as dependencies once per process, and raises the script timeout.
' Construction fills the shared dependency list, FrameworkInitialize sets the culture and attaches
' that list, and requests go straight to the base class.
Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class services_aspx
        Inherits Global.services

        Private Shared __initialized As Boolean
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            Me.AppRelativeVirtualPath = "~/services.aspx"
            ' Only the first instance builds the dependency list; later instances reuse the stored
            ' result.
            If Not __initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/services.aspx"
                dependencies(1) = "~/services.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' False stops handlers such as Page_Load being wired up by name.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As services_aspx)
            Me.InitializeCulture()
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 5381
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
