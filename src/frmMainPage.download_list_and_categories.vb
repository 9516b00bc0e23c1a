' Keeps a per-source XML list of downloaded documents, and fills and reads a grid of category
' approval rows. The list file is named after the normalized source, with a File_List root and one
' File element per document carrying Document, Source, Modified_By, Date_Stamp and Document_Size.
' update_download_list rewrites that file with the matching entry replaced, and file_check reads
' the same file to decide whether a stored entry matches on every recorded field. Both derive the
' file name and Source value in the same way, so changing one without the other breaks matching.
' add_category_to_list fills grid columns by position, and get_document_status reads them back by
' index.
Option Explicit On

Imports System.Xml


Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Copies every File entry except the one for this document and source into a temporary file,
    ''' appends a fresh entry, saves the result over the list file and deletes the temporary file.
    ''' Afterwards the list holds exactly one entry for this pair.
    ''' </summary>
    Private Sub update_download_list(source, document, modified_by, date_stamp, document_size)
        ' Keeps only the text after the first "#": "abc#def" gives InStr 4, so Substring(4, 3) is
        ' "def". With no "#", InStr is 0 and the whole string is kept.
        modified_by = modified_by.ToString.Substring(InStr(modified_by, "#"), Len(modified_by) - InStr(modified_by, "#"))

        ' Lower-cases the source and turns it into a file name. For example, "HTTP:\Srv\Docs"
        ' becomes "http_srv_docs", so the list file is "http_srv_docs.xml". This normalized form
        ' is also what is stored in, and compared against, the Source attribute.
        source = Replace(LCase(source), "http:\", "http_")
        source = Replace(LCase(source), "https:\", "https_")
        source = Replace(LCase(source), "\", "_")

        Dim list_file As String = source & ".xml"
        Dim new_list_file As String = "new_" & source & ".xml"

        Dim attrib_value As String
        Dim x As Integer
        Dim attrib_name As String


        ' The root element is opened before the Try block, so the temporary file is well-formed
        ' even when reading the old list fails.
        Dim writer As XmlTextWriter = New XmlTextWriter(new_list_file, Nothing)
        writer.Indentation = 2
        writer.Formatting = Formatting.Indented
        writer.WriteStartDocument()
        writer.WriteStartElement("File_List")

        Try
            Dim doc As XmlDocument = New XmlDocument()
            doc.XmlResolver = Nothing
            doc.Load(list_file)

            Dim nodeList As XmlNodeList = doc.GetElementsByTagName("File")

            For Each node As XmlNode In nodeList
                Dim this_document As String = ""
                Dim this_source As String = ""
                Dim this_modified_by As String = ""
                Dim this_date_stamp As String = ""
                Dim this_document_size As String = ""

                ' Attribute names are matched case-insensitively, and any attribute that is absent
                ' stays "".
                For x = 0 To node.Attributes.Count - 1
                    attrib_name = node.Attributes.Item(x).Name
                    attrib_value = node.Attributes.Item(x).Value

                    If LCase(attrib_name) = "document" Then
                        this_document = attrib_value
                    End If
                    If LCase(attrib_name) = "source" Then
                        this_source = attrib_value
                    End If
                    If LCase(attrib_name) = "modified_by" Then
                        this_modified_by = attrib_value
                    End If
                    If LCase(attrib_name) = "date_stamp" Then
                        this_date_stamp = attrib_value
                    End If
                    If LCase(attrib_name) = "document_size" Then
                        this_document_size = attrib_value
                    End If
                Next

                ' Every existing entry for the same document and normalized source is dropped
                ' here, and only the new one is appended below.
                If this_document = document And this_source = source Then
                Else
                    ' Copied entries are rewritten with these five attribute names in this order,
                    ' and any other attributes are not carried over.
                    writer.WriteStartElement(node.Name)
                    writer.WriteAttributeString("Document", this_document)
                    writer.WriteAttributeString("Source", this_source)
                    writer.WriteAttributeString("Modified_By", this_modified_by)
                    writer.WriteAttributeString("Date_Stamp", this_date_stamp)
                    writer.WriteAttributeString("Document_Size", this_document_size)
                    writer.WriteEndElement()

                End If


            Next


        Catch ex As Exception
            ' A read failure, including a missing list file, is logged and not rethrown. Any
            ' entries already copied stay in the temporary file and are saved below.
            generic_functions.obreren_log(generic_functions.product_id + ", Update Download List", "Error(19):  " + ex.ToString)

        End Try
        writer.WriteEndElement()
        writer.Close()

        ' The writer must be closed before this load, or the temporary file is incomplete. When
        ' the list could not be read, as before the first download, it holds the new entry alone.
        Dim doc2 As XmlDocument = New XmlDocument()
        doc2.XmlResolver = Nothing
        doc2.Load(new_list_file)

        ' The new entry is appended after all copied entries.
        Dim elem1 As XmlElement = doc2.CreateElement("File")

        Dim attrib1 As XmlAttribute = doc2.CreateAttribute("Document")
        Dim attrib2 As XmlAttribute = doc2.CreateAttribute("Document_Size")
        Dim attrib3 As XmlAttribute = doc2.CreateAttribute("Source")
        Dim attrib4 As XmlAttribute = doc2.CreateAttribute("Modified_By")
        Dim attrib5 As XmlAttribute = doc2.CreateAttribute("Date_Stamp")

        attrib1.Value = document
        attrib2.Value = document_size
        attrib3.Value = source
        attrib4.Value = modified_by
        attrib5.Value = date_stamp

        elem1.SetAttributeNode(attrib1)
        elem1.SetAttributeNode(attrib2)
        elem1.SetAttributeNode(attrib3)
        elem1.SetAttributeNode(attrib4)
        elem1.SetAttributeNode(attrib5)

        doc2.DocumentElement.AppendChild(elem1)
        doc2.Save(list_file)

        ' The temporary file is removed only after the list file has been saved successfully.
        Kill(new_list_file)

    End Sub


    ''' <summary>
    ''' Returns -1 when the list file has an entry for this document and source whose modifier, date
    ''' stamp and size all equal the given ones. It returns 0 when there is no such entry, when the
    ''' entry differs, or when the file cannot be read.
    ''' </summary>
    Private Function file_check(source, document, modified_by, date_stamp, document_size)
        modified_by = modified_by.ToString.Substring(InStr(modified_by, "#"), Len(modified_by) - InStr(modified_by, "#"))

        source = Replace(LCase(source), "http:\", "http_")
        source = Replace(LCase(source), "https:\", "https_")
        source = Replace(LCase(source), "\", "_")

        Dim list_file As String = source & ".xml"


        Dim attrib_value As String
        Dim x As Integer
        Dim attrib_name As String
        Dim entry_found As Integer
        Dim up_to_date As Integer

        Try
            Dim doc As XmlDocument = New XmlDocument()
            doc.XmlResolver = Nothing
            doc.Load(list_file)

            Dim nodeList As XmlNodeList = doc.GetElementsByTagName("File")

            up_to_date = 0
            entry_found = 0


            For Each node As XmlNode In nodeList

                Dim this_document As String = ""
                Dim this_source As String = ""
                Dim this_modified_by As String = ""
                Dim this_date_stamp As String = ""
                Dim this_document_size As String = ""


                For x = 0 To node.Attributes.Count - 1
                    attrib_name = node.Attributes.Item(x).Name
                    attrib_value = node.Attributes.Item(x).Value

                    If LCase(attrib_name) = "document" Then
                        this_document = attrib_value
                    End If
                    If LCase(attrib_name) = "source" Then
                        this_source = attrib_value
                    End If
                    If LCase(attrib_name) = "modified_by" Then
                        this_modified_by = attrib_value
                    End If

                    If LCase(attrib_name) = "date_stamp" Then
                        this_date_stamp = attrib_value
                    End If
                    If LCase(attrib_name) = "document_size" Then
                        this_document_size = attrib_value
                    End If

                    ' This test runs after each attribute is read, so an entry is compared only
                    ' once all five values are non-empty. An entry with any empty attribute never
                    ' matches.
                    If this_document <> "" And this_source <> "" And this_modified_by <> "" And this_date_stamp <> "" And this_document_size <> "" Then

                        If this_document = document And this_source = source Then
                            ' For example, same document and source but a Document_Size of "100"
                            ' against "120" leaves up_to_date at 0 while still marking the entry
                            ' as found.
                            If this_modified_by <> modified_by Or this_date_stamp <> date_stamp Or this_document_size <> document_size Then
                            Else
                                up_to_date = -1
                            End If
                            entry_found = -1
                            Exit For

                        End If
                    End If
                Next

                ' The search stops at the first entry matching document and source, even if that
                ' entry is stale, so later duplicates are never examined.
                If entry_found = -1 Then
                    Exit For
                End If

            Next

        Catch ex As Exception
            generic_functions.obreren_log(generic_functions.product_id + ", File Check", "Error(20):  " + ex.ToString)

        End Try


        file_check = up_to_date

    End Function


    ''' <summary>
    ''' Maps a category to a status by reading its grid row. Column 3 set gives "PENDING CATEGORY
    ''' REVIEW". Otherwise column 0 set gives "PENDING APPROVAL", and unset gives "READY".
    ''' </summary>
    Private Function get_document_status(category)
        Dim x As Integer
        Dim y As Integer

        Dim temp As Object


        ' Rows are scanned in order, and the first row whose column 1 equals the category decides
        ' the result.
        For x = 0 To i_category_approval_list.RowCount - 1

            If i_category_approval_list.Rows.Item(x).Cells(1).Value = category Then
                y = -1

                If i_category_approval_list.Rows.Item(x).Cells(3).Value = False Then
                    If i_category_approval_list.Rows.Item(x).Cells(0).Value = True Then
                        Return "PENDING APPROVAL"
                    Else
                        Return "READY"
                    End If


                Else
                    Return "PENDING CATEGORY REVIEW"
                End If

            End If

        Next

        ' y is still 0 only when no row matched, which yields "ERROR".
        If y = 0 Then
            get_document_status = "ERROR"
        Else
            get_document_status = temp
        End If

    End Function

    ''' <summary>
    ''' Builds one grid row with four cells in fixed order: a required checkbox, the category, the
    ''' email address and a pending-review checkbox. get_document_status depends on this order
    ''' through columns 0, 1 and 3.
    ''' </summary>
    Private Sub add_category_to_list(required, category, email_address, pending_review)
        Dim objRow As New DataGridViewRow
        Dim objCell As DataGridViewCell


        objCell = New DataGridViewCheckBoxCell
        ' Any value other than "Yes" leaves the box unchecked.
        If required = "Yes" Then
            objCell.Value = True
        Else
            objCell.Value = False
        End If
        objRow.Cells.Add(objCell)

        objCell = New DataGridViewTextBoxCell
        objCell.Value = category
        objRow.Cells.Add(objCell)

        objCell = New DataGridViewTextBoxCell
        objCell.Value = email_address
        objRow.Cells.Add(objCell)

        objCell = New DataGridViewCheckBoxCell
        If pending_review = "Yes" Then
            objCell.Value = True
            ' The category email is created before the row is added to the grid, so
            ' create_category_email runs while this category is not yet in
            ' i_category_approval_list.
            create_category_email(category)
        Else
            objCell.Value = False
        End If
        objRow.Cells.Add(objCell)


        i_category_approval_list.Rows.Add(objRow)

    End Sub

End Class
