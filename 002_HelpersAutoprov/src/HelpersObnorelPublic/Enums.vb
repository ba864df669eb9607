' A namespace, not a class: as a class it would be ambiguous with HelpersAutoprov.Enums and
' AutoprovLibs.v2.Enums in files that import several of these libraries.
Namespace HelpersObnorelPublic.Enums

    ''' <summary>
    ''' Agent (editor user) roles, most privileged first: callers test agentType &lt;
    ''' MelvaRex_Admin for the super admin.
    ''' </summary>
    Public Enum AgentType
        MelvaRex_SuperAdmin = 1
        MelvaRex_Admin = 2
    End Enum

    Public Enum CheckInputType
        MD5
    End Enum

    Public Enum RandomType
        AlphaNumeric
    End Enum

End Namespace
