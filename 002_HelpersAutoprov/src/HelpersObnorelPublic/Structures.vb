' A namespace, not a class: as a class it would be ambiguous with AutoprovLibs.v2.Structures in
' files that import both libraries.
Namespace HelpersObnorelPublic.Structures

    ''' <summary>One entry of an enumeration as data: its numeric value and its name.</summary>
    <Serializable>
    Public Class Enumm
        Public Property Value As Integer
        Public Property Name As String
    End Class

    ''' <summary>Settings of an SMTP server, used by EMail.SendMail.</summary>
    Public Class SMTP
        Public Property Host As String
        Public Property Port As Integer
        Public Property EnableSsl As Boolean
        Public Property Username As String
        Public Property Password As String
        Public Property FromAddress As String
        Public Property FromName As String

        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal enableSsl As Boolean, ByVal username As String, ByVal password As String, ByVal fromAddress As String, ByVal fromName As String)
            Me.Host = host
            Me.Port = port
            Me.EnableSsl = enableSsl
            Me.Username = username
            Me.Password = password
            Me.FromAddress = fromAddress
            Me.FromName = fromName
        End Sub
    End Class

End Namespace
