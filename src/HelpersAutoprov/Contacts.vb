' Serializes a contacts DataSet into indented UTF-8 XML bytes, with one Group element per group
' row and one ContactItem element per contact belonging to it. The caller names the group and
' contact tables, so the same exporter serves any DataSet holding those columns. Groups are
' written in ExternGUID order, and each group's contacts are found by matching their GroupGUID to
' the group's internal GUID and sorted by last name. PredefGroups decides which groups lose their
' Designation in the output.
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Public Class Contacts

    ''' <summary>
    ''' External GUIDs of the built-in groups; a group whose ExternGUID exactly equals one of these
    ''' strings is exported with an empty Designation.
    ''' </summary>
    Public Shared PredefGroups As String() = {"{00000000-0000-0000-0001-000000000001}", "{00000000-0000-0000-0001-000000000002}", "{00000000-0000-0000-0001-000000000003}", "{00000000-0000-0000-0001-000000000004}", "{00000000-0000-0000-0001-000000000005}", "{00000000-0000-0000-0001-000000000006}"}

    Public Class Export

        ''' <summary>
        ''' Both named tables must exist in contacts, since they are indexed directly and a missing
        ''' one fails before any XML is written.
        ''' </summary>
        Public Shared Function XML(ByVal contacts As DataSet, ByVal dmGroups As String, ByVal dmContacts As String) As Byte()
            Dim ms = New IO.MemoryStream()

            Dim xmlWriterSettings = New XmlWriterSettings()
            xmlWriterSettings.Indent = True
            xmlWriterSettings.Encoding = Text.Encoding.UTF8
            ' The Close call further down flushes the buffered XML into ms; without it ToArray
            ' would return an incomplete document.
            Dim writer = XmlWriter.Create(ms, xmlWriterSettings)
            With writer

                .WriteStartDocument()

                .WriteStartElement("Contacts")

                For Each row As DataRow In contacts.Tables(dmGroups).Select("", "ExternGUID ASC")

                    ' Contacts link to a group by its internal GUID, while the exported ID is the
                    ' ExternGUID; the quotes make the filter compare the GUID as a string.
                    Dim filter = String.Format("GroupGUID='{0}'", row("GUID"))
                    Dim rows() = contacts.Tables(dmContacts).Select(filter, "Lastname ASC")

                    .WriteStartElement("Group")
                    .WriteAttributeString("ID", row("ExternGUID"))
                    .WriteAttributeString("Persistent", row("Persistent"))
                    .WriteAttributeString("ReadOnly", row("ReadOnly"))
                    ' Expanded is 1 only when the group has at least one contact, e.g. three
                    ' matching rows give 1 and none gives 0.
                    .WriteAttributeString("Expanded", IIf(rows.Length = 0, 0, 1))
                    .WriteAttributeString("Designation", IIf(Array.IndexOf(HelpersAutoprov.Contacts.PredefGroups, row("ExternGUID")) < 0, row("Designation"), ""))

                    For Each rowContact In rows

                        .WriteStartElement("ContactItem")
                        .WriteAttributeString("ID", rowContact("ExternGUID"))
                        .WriteAttributeString("Persistent", rowContact("Persistent"))
                        .WriteAttributeString("ReadOnly", rowContact("ReadOnly"))
                        .WriteAttributeString("FirstName", rowContact("FirstName"))
                        .WriteAttributeString("LastName", rowContact("LastName"))
                        .WriteAttributeString("Company", rowContact("Company"))
                        .WriteAttributeString("Position", rowContact("Position"))
                        .WriteAttributeString("Email", rowContact("Email"))
                        .WriteAttributeString("WebSite", rowContact("WebSite"))
                        .WriteAttributeString("Street", rowContact("Street"))
                        .WriteAttributeString("Zip", rowContact("Zip"))
                        .WriteAttributeString("City", rowContact("City"))
                        .WriteAttributeString("Country", rowContact("Country"))
                        .WriteAttributeString("SDI", rowContact("SDI"))
                        .WriteAttributeString("Phone1", rowContact("Phone1"))
                        .WriteAttributeString("Phone2", rowContact("Phone2"))
                        .WriteAttributeString("Phone3", rowContact("Phone3"))
                        .WriteAttributeString("Phone4", rowContact("Phone4"))
                        ' Stored line breaks become the two characters backslash and n, so a
                        ' multi-line Remark fits in one attribute value.
                        .WriteAttributeString("Remark", Replace(rowContact("Remark"), Environment.NewLine, "\n"))

                        .WriteStartElement("BuddyInfo")
                        .WriteAttributeString("Entity", rowContact("Entity"))
                        ' Any negative AccountSlot is written as -99, e.g. -1 and -5 both export
                        ' as -99, while 0 and above pass through unchanged.
                        .WriteAttributeString("AccountSlot", IIf(rowContact("AccountSlot") < 0, -99, rowContact("AccountSlot")))
                        .WriteAttributeString("IsPresenceRelevant", rowContact("IsPresenceRelevant"))
                        .WriteEndElement()

                        .WriteEndElement()
                    Next


                    .WriteEndElement()
                Next

                .WriteEndElement()

                .WriteEndDocument()

                .Close()
            End With
            writer = Nothing

            Return ms.ToArray
        End Function

    End Class

End Class
End Namespace
