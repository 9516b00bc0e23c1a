' Stand-in for SharePoint. It is not SharePoint: it answers just what SPCollector asks of a
' SharePoint site, from plain folders, so the client can be run and tested on this machine.
'
' Data layout (data_folder is the stand-in program's data folder):
'   data_folder\<Library>\             a document library; each file in it is one item
'                                      (files whose name starts with "." are not items,
'                                      and subfolders are not listed)
'   data_folder\<Library>.fields.xml   the items' stored fields, kept beside the folder:
'
'     <Library>
'       <Item ID="1" File="report.docx">
'         <Field Name="Editor">1;#DEMO\alice</Field>
'         <Field Name="Approved">1</Field>
'         <Field Name="Category">Finance</Field>
'       </Item>
'     </Library>
'
'   A file with no Item yet gets the next free ID (highest ID in the file + 1) the first time
'   its library is listed, and the file is rewritten so the ID stays. Items whose file is gone
'   stay in the file, so their IDs are not handed out again. An item without an Editor field
'   shows "1;#SHAREPOINT\system". UpdateListItems writes its values here, and a Modified field
'   with the time of the update.
'
' Requests:
'   GET [/<site path>]/<Library>/<file>       the file's bytes (404 when there is none)
'   POST [/<site path>]/_vti_bin/lists.asmx   SOAP 1.1 GetListItems, GetListAndView and
'                                            UpdateListItems of the Lists web service
'
' Every site path shows the same libraries. FileRef and FileDirRef start with the site path
' the Lists call came in on, as SharePoint's do: "Docs/a.docx" at the root,
' "sites/demo/Docs/a.docx" for http://host/sites/demo/_vti_bin/lists.asmx.
'
' Lists are named by the library's folder name (any case) or by the GUID GetListAndView
' hands out, which is made from an MD5 of the lower-case name so it never changes. The CAML
' Where understands Eq, Neq, And and Or; Boolean values compare as true or false (1, -1,
' true, yes and y are true), other values as text without regard to case. No row limit (or
' 0) returns every item. The file-derived fields (FileRef, File_x0020_Size,
' Last_x0020_Modified and so on) come from the file itself, so an update leaves
' Last_x0020_Modified alone and only rewriting the file changes it.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Microsoft.VisualBasic

''' <summary>
''' Answers HTTP requests passed in by handle_request from plain folders. A path containing
''' lists.asmx goes to a SOAP dispatcher, which picks GetListItems, GetListAndView or
''' UpdateListItems by the first element of the Body; any other path is served as a library file.
''' Each Lists method runs under fields_lock. load_fields numbers new files in ordinal file-name
''' order and saves them before any row is built. get_item_values merges the file's facts with the
''' stored fields, and the recursive caml_matches filters those rows.
''' </summary>
Public Module sharepoint_stand_in

    Private Const soap_namespace As String = "http://schemas.microsoft.com/sharepoint/soap/"
    Private Const envelope_namespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const default_editor As String = "1;#SHAREPOINT\system"

    ' One request at a time reads or rewrites a fields file.
    Private ReadOnly fields_lock As New Object

    Public Sub handle_request(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String)
        Dim request_path As String

        request_path = ""
        Try
            request_path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
            If InStr(LCase(request_path), "/_vti_bin/lists.asmx") > 0 Then
                handle_lists_request(context, data_folder)
            Else
                handle_file_request(context, data_folder, request_path)
            End If
        Catch ex As Exception
            Console.WriteLine("sharepoint: " & request_path & " failed: " & ex.Message)
            Try
                send_text(context, 500, "Internal error: " & ex.Message)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

#Region "Files"
    ' GET [/<site path>]/<Library>/<file>: the file's bytes.
    Private Sub handle_file_request(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String, ByVal request_path As String)
        Dim parts() As String
        Dim library As String
        Dim file_name As String
        Dim file_path As String
        Dim file_bytes() As Byte

        ' The last two parts are the library and the file; anything before is the site path.
        parts = request_path.Trim("/"c).Split("/"c)
        ' Only GET is served, with any site path prefix accepted, a fixed octet-stream type and
        ' 404 for every other method. SharePoint also answers HEAD and sets the content type from
        ' the file's extension.
        If context.Request.HttpMethod <> "GET" Or parts.Length < 2 Then
            send_text(context, 404, "Not found")
            Exit Sub
        End If
        library = find_library(data_folder, parts(parts.Length - 2))
        file_name = parts(parts.Length - 1)
        If library = "" Or Not is_item_name(file_name) Then
            send_text(context, 404, "Not found")
            Exit Sub
        End If
        file_path = Path.Combine(Path.Combine(data_folder, library), file_name)
        If Not File.Exists(file_path) Then
            send_text(context, 404, "Not found")
            Exit Sub
        End If

        file_bytes = File.ReadAllBytes(file_path)
        Console.WriteLine("sharepoint: GET " & library & "/" & file_name & " (" & file_bytes.Length & " bytes)")
        send_bytes(context, 200, "application/octet-stream", file_bytes)
    End Sub

    Private Sub send_text(ByVal context As System.Net.HttpListenerContext, ByVal status As Integer, ByVal text As String)
        send_bytes(context, status, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes(text))
    End Sub
#End Region

#Region "Lists web service"
    Private Sub handle_lists_request(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String)
        Dim request_doc As New XmlDocument
        Dim method_node As XmlNode
        Dim method_name As String
        Dim list_name As String
        Dim library As String
        Dim site_path As String
        Dim reader As StreamReader

        If context.Request.HttpMethod <> "POST" Then
            send_text(context, 405, "The Lists web service stand-in answers SOAP 1.1 POST requests only.")
            Exit Sub
        End If

        Try
            ' "sites/demo/" for /sites/demo/_vti_bin/lists.asmx, "" at the root.
            site_path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
            site_path = site_path.Substring(0, InStr(LCase(site_path), "/_vti_bin/lists.asmx") - 1).Trim("/"c)
            If site_path <> "" Then
                site_path = site_path & "/"
            End If

            reader = New StreamReader(context.Request.InputStream, Encoding.UTF8)
            request_doc.XmlResolver = Nothing
            request_doc.LoadXml(reader.ReadToEnd())
            reader.Close()

            ' The method is the first element of soap:Body.
            method_node = Nothing
            For Each body_child As XmlNode In request_doc.DocumentElement.SelectNodes("*[local-name()='Body']/*")
                method_node = body_child
                Exit For
            Next
            If method_node Is Nothing Then
                Throw New Exception("The request has no SOAP body.")
            End If
            method_name = method_node.LocalName

            list_name = get_parameter(method_node, "listName")
            library = find_library(data_folder, list_name)
            Console.WriteLine("sharepoint: " & method_name & " " & list_name)
            If method_name <> "GetListItems" And method_name <> "GetListAndView" And method_name <> "UpdateListItems" Then
                Throw New Exception("The stand-in does not offer the method " & method_name & ".")
            End If
            If library = "" Then
                send_fault(context, "List does not exist." & vbCrLf & vbCrLf & "The page you selected contains a list that does not exist.  It may have been deleted by another user. (" & list_name & ")", "0x82000006")
                Exit Sub
            End If

            SyncLock fields_lock
                Select Case method_name
                    Case "GetListItems"
                        get_list_items(context, data_folder, site_path, library, method_node)
                    Case "GetListAndView"
                        get_list_and_view(context, data_folder, site_path, library, get_parameter(method_node, "viewName"))
                    Case "UpdateListItems"
                        update_list_items(context, data_folder, site_path, library, method_node)
                End Select
            End SyncLock
        Catch ex As Exception
            Console.WriteLine("sharepoint: fault: " & ex.Message)
            send_fault(context, ex.Message, "0x80004005")
        End Try
    End Sub

    Private Sub get_list_items(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String, ByVal site_path As String, ByVal library As String, ByVal method_node As XmlNode)
        Dim fields_doc As XmlDocument
        Dim where_node As XmlNode
        Dim row_limit As Integer
        Dim row_count As Integer
        Dim i As Integer
        Dim rows As New List(Of Dictionary(Of String, String))
        Dim item_values As Dictionary(Of String, String)
        Dim writer As XmlTextWriter
        Dim stream As MemoryStream

        where_node = Nothing
        ' Only the query's Where is read; OrderBy, viewFields, queryOptions and viewName are
        ' ignored. Rows therefore always come back in ID order with every field, whereas
        ' SharePoint sorts by OrderBy and returns only the view's or the requested fields.
        For Each query_node As XmlNode In method_node.SelectNodes("*[local-name()='query']//*[local-name()='Where']")
            where_node = query_node
            Exit For
        Next
        row_limit = 0
        Integer.TryParse(Trim(get_parameter(method_node, "rowLimit")), row_limit)

        ' A Where the stand-in cannot read is a fault even when the library is empty.
        If Not where_node Is Nothing Then
            caml_matches(where_node, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        End If

        fields_doc = load_fields(data_folder, library)
        For Each item_node As XmlNode In fields_doc.DocumentElement.SelectNodes("Item")
            item_values = get_item_values(data_folder, site_path, library, item_node)
            If Not item_values Is Nothing Then
                If where_node Is Nothing Then
                    rows.Add(item_values)
                ElseIf caml_matches(where_node, item_values) Then
                    rows.Add(item_values)
                End If
            End If
        Next
        ' Items come in ID order.
        rows.Sort(AddressOf compare_ids)
        row_count = rows.Count
        ' Without a rowLimit, SharePoint applies the default view's row limit and adds
        ' ListItemCollectionPositionNext to rs:data for paging. This stub returns all matching
        ' rows and never writes a paging position.
        If row_limit > 0 And row_count > row_limit Then
            row_count = row_limit
        End If

        stream = New MemoryStream
        writer = start_response(stream, "GetListItems")
        writer.WriteStartElement("listitems")
        writer.WriteAttributeString("xmlns", "s", Nothing, "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882")
        writer.WriteAttributeString("xmlns", "dt", Nothing, "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882")
        writer.WriteAttributeString("xmlns", "rs", Nothing, "urn:schemas-microsoft-com:rowset")
        writer.WriteAttributeString("xmlns", "z", Nothing, "#RowsetSchema")
        writer.WriteStartElement("rs", "data", "urn:schemas-microsoft-com:rowset")
        writer.WriteAttributeString("ItemCount", CStr(row_count))
        For i = 0 To row_count - 1
            write_row(writer, rows(i))
        Next
        writer.WriteEndElement()
        writer.WriteEndElement()
        end_response(context, writer, stream)
    End Sub

    Private Sub get_list_and_view(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String, ByVal site_path As String, ByVal library As String, ByVal view_name As String)
        Dim writer As XmlTextWriter
        Dim stream As MemoryStream
        Dim list_guid As String
        Dim item_count As Integer

        list_guid = name_guid(library)
        If Trim(view_name) = "" Then
            view_name = name_guid(library & "/Forms/AllItems.aspx")
        End If
        item_count = 0
        For Each file_path As String In Directory.GetFiles(Path.Combine(data_folder, library))
            If is_item_name(Path.GetFileName(file_path)) Then
                item_count = item_count + 1
            End If
        Next

        stream = New MemoryStream
        writer = start_response(stream, "GetListAndView")
        ' SharePoint returns the named view's own definition and many more List attributes. This
        ' stub writes fixed values (BaseType 1, ServerTemplate 101, "All Documents") and echoes
        ' back any viewName without checking that such a view exists.
        writer.WriteStartElement("ListAndView")
        writer.WriteStartElement("List")
        writer.WriteAttributeString("ID", list_guid)
        writer.WriteAttributeString("Name", list_guid)
        writer.WriteAttributeString("Title", library)
        writer.WriteAttributeString("BaseType", "1")
        writer.WriteAttributeString("ServerTemplate", "101")
        writer.WriteAttributeString("ItemCount", CStr(item_count))
        writer.WriteAttributeString("RootFolder", "/" & site_path & library)
        writer.WriteAttributeString("DefaultViewUrl", "/" & site_path & library & "/Forms/AllItems.aspx")
        writer.WriteEndElement()
        writer.WriteStartElement("View")
        writer.WriteAttributeString("Name", view_name)
        writer.WriteAttributeString("DefaultView", "TRUE")
        writer.WriteAttributeString("Type", "HTML")
        writer.WriteAttributeString("DisplayName", "All Documents")
        writer.WriteAttributeString("Url", "/" & site_path & library & "/Forms/AllItems.aspx")
        writer.WriteAttributeString("BaseViewID", "1")
        writer.WriteEndElement()
        writer.WriteEndElement()
        end_response(context, writer, stream)
    End Sub

    Private Sub update_list_items(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String, ByVal site_path As String, ByVal library As String, ByVal method_node As XmlNode)
        Dim fields_doc As XmlDocument
        Dim item_node As XmlNode
        Dim item_id As String
        Dim field_name As String
        Dim error_code As String
        Dim error_text As String
        Dim item_values As Dictionary(Of String, String)
        Dim writer As XmlTextWriter
        Dim stream As MemoryStream

        fields_doc = load_fields(data_folder, library)

        stream = New MemoryStream
        writer = start_response(stream, "UpdateListItems")
        writer.WriteStartElement("Results", soap_namespace)
        ' The Batch element's OnError setting is ignored, so every Method is tried and gets its
        ' own Result. SharePoint stops at the first failing Method when OnError is Return.
        For Each batch_method As XmlNode In method_node.SelectNodes("*[local-name()='updates']//*[local-name()='Method']")
            item_id = ""
            For Each batch_field As XmlNode In batch_method.SelectNodes("*[local-name()='Field']")
                If LCase(get_attribute(batch_field, "Name")) = "id" Then
                    item_id = Trim(batch_field.InnerText)
                End If
            Next
            item_node = Nothing
            If item_id <> "" And InStr(item_id, "'") = 0 Then
                item_node = fields_doc.DocumentElement.SelectSingleNode("Item[@ID='" & item_id & "']")
            End If
            item_values = Nothing
            If Not item_node Is Nothing Then
                item_values = get_item_values(data_folder, site_path, library, item_node)
            End If

            error_code = "0x00000000"
            error_text = ""
            ' SharePoint's Lists service also carries out New, Delete and Moderate. Here any Cmd
            ' other than Update gets an error Result and changes nothing.
            If get_attribute(batch_method, "Cmd") <> "Update" Then
                error_code = "0x80070057"
                error_text = "The stand-in carries out Cmd='Update' only."
            ElseIf item_values Is Nothing Then
                error_code = "0x81020016"
                error_text = "Item does not exist. It may have been deleted by another user."
            Else
                ' Fields that come from the file itself cannot be set.
                For Each batch_field As XmlNode In batch_method.SelectNodes("*[local-name()='Field']")
                    field_name = get_attribute(batch_field, "Name")
                    If field_name <> "" And Not is_file_field(field_name) Then
                        set_field(item_node, field_name, batch_field.InnerText)
                    End If
                Next
                ' Only Modified is stamped. SharePoint also sets Editor to the calling user and
                ' raises the item's version, while this stub keeps the stored Editor unless the
                ' batch sends one.
                set_field(item_node, "Modified", Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                item_values = get_item_values(data_folder, site_path, library, item_node)
            End If

            writer.WriteStartElement("Result")
            writer.WriteAttributeString("ID", get_attribute(batch_method, "ID") & "," & get_attribute(batch_method, "Cmd"))
            writer.WriteElementString("ErrorCode", error_code)
            If error_text <> "" Then
                writer.WriteElementString("ErrorText", error_text)
            Else
                writer.WriteElementString("ID", "")
                writer.WriteStartElement("z", "row", "#RowsetSchema")
                write_row_attributes(writer, item_values)
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        save_fields(data_folder, library, fields_doc)
        end_response(context, writer, stream)
    End Sub

    Private Function compare_ids(ByVal first_item As Dictionary(Of String, String), ByVal second_item As Dictionary(Of String, String)) As Integer
        Return CInt(Val(first_item("ID"))).CompareTo(CInt(Val(second_item("ID"))))
    End Function

    ' The text of a parameter element of the SOAP method, "" when it is absent.
    Private Function get_parameter(ByVal method_node As XmlNode, ByVal parameter_name As String) As String
        Dim parameter_node As XmlNode

        parameter_node = method_node.SelectSingleNode("*[local-name()='" & parameter_name & "']")
        If parameter_node Is Nothing Then
            Return ""
        End If
        Return parameter_node.InnerText
    End Function

    Private Function get_attribute(ByVal node As XmlNode, ByVal attribute_name As String) As String
        If node.Attributes Is Nothing Then
            Return ""
        End If
        If node.Attributes(attribute_name) Is Nothing Then
            Return ""
        End If
        Return node.Attributes(attribute_name).Value
    End Function
#End Region

#Region "SOAP envelope"
    ' Opens soap:Envelope, soap:Body, <Method>Response and <Method>Result. No indentation, so
    ' the result's child nodes are elements only.
    Private Function start_response(ByVal stream As MemoryStream, ByVal method_name As String) As XmlTextWriter
        Dim writer As XmlTextWriter

        writer = New XmlTextWriter(stream, New UTF8Encoding(False))
        writer.Formatting = Formatting.None
        writer.WriteStartDocument()
        writer.WriteStartElement("soap", "Envelope", envelope_namespace)
        writer.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
        writer.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
        writer.WriteStartElement("Body", envelope_namespace)
        writer.WriteStartElement(method_name & "Response", soap_namespace)
        writer.WriteStartElement(method_name & "Result", soap_namespace)
        Return writer
    End Function

    Private Sub end_response(ByVal context As System.Net.HttpListenerContext, ByVal writer As XmlTextWriter, ByVal stream As MemoryStream)
        writer.WriteEndDocument()
        writer.Flush()
        send_xml(context, 200, stream.ToArray())
    End Sub

    ' SharePoint's fault: soap:Server, with the message and an error code in the detail.
    Private Sub send_fault(ByVal context As System.Net.HttpListenerContext, ByVal message As String, ByVal error_code As String)
        Dim writer As XmlTextWriter
        Dim stream As MemoryStream

        stream = New MemoryStream
        writer = New XmlTextWriter(stream, New UTF8Encoding(False))
        writer.WriteStartDocument()
        writer.WriteStartElement("soap", "Envelope", envelope_namespace)
        writer.WriteStartElement("Body", envelope_namespace)
        writer.WriteStartElement("Fault", envelope_namespace)
        writer.WriteElementString("faultcode", "soap:Server")
        writer.WriteElementString("faultstring", message)
        writer.WriteStartElement("detail")
        writer.WriteElementString("errorstring", soap_namespace, message)
        writer.WriteElementString("errorcode", soap_namespace, error_code)
        writer.WriteEndDocument()
        writer.Flush()
        send_xml(context, 500, stream.ToArray())
    End Sub

    Private Sub send_xml(ByVal context As System.Net.HttpListenerContext, ByVal status As Integer, ByVal xml_bytes() As Byte)
        send_bytes(context, status, "text/xml; charset=utf-8", xml_bytes)
    End Sub
#End Region

#Region "Libraries and items"
    ' The library folder named by list_name (its name in any case, or its GUID), "" when none.
    Private Function find_library(ByVal data_folder As String, ByVal list_name As String) As String
        Dim library As String

        list_name = LCase(Trim(list_name))
        If list_name = "" Or Not Directory.Exists(data_folder) Then
            Return ""
        End If
        For Each folder As String In Directory.GetDirectories(data_folder)
            library = Path.GetFileName(folder)
            If LCase(library) = list_name Then
                Return library
            End If
            If LCase(name_guid(library)) = list_name Or LCase(name_guid(library)) = "{" & list_name & "}" Then
                Return library
            End If
        Next
        Return ""
    End Function

    ' A GUID that always comes out the same for a name: the MD5 of the lower-case name.
    Private Function name_guid(ByVal name As String) As String
        Dim md5 As Security.Cryptography.MD5
        Dim hash() As Byte

        md5 = Security.Cryptography.MD5.Create()
        hash = md5.ComputeHash(Encoding.UTF8.GetBytes(LCase(name)))
        Return "{" & UCase(New Guid(hash).ToString()) & "}"
    End Function

    Private Function is_item_name(ByVal file_name As String) As Boolean
        Return file_name <> "" And Not file_name.StartsWith(".") And file_name <> ".." And InStr(file_name, "\") = 0
    End Function

    Private Function is_file_field(ByVal field_name As String) As Boolean
        Select Case LCase(field_name)
            Case "id", "fileref", "fileleafref", "filedirref", "filesizedisplay", "file_x0020_size", "last_x0020_modified", "docicon", "modified"
                Return True
        End Select
        Return False
    End Function

    ' Loads data_folder\<Library>.fields.xml, gives every file without an Item the next free ID
    ' and saves the file when it added any.
    Private Function load_fields(ByVal data_folder As String, ByVal library As String) As XmlDocument
        Dim fields_doc As New XmlDocument
        Dim fields_file As String
        Dim next_id As Integer
        Dim item_id As Integer
        Dim file_name As String
        Dim added As Boolean
        Dim file_list() As String
        Dim item_node As XmlElement

        fields_file = Path.Combine(data_folder, library & ".fields.xml")
        fields_doc.XmlResolver = Nothing
        If File.Exists(fields_file) Then
            Try
                fields_doc.Load(fields_file)
            Catch ex As Exception
                Throw New Exception(fields_file & " cannot be read: " & ex.Message)
            End Try
        Else
            fields_doc.LoadXml("<Library/>")
        End If

        next_id = 1
        For Each existing_item As XmlNode In fields_doc.DocumentElement.SelectNodes("Item")
            If Integer.TryParse(get_attribute(existing_item, "ID"), item_id) Then
                If item_id >= next_id Then
                    next_id = item_id + 1
                End If
            End If
        Next

        added = False
        file_list = Directory.GetFiles(Path.Combine(data_folder, library))
        Array.Sort(file_list, StringComparer.Ordinal)
        For Each file_path As String In file_list
            file_name = Path.GetFileName(file_path)
            If is_item_name(file_name) And find_item(fields_doc, file_name) Is Nothing Then
                item_node = fields_doc.CreateElement("Item")
                item_node.SetAttribute("ID", CStr(next_id))
                item_node.SetAttribute("File", file_name)
                fields_doc.DocumentElement.AppendChild(item_node)
                next_id = next_id + 1
                added = True
            End If
        Next
        If added Then
            save_fields(data_folder, library, fields_doc)
        End If
        Return fields_doc
    End Function

    Private Function find_item(ByVal fields_doc As XmlDocument, ByVal file_name As String) As XmlNode
        For Each item_node As XmlNode In fields_doc.DocumentElement.SelectNodes("Item")
            If get_attribute(item_node, "File") = file_name Then
                Return item_node
            End If
        Next
        Return Nothing
    End Function

    Private Sub save_fields(ByVal data_folder As String, ByVal library As String, ByVal fields_doc As XmlDocument)
        Dim writer As XmlTextWriter

        writer = New XmlTextWriter(Path.Combine(data_folder, library & ".fields.xml"), New UTF8Encoding(False))
        writer.Formatting = Formatting.Indented
        writer.Indentation = 2
        fields_doc.Save(writer)
        writer.Close()
    End Sub

    Private Sub set_field(ByVal item_node As XmlNode, ByVal field_name As String, ByVal field_value As String)
        Dim field_node As XmlElement

        For Each existing_field As XmlNode In item_node.SelectNodes("Field")
            If LCase(XmlConvert.EncodeLocalName(get_attribute(existing_field, "Name"))) = LCase(XmlConvert.EncodeLocalName(field_name)) Then
                existing_field.InnerText = field_value
                Exit Sub
            End If
        Next
        field_node = item_node.OwnerDocument.CreateElement("Field")
        field_node.SetAttribute("Name", field_name)
        field_node.InnerText = field_value
        item_node.AppendChild(field_node)
    End Sub

    ' The item's fields by (encoded) name, without regard to case: first those taken from the
    ' file, then the stored ones. Values are plain ("report.docx", not "3;#report.docx").
    ' Nothing when the item's file is gone.
    Private Function get_item_values(ByVal data_folder As String, ByVal site_path As String, ByVal library As String, ByVal item_node As XmlNode) As Dictionary(Of String, String)
        Dim item_values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim file_name As String
        Dim file_info As FileInfo
        Dim last_modified As String

        file_name = get_attribute(item_node, "File")
        If Not is_item_name(file_name) Then
            Return Nothing
        End If
        file_info = New FileInfo(Path.Combine(Path.Combine(data_folder, library), file_name))
        If Not file_info.Exists Then
            Return Nothing
        End If
        last_modified = file_info.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)

        item_values("ID") = get_attribute(item_node, "ID")
        item_values("FileRef") = site_path & library & "/" & file_name
        item_values("FileLeafRef") = file_name
        item_values("FileDirRef") = site_path & library
        item_values("FileSizeDisplay") = CStr(file_info.Length)
        item_values("File_x0020_Size") = CStr(file_info.Length)
        item_values("Last_x0020_Modified") = last_modified
        item_values("Modified") = last_modified
        item_values("Editor") = default_editor
        item_values("DocIcon") = LCase(Replace(file_info.Extension, ".", ""))
        For Each field_node As XmlNode In item_node.SelectNodes("Field")
            ' Stored fields cannot stand in for the ones taken from the file, except Modified.
            If get_attribute(field_node, "Name") <> "" And (Not is_file_field(get_attribute(field_node, "Name")) Or LCase(get_attribute(field_node, "Name")) = "modified") Then
                item_values(XmlConvert.EncodeLocalName(get_attribute(field_node, "Name"))) = field_node.InnerText
            End If
        Next
        If InStr(item_values("Editor"), ";#") = 0 Then
            item_values("Editor") = "1;#" & item_values("Editor")
        End If
        Return item_values
    End Function

    Private Sub write_row(ByVal writer As XmlTextWriter, ByVal item_values As Dictionary(Of String, String))
        writer.WriteStartElement("z", "row", "#RowsetSchema")
        write_row_attributes(writer, item_values)
        writer.WriteEndElement()
    End Sub

    ' ows_ attributes as SharePoint writes them: lookups and file fields carry "ID;#".
    Private Sub write_row_attributes(ByVal writer As XmlTextWriter, ByVal item_values As Dictionary(Of String, String))
        Dim item_id As String

        item_id = item_values("ID")
        For Each field_name As String In item_values.Keys
            Select Case LCase(field_name)
                Case "fileref", "fileleafref", "filedirref", "file_x0020_size", "last_x0020_modified"
                    writer.WriteAttributeString("ows_" & field_name, item_id & ";#" & item_values(field_name))
                Case "docicon"
                    If item_values(field_name) <> "" Then
                        writer.WriteAttributeString("ows_" & field_name, item_values(field_name))
                    End If
                Case Else
                    writer.WriteAttributeString("ows_" & field_name, item_values(field_name))
            End Select
        Next
    End Sub
#End Region

#Region "CAML"
    ' Whether the item meets a CAML Where (or one of its operators).
    Private Function caml_matches(ByVal caml_node As XmlNode, ByVal item_values As Dictionary(Of String, String)) As Boolean
        Dim field_name As String
        Dim value_type As String
        Dim wanted As String
        Dim actual As String
        Dim equal As Boolean

        Select Case caml_node.LocalName
            Case "Where", "And"
                For Each child As XmlNode In caml_node.ChildNodes
                    If child.NodeType = XmlNodeType.Element Then
                        If Not caml_matches(child, item_values) Then
                            Return False
                        End If
                    End If
                Next
                Return True
            Case "Or"
                For Each child As XmlNode In caml_node.ChildNodes
                    If child.NodeType = XmlNodeType.Element Then
                        If caml_matches(child, item_values) Then
                            Return True
                        End If
                    End If
                Next
                Return False
            Case "Eq", "Neq"
                field_name = ""
                value_type = ""
                wanted = ""
                For Each child As XmlNode In caml_node.ChildNodes
                    If child.LocalName = "FieldRef" Then
                        field_name = get_attribute(child, "Name")
                    End If
                    If child.LocalName = "Value" Then
                        value_type = get_attribute(child, "Type")
                        wanted = child.InnerText
                    End If
                Next
                actual = ""
                If item_values.ContainsKey(field_name) Then
                    actual = item_values(field_name)
                End If
                If LCase(value_type) = "boolean" Then
                    equal = (is_true(actual) = is_true(wanted))
                Else
                    ' A lookup value "3;#Finance" matches "Finance" as well.
                    equal = (LCase(Trim(actual)) = LCase(Trim(wanted)))
                    If Not equal And InStr(actual, ";#") > 0 Then
                        equal = (LCase(Trim(actual.Substring(InStr(actual, ";#") + 1))) = LCase(Trim(wanted)))
                    End If
                End If
                If caml_node.LocalName = "Eq" Then
                    Return equal
                End If
                Return Not equal
        End Select
        Throw New Exception("The stand-in does not understand the CAML element <" & caml_node.Name & "> (it knows Where, And, Or, Eq and Neq).")
    End Function

    Private Function is_true(ByVal value As String) As Boolean
        Dim number As Double

        value = LCase(Trim(value))
        If value = "true" Or value = "yes" Or value = "y" Then
            Return True
        End If
        If Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
            Return number <> 0
        End If
        Return False
    End Function
#End Region

End Module
