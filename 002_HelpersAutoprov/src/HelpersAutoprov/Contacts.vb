' Holds the group IDs that the XML export counts as predefined; groups with one of these IDs get
' an empty Designation.
Namespace HelpersAutoprov
Public Class Contacts

    Public Shared PredefGroups As String() = New String() { _
    "{00000000-0000-0000-0001-000000000001}", _
    "{00000000-0000-0000-0001-000000000002}", _
    "{00000000-0000-0000-0001-000000000003}", _
    "{00000000-0000-0000-0001-000000000004}", _
    "{00000000-0000-0000-0001-000000000005}", _
    "{00000000-0000-0000-0001-000000000006}"}
End Class
End Namespace
