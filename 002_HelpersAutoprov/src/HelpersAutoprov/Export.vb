' Turns a contacts DataSet into indented UTF-8 XML and returns it as bytes. Each row of the groups
' table, sorted by ExternGUID, becomes a Group element. The contacts table rows whose GroupGUID
' equals that group's GUID become its ContactItem children, sorted by Lastname, and each of them
' has one BuddyInfo child. The caller passes both table names, and the whole document is built in
' a MemoryStream before the array is taken.
Imports System.IO
Imports System.Xml

Namespace HelpersAutoprov
Partial Public Class Contacts

#Region "EXPORT"
    Public Class Export
        Public Shared Function XML(ByVal contacts As DataSet, ByVal dmGroups As String, ByVal dmContacts As String) As Byte()

            Dim ms As New MemoryStream()
            Dim xs As New XmlWriterSettings()
            xs.Indent = True
            xs.Encoding = System.Text.Encoding.UTF8

            Dim xw As XmlWriter = XmlWriter.Create(ms, xs)
            With xw
                .WriteStartDocument()
                .WriteStartElement("Contacts")

                ' An empty filter keeps every group row, so Select only sorts here.
                For Each _drGroup As DataRow In contacts.Tables(dmGroups).Select("", "ExternGUID ASC")

                    ' Contacts are matched on the group's GUID column, while the ID written below
                    ' is its ExternGUID.
                    Dim _filter As String = _
                    String.Format("GroupGUID='{0}'", _drGroup("GUID"))

                    Dim _resultsContacts As DataRow() = contacts.Tables(dmContacts).Select(_filter, "Lastname ASC")

                    .WriteStartElement("Group")
                    .WriteAttributeString("ID", _drGroup("ExternGUID"))

                    .WriteAttributeString("Persistent", _drGroup("Persistent"))
                    .WriteAttributeString("ReadOnly", _drGroup("ReadOnly"))
                    ' Expanded is 1 when the group has at least one contact and 0 when it has
                    ' none, e.g. a group with three contacts gets 1.
                    .WriteAttributeString("Expanded", IIf(_resultsContacts.Length = 0, 0, 1))
                    ' Designation is written empty for the predefined groups listed in
                    ' Contacts.PredefGroups and kept for every other group.
                    .WriteAttributeString("Designation", IIf(Array.IndexOf(PredefGroups, _drGroup("ExternGUID")) < 0, _drGroup("Designation"), ""))

                    For Each _drContact As DataRow In _resultsContacts

                        .WriteStartElement("ContactItem")

                        .WriteAttributeString("ID", _drContact("ExternGUID"))

                        .WriteAttributeString("Persistent", _drContact("Persistent"))
                        .WriteAttributeString("ReadOnly", _drContact("ReadOnly"))

                        ' BEGIN CONTACT INFO
                        .WriteAttributeString("FirstName", _drContact("FirstName"))
                        .WriteAttributeString("LastName", _drContact("LastName"))
                        .WriteAttributeString("Company", _drContact("Company"))
                        .WriteAttributeString("Position", _drContact("Position"))
                        .WriteAttributeString("Email", _drContact("Email"))
                        .WriteAttributeString("WebSite", _drContact("WebSite"))
                        .WriteAttributeString("Street", _drContact("Street"))
                        .WriteAttributeString("Zip", _drContact("Zip"))
                        .WriteAttributeString("City", _drContact("City"))
                        .WriteAttributeString("Country", _drContact("Country"))
                        .WriteAttributeString("SDI", _drContact("SDI"))
                        .WriteAttributeString("Phone1", _drContact("Phone1"))
                        .WriteAttributeString("Phone2", _drContact("Phone2"))
                        .WriteAttributeString("Phone3", _drContact("Phone3"))
                        .WriteAttributeString("Phone4", _drContact("Phone4"))
                        ' VB string literals have no escapes, so line breaks in Remark become the
                        ' two characters backslash and n; e.g. "a", a line break and "b" is
                        ' written as a\nb.
                        .WriteAttributeString("Remark", Replace(_drContact("Remark"), System.Environment.NewLine, "\n"))
                        ' END CONTACT INFO

                        ' BEGIN BUDDY INFO
                        .WriteStartElement("BuddyInfo")
                        .WriteAttributeString("Entity", _drContact("Entity"))
                        ' Any negative AccountSlot is written as -99, e.g. -1 and -5 both become
                        ' -99, while 0 or 2 are written unchanged.
                        .WriteAttributeString("AccountSlot", IIf(_drContact("AccountSlot") < 0, -99, _drContact("AccountSlot")))
                        .WriteAttributeString("IsPresenceRelevant", _drContact("IsPresenceRelevant"))
                        .WriteEndElement()
                        ' END BUDDY INFO

                        .WriteEndElement()

                    Next

                    .WriteEndElement()
                Next
                .WriteEndElement()
                .WriteEndDocument()
                ' Close flushes the writer into ms, so the array must be taken only after this.
                .Close()
            End With

            Return ms.ToArray()
        End Function
    End Class
#End Region
End Class
End Namespace
