' Copies documents from SharePoint document libraries into a local target folder, each with a
' companion XML metadata file. Two queries through webdata give the target folder and the profile
' folders with their site ids; each folder's control file has Profile nodes naming a site, list,
' category, credentials, up to two filters and metadata columns. Items returned are compared with
' their transfer history to pick ADD, UPDATE or no action; picked items with an icon are
' downloaded and described, and filter fields are reset where a reset value is given. Fields
' declared elsewhere, such as column_list, category and the filter values, carry each profile's
' settings between steps.
Imports System.IO
Imports System.Xml

Partial Public Class frmMainPage
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes no arguments and returns nothing; all input comes from two webdata queries, the
    ''' control files and form controls such as i_target_folder, i_site_id and
    ''' i_category_approval_list. Failures inside the folder loop are logged through
    ''' generic_functions.obreren_log with tags Error(4) to Error(11); some Catch blocks fall back
    ''' to a default value, others end the item, profile or folder they wrap.
    ''' </summary>
    Private Sub process_documents()
        Dim nbr_extension As String
        Dim destination_file As String
        Dim approval_email_address As String = ""
        Dim credential_name As String = ""
        Dim document_removal_flag As String = ""
        Dim item_id As String = ""
        Dim document_icon As String = String.Empty
        Dim credential_domain As String = ""
        Dim item_last_modified As String
        ' match_found, new_category_added, pending_review and pending_file use 0 for false and -1
        ' for true. match_found is reused for three searches: the category grid, the pending-file
        ' scan and the column lookup, each setting it to 0 first.
        Dim match_found As Integer
        Dim item_source_name As String
        Dim item_size As String
        Dim source_file_path As String
        ' The four mdp_source values and mdp_file_name are passed to check_file_history for each
        ' library row and then compared with that row; nothing in this method clears them between
        ' rows.
        Dim mdp_source_date As String = ""
        Dim mdp_source_editor As String = ""
        Dim mdp_source_size As String = ""
        Dim mdp_last_sent_path As String = ""
        Dim list_id As String = ""
        Dim file_name As String = ""
        Dim credential_id As String = ""
        Dim mdp_file_name As String = ""
        Dim credential_pass As String = ""
        ' new_category_added and pending_review are zeroed once before the folder loop and only
        ' ever set to -1, so they accumulate over all folders and profiles; only the closing
        ' message boxes read them.
        Dim new_category_added As Integer
        Dim pending_review As Integer
        Dim site_id As String = ""
        Dim sql As String
        Dim check_size As String = ""
        ' work_value is scratch text: the control file name to look for, then the name prefix of
        ' an existing file in the pending check, then the Content of each Meta element.
        Dim work_value As String
        ' filter_value first holds the Where clause of the library query and later the Update
        ' methods of the reset batch; each use assigns it fresh, with an empty string when no
        ' filter or reset applies.
        Dim filter_value As String = ""
        Dim site_url As String = ""
        Dim credential_value As String = ""
        Dim view_guid As String = ""
        Dim view_name As String = ""
        ' separator is rebuilt before each Split: "#" to strip the id prefix from ows_FileRef,
        ' then "/" to break the site URL into its parts.
        Dim separator() As Char

        '****  Begin HTTP File Pick Up Section

        sql = "SELECT *,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
        sql = sql & "from mdp_client_folder "
        sql = sql & "where site_id = '[SID]' "
        sql = sql & "and folder_type = 'DOCUMENT' "
        ' Apostrophes are doubled so a machine or user name containing one stays inside the quoted
        ' SQL literal; for example ab'c is sent as ab''c. The second query does the same.
        sql = sql & "and computer_id = '" & Replace(System.Environment.MachineName, "'", "''") & "' "
        sql = sql & "and security_id = '" & Replace(System.Environment.UserName, "'", "''") & "' "
        sql = sql & "and client_application = 'SPC' "
        ' Whatever random_and_for_query returns is appended after a final "and", so it has to be a
        ' complete condition on its own.
        sql = sql & "and " & random_and_for_query()
        ' The query text reaches the dialog only through webdata_sql, and its results are read
        ' back from webdata_rowcnt and webdata_fields after ShowDialog returns, so the assignment
        ' must come first.
        webdata_sql = sql
        webdata.ShowDialog()
        ' Clearing target_folder first means an empty result leaves it "", and then the file scan
        ' is skipped in every profile folder while remove_no_category_files still runs.
        target_folder = ""
        If webdata_rowcnt > 0 Then
            ' Rows of webdata_fields are read from index 1 here, and only that row's folder column
            ' is kept.
            target_folder = webdata_fields(1, get_column_id("folder"))
        End If
        ' The second query lists the distinct PROFILE folders of this computer and user under
        ' client application SPCA, each row carrying the folder and the site id it belongs to.
        sql = "SELECT DISTINCT site_id, computer_id, security_id, folder, client_application, folder_type,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
        sql = sql & "from mdp_client_folder "
        sql = sql & "where site_id = '[SID]'"
        sql = sql & "and computer_id = '" & Replace(System.Environment.MachineName, "'", "''") & "' "
        sql = sql & "and security_id = '" & Replace(System.Environment.UserName, "'", "''") & "' "
        sql = sql & "and client_application = 'SPCA' "
        sql = sql & "and folder_type = 'PROFILE' "
        sql = sql & "and " & random_and_for_query()
        webdata_sql = sql
        webdata.ShowDialog()

        ' Everything after this, including the closing messages and save_setup, runs only when the
        ' profile query returned at least one row.
        If webdata_rowcnt > 0 Then

            ' The array has webdata_rowcnt rows, but only the first webdata_rowcnt - 1 are filled.
            ' With three rows returned, result rows 1 and 2 go to slots 0 and 1.
            Dim folder_array(webdata_rowcnt - 1, 2) As Object
            ' last_folder is the last filled slot; with one row returned it is -1 and the folder
            ' loop below does not run.
            Dim last_folder As Integer = webdata_rowcnt - 2

            'Process the remaining webdata rows to create multiple mdp category processing outside of the initial category scan.
            For i = 1 To webdata_rowcnt - 1
                ' Column 0 takes the folder path and column 1 the site id of the same result row,
                ' keeping each folder paired with its site.
                folder_array(i - 1, 0) = webdata_fields(i, get_column_id("folder"))
                folder_array(i - 1, 1) = webdata_fields(i, get_column_id("site_id"))
            Next

            pending_review = 0
            new_category_added = 0

            'Process the remainder of the webdata records (one for each category folder).
            For k = 0 To last_folder

                ' profile_folder is not a local, so the folder of the last iteration stays set
                ' after the loop. The two values feed remove_no_category_files, the control file
                ' name, check_file_history and add_file_history.
                profile_folder = folder_array(k, 0)
                site_id = folder_array(k, 1)

                'Remove SPCollector files that do not have a corresponding category value in the control file.
                remove_no_category_files(profile_folder, site_id)

                ' The target folder comes from the first query; without it no control file is read
                ' in any profile folder.
                If target_folder <> "" Then
                    Try
                        ' Every file in the folder is checked by name. The match is containment,
                        ' not equality: for site id S1 and user u1 the text is mdpspca_s1_u1.xml,
                        ' and a file called old_mdpspca_s1_u1.xml.bak also contains it and is
                        ' loaded as a control file.
                        For Each target_file As String In Directory.GetFiles(profile_folder)

                            'Find the control file from the correct site id.
                            work_value = LCase("mdpspca_" & site_id & "_" & System.Environment.UserName & ".xml")
                            ' Both the file name and work_value are lowercased, so the case of the
                            ' site id and the user name does not matter.
                            If InStr(LCase(Path.GetFileName(target_file)), work_value) > 0 Then

                                ' A fresh XmlDocument is built for each matching control file;
                                ' only the settings fields outside this method carry over from one
                                ' file to the next.
                                Dim profile_doc As New XmlDocument()
                                Dim profile_list As XmlNodeList
                                Dim profile_node As XmlNode

                                ' With XmlResolver set to Nothing, Load does not fetch external
                                ' DTDs or entities that the control file refers to.
                                profile_doc.XmlResolver = Nothing
                                ' The path is rebuilt from profile_folder and the file name, which
                                ' points at the same file as target_file. A file that is not
                                ' well-formed XML makes Load throw, and the folder-level Catch
                                ' logs it as Error(11) and skips the rest of that folder.
                                profile_doc.Load(profile_folder & "\" & Path.GetFileName(target_file))

                                'Extract node list corresponding to raw data
                                profile_list = profile_doc.GetElementsByTagName("Profile")

                                'Loop through each profile node and read its settings.
                                For Each profile_node In profile_list
                                    ' column_count holds the index of the last filled row of
                                    ' column_list, so -1 means no Column element yet; every later
                                    ' loop over columns runs from 0 to column_count and does
                                    ' nothing at -1.
                                    column_count = -1
                                    ' The settings an element may leave out are cleared for
                                    ' each Profile node, so none is kept from the previous node
                                    ' or from the previous run.
                                    approval_email_address = ""
                                    view_name = ""
                                    view_guid = ""
                                    document_removal_flag = ""
                                    credential_type = ""
                                    credential_domain = ""
                                    credential_id = ""
                                    credential_pass = ""
                                    filter_name_1 = ""
                                    filter_operator_1 = ""
                                    filter_value_1 = ""
                                    filter_type_1 = ""
                                    filter_reset_1 = ""
                                    filter_name_2 = ""
                                    filter_operator_2 = ""
                                    filter_value_2 = ""
                                    filter_type_2 = ""
                                    filter_reset_2 = ""
                                    ' Site, List, Category and Source are not cleared before this
                                    ' loop, so a Profile node that leaves one of them out keeps
                                    ' the value read from the node before it. Children with other
                                    ' names, including comments, match no branch and are ignored.
                                    For i = 0 To profile_node.ChildNodes.Count - 1
                                        ' site_url is the base of the Lists service URL and
                                        ' supplies the scheme and host of every download URL.
                                        If profile_node.ChildNodes.Item(i).Name = "Site" Then
                                            site_url = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        ' list_id is passed as the list argument of both
                                        ' GetListItems calls and of GetListAndView, whose answer
                                        ' gives the list name for the reset update.
                                        If profile_node.ChildNodes.Item(i).Name = "List" Then
                                            list_id = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        ' category drives the approval grid lookup,
                                        ' create_category_email, both history calls, the document
                                        ' status and the Category element of each metadata file.
                                        If profile_node.ChildNodes.Item(i).Name = "Category" Then
                                            category = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        If profile_node.ChildNodes.Item(i).Name = "Approval_Email_Address" Then
                                            ' Whether it is empty decides the first and third
                                            ' arguments when a new category is added below.
                                            approval_email_address = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        If profile_node.ChildNodes.Item(i).Name = "Source" Then
                                            source = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        If profile_node.ChildNodes.Item(i).Name = "View_Name" Then
                                            view_name = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        ' view_guid is sent as the view of the first GetListItems
                                        ' call; the per-item query later uses the view name
                                        ' returned by GetListAndView instead.
                                        If profile_node.ChildNodes.Item(i).Name = "View_GUID" Then
                                            view_guid = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        If profile_node.ChildNodes.Item(i).Name = "Document_Removal" Then
                                            document_removal_flag = profile_node.ChildNodes.Item(i).InnerText
                                        End If
                                        ' Elements whose settings sit in attributes are handled
                                        ' here; the If chain above covers elements whose value is
                                        ' their inner text.
                                        Select Case profile_node.ChildNodes.Item(i).Name
                                            Case "Credentials"
                                                ' credential_name and credential_value are scratch
                                                ' variables reused by every attribute loop in this
                                                ' Select, including Filter1, Filter2 and Column, so
                                                ' they hold whichever attribute was read last.
                                                For ii = 0 To profile_node.ChildNodes.Item(i).Attributes.Count - 1
                                                    credential_name = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Name
                                                    credential_value = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Value
                                                    ' Attribute names in this loop and the Filter loops
                                                    ' are matched with =, exactly as written; the Type
                                                    ' value itself is compared with LCase against
                                                    ' "custom" when credentials are built.
                                                    If credential_name = "Type" Then
                                                        credential_type = credential_value
                                                    End If
                                                    If credential_name = "Domain" Then
                                                        credential_domain = credential_value
                                                    End If
                                                    If credential_name = "User_ID" Then
                                                        ' User_ID and User_Password are stored encrypted and
                                                        ' decrypted with the shared RijndaelSimple settings,
                                                        ' the same ones passed to Encrypt when the metadata
                                                        ' file is written. If Decrypt throws, the exception
                                                        ' reaches the folder-level Catch and is logged as
                                                        ' Error(11).
                                                        credential_id = RijndaelSimple.Decrypt(credential_value, _
                                                         RijndaelSimple.passPhrase, _
                                                         RijndaelSimple.saltValue, _
                                                         RijndaelSimple.hashAlgorithm, _
                                                         RijndaelSimple.passwordIterations, _
                                                         RijndaelSimple.initVector, _
                                                         RijndaelSimple.keySize)
                                                    End If
                                                    If credential_name = "User_Password" Then
                                                        credential_pass = RijndaelSimple.Decrypt(credential_value, _
                                                         RijndaelSimple.passPhrase, _
                                                         RijndaelSimple.saltValue, _
                                                         RijndaelSimple.hashAlgorithm, _
                                                         RijndaelSimple.passwordIterations, _
                                                         RijndaelSimple.initVector, _
                                                         RijndaelSimple.keySize)
                                                    End If
                                                Next
                                            ' Filter1 gives the field name (Column), the
                                            ' comparison (Operator), the value to match
                                            ' (Column_Value), the Value Type (Column_Type) and the
                                            ' value written back after processing (Reset_Value).
                                            Case "Filter1"
                                                For ii = 0 To profile_node.ChildNodes.Item(i).Attributes.Count - 1
                                                    credential_name = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Name
                                                    credential_value = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Value
                                                    If credential_name = "Column" Then
                                                        filter_name_1 = credential_value
                                                    End If
                                                    If credential_name = "Operator" Then
                                                        filter_operator_1 = credential_value
                                                    End If
                                                    If credential_name = "Column_Value" Then
                                                        filter_value_1 = credential_value
                                                    End If
                                                    If credential_name = "Column_Type" Then
                                                        filter_type_1 = credential_value
                                                    End If
                                                    If credential_name = "Reset_Value" Then
                                                        filter_reset_1 = credential_value
                                                    End If
                                                Next
                                            ' Filter2 has the same attributes but is only used
                                            ' when Filter1 names a column; on its own it affects
                                            ' neither the query nor the reset.
                                            Case "Filter2"
                                                For ii = 0 To profile_node.ChildNodes.Item(i).Attributes.Count - 1
                                                    credential_name = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Name
                                                    credential_value = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Value
                                                    If credential_name = "Column" Then
                                                        filter_name_2 = credential_value
                                                    End If
                                                    If credential_name = "Operator" Then
                                                        filter_operator_2 = credential_value
                                                    End If
                                                    If credential_name = "Column_Value" Then
                                                        filter_value_2 = credential_value
                                                    End If
                                                    If credential_name = "Column_Type" Then
                                                        filter_type_2 = credential_value
                                                    End If
                                                    If credential_name = "Reset_Value" Then
                                                        filter_reset_2 = credential_value
                                                    End If
                                                Next
                                            Case "Column"
                                                ' The counter moves before the attributes are read,
                                                ' so a Column element without DisplayName,
                                                ' StaticName or Type still takes a row of
                                                ' column_list and keeps what that row held before.
                                                ' If there are more Column elements than column_list
                                                ' has rows, the assignment throws and is logged as
                                                ' Error(11).
                                                column_count = column_count + 1
                                                For ii = 0 To profile_node.ChildNodes.Item(i).Attributes.Count - 1
                                                    credential_name = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Name
                                                    credential_value = profile_node.ChildNodes.Item(i).Attributes.Item(ii).Value
                                                    ' Column attribute names are compared after LCase,
                                                    ' so DisplayName, displayname and DISPLAYNAME are
                                                    ' all accepted.
                                                    If LCase(credential_name) = "displayname" Then
                                                        ' column_list row layout: 0 display name, 1 static
                                                        ' name, 2 type, and 3 the current item's value,
                                                        ' filled per library row from the ows_ attributes.
                                                        column_list(column_count, 0) = credential_value
                                                    End If
                                                    If LCase(credential_name) = "staticname" Then
                                                        column_list(column_count, 1) = credential_value
                                                    End If
                                                    If LCase(credential_name) = "type" Then
                                                        column_list(column_count, 2) = credential_value
                                                    End If
                                                Next
                                        End Select

                                    Next

                                    'Determine whether the category is already in the approval list.
                                    match_found = 0
                                    ' The scan stops at the first row matching the category,
                                    ' so rows after it are not checked for the pending flag.
                                    For j = 0 To i_category_approval_list.RowCount - 1
                                        ' Cells(3) holding True marks a row as pending review; any
                                        ' such row up to and including the match sets
                                        ' pending_review, which only chooses the closing message.
                                        If i_category_approval_list.Rows(j).Cells(3).Value = True Then
                                            pending_review = -1
                                        End If
                                        ' Cells(1) holds the category; equality with the profile's
                                        ' category means the category is already known and nothing
                                        ' is added.
                                        If i_category_approval_list.Rows(j).Cells(1).Value = category Then
                                            match_found = -1
                                            Exit For
                                        End If
                                    Next

                                    ' A category missing from the grid is registered here; the
                                    ' flag set below raises the PENDING REVIEW message at the end.
                                    If match_found = 0 Then
                                        If approval_email_address <> "" Then
                                            add_category_to_list("Yes", category, approval_email_address, "Yes")
                                        Else
                                            add_category_to_list("No", category, "", "Yes")
                                        End If
                                        ' create_category_email runs for every newly added
                                        ' category, whether or not an approval address was given.
                                        create_category_email(category)
                                        new_category_added = -1
                                    End If

                                    'Get a list of all files from the document library.
                                    Try
                                        ' This Try spans the library query and every row; an
                                        ' exception not caught closer in is logged as Error(10)
                                        ' and ends the rows of this Profile node, after which the
                                        ' removal check below still runs.
                                        Dim list_items As XmlNode
                                        Dim my_query As XmlNode
                                        Dim query_options As XmlNode
                                        Dim myList As WSLists.Lists
                                        Dim id_query As String

                                        ' id_query starts empty and is rebuilt for each downloaded
                                        ' item to select that item by ID.
                                        id_query = ""
                                        myList = New WSLists.Lists
                                        ' PreAuthenticate lets later requests from this proxy
                                        ' carry the credentials without waiting for a new
                                        ' challenge.
                                        myList.PreAuthenticate = True
                                        ' Only a Credentials Type of custom, in any case, uses the
                                        ' decrypted user, password and domain; anything else,
                                        ' including an empty type, runs with the process's default
                                        ' credentials. The same rule is repeated for the download
                                        ' and for each later service call.
                                        If LCase(credential_type) = "custom" Then
                                            myList.Credentials = New System.Net.NetworkCredential(credential_id, credential_pass, credential_domain)
                                        Else
                                            myList.Credentials = System.Net.CredentialCache.DefaultCredentials
                                        End If
                                        ' The service path is appended to the Site text unchanged;
                                        ' a Site ending in a slash gives a double slash here.
                                        myList.Url = site_url & "/_vti_bin/lists.asmx"

                                        ' Both are declared before the query Try so they exist
                                        ' after it; if the query fails, the reader is still
                                        ' Nothing when ReadXml gets it.
                                        Dim myXmlTextReader As XmlTextReader = Nothing
                                        Dim my_dataset As DataSet = Nothing

                                        Try
                                            'Create the Query and QueryOptions parameters as XmlNodes.
                                            Dim doc As New XmlDocument()
                                            ' The Query element is created with an empty namespace
                                            ' and filled from filter_value below.
                                            my_query = doc.CreateNode(XmlNodeType.Element, "Query", "")

                                            ' Only the words equal and not equal, in any case, are
                                            ' translated to the element names Eq and Neq; any
                                            ' other operator text, such as Gt or Contains, is used
                                            ' directly as the element name.
                                            If LCase(filter_operator_1) = "equal" Then
                                                filter_operator_1 = "Eq"
                                            End If
                                            If LCase(filter_operator_1) = "not equal" Then
                                                filter_operator_1 = "Neq"
                                            End If
                                            If LCase(filter_operator_2) = "equal" Then
                                                filter_operator_2 = "Eq"
                                            End If
                                            If LCase(filter_operator_2) = "not equal" Then
                                                filter_operator_2 = "Neq"
                                            End If

                                            ' Yes/no values become the numeric text of Int(True)
                                            ' or Int(False), so "y" or "yes" becomes "1" and
                                            ' "n" or "no" becomes "0". Other values pass through
                                            ' unchanged, and a second pass leaves converted
                                            ' values alone.
                                            If filter_type_1 = "Boolean" Then
                                                If LCase(filter_value_1) = "y" Then
                                                    filter_value_1 = Int(True)
                                                End If
                                                If LCase(filter_value_1) = "yes" Then
                                                    filter_value_1 = Int(True)
                                                End If
                                                If LCase(filter_value_1) = "n" Then
                                                    filter_value_1 = Int(False)
                                                End If
                                                If LCase(filter_value_1) = "no" Then
                                                    filter_value_1 = Int(False)
                                                End If
                                            End If
                                            If filter_type_2 = "Boolean" Then
                                                If LCase(filter_value_2) = "y" Then
                                                    filter_value_2 = Int(True)
                                                End If
                                                If LCase(filter_value_2) = "yes" Then
                                                    filter_value_2 = Int(True)
                                                End If
                                                If LCase(filter_value_2) = "n" Then
                                                    filter_value_2 = Int(False)
                                                End If
                                                If LCase(filter_value_2) = "no" Then
                                                    filter_value_2 = Int(False)
                                                End If
                                            End If

                                            ' For Filter1 with Column Approved, Operator equal,
                                            ' Column_Type Boolean and Column_Value yes, the
                                            ' single-filter branch yields <Where><Eq><FieldRef
                                            ' Name='Approved' /><Value
                                            ' Type='Boolean'>1</Value></Eq></Where>, apart from
                                            ' the spaces added for layout.
                                            If filter_name_1 <> "" Then
                                                ' With both filters named, the two comparisons sit
                                                ' inside one And, so an item must satisfy both.
                                                If filter_name_2 <> "" Then
                                                    filter_value = "<Where>"
                                                    filter_value = filter_value & "  <And>"
                                                    filter_value = filter_value & "    <" & filter_operator_1 & ">"
                                                    ' Names and values are inserted as text, so the
                                                    ' whole string must still be well-formed XML when it
                                                    ' is assigned to InnerXml.
                                                    filter_value = filter_value & "      <FieldRef Name='" & filter_name_1 & "' /><Value Type='" & filter_type_1 & "'>" & filter_value_1 & "</Value>"
                                                    filter_value = filter_value & "    </" & filter_operator_1 & ">"
                                                    filter_value = filter_value & "    <" & filter_operator_2 & ">"
                                                    filter_value = filter_value & "      <FieldRef Name='" & filter_name_2 & "' /><Value Type='" & filter_type_2 & "'>" & filter_value_2 & "</Value>"
                                                    filter_value = filter_value & "    </" & filter_operator_2 & ">"
                                                    filter_value = filter_value & "  </And>"
                                                    filter_value = filter_value & "</Where>"
                                                Else
                                                    filter_value = "<Where>"
                                                    filter_value = filter_value & "  <" & filter_operator_1 & ">"
                                                    filter_value = filter_value & "    <FieldRef Name='" & filter_name_1 & "' /><Value Type='" & filter_type_1 & "'>" & filter_value_1 & "</Value>"
                                                    filter_value = filter_value & "  </" & filter_operator_1 & ">"
                                                    filter_value = filter_value & "</Where>"
                                                End If
                                            Else
                                                ' Without Filter1 the query is sent with no Where
                                                ' clause of its own.
                                                filter_value = ""
                                            End If


                                            my_query.InnerXml = filter_value

                                            query_options = doc.CreateElement("QueryOptions")
                                            ' IncludeAttachmentUrls asks for attachment URLs in
                                            ' the result, and ViewAttributes Scope='Recursive'
                                            ' includes items inside folders of the library.
                                            query_options.InnerXml = "<IncludeAttachmentUrls>True</IncludeAttachmentUrls><ViewAttributes Scope='Recursive' />"

                                            ' The call passes list_id as the list, view_guid as
                                            ' the view, no ViewFields, no row limit and an empty
                                            ' web id.
                                            list_items = myList.GetListItems(list_id, view_guid, my_query, Nothing, Nothing, query_options, String.Empty)

                                            ' The returned node is reparsed from its OuterXml as
                                            ' an element fragment so that DataSet.ReadXml can turn
                                            ' its z:row elements into a table.
                                            myXmlTextReader = New XmlTextReader(list_items.OuterXml, XmlNodeType.Element, Nothing)
                                        Catch ex As Exception
                                            ' A failed query is logged and not rethrown; control
                                            ' still reaches ReadXml with myXmlTextReader left as
                                            ' Nothing.
                                            generic_functions.obreren_log(product_id & ", Process Documents", "Error(4):  " & ex.ToString)
                                        End Try

                                        ' Read Xml through a dataset
                                        my_dataset = New DataSet()
                                        ' ReadXml infers tables from element names, so item rows
                                        ' land in a table named row whose columns are the ows_
                                        ' attributes the service returned.
                                        my_dataset.ReadXml(myXmlTextReader)

                                        ' With no items returned there is no row table, and the
                                        ' whole row loop is skipped.
                                        If Not (my_dataset.Tables("row") Is Nothing) Then

                                            For Each myrow As DataRow In my_dataset.Tables("row").Rows

                                                ' Column values of the previous item are cleared so
                                                ' a field missing from this item's answer is written
                                                ' as empty rather than carried over.
                                                For i = 0 To column_count
                                                    column_list(i, 3) = ""
                                                Next

                                                ' ows_FileRef has the form id;#path, and only the
                                                ' text between the first and second # is kept. For
                                                ' 12;#Docs/a.docx this gives Docs/a.docx.
                                                separator = New Char() {"#"c}
                                                file_name = myrow.Item("ows_FileRef").ToString()
                                                file_name = file_name.Split(separator)(1)
                                                separator = New Char() {"/"c}
                                                ' Split on / gives the scheme with its colon at
                                                ' index 0, an empty string at index 1 and the host
                                                ' at index 2, so the result is scheme, //, host, /
                                                ' and the library path; any path after the host in
                                                ' Site is dropped. This URL is the key for
                                                ' check_file_history and both history writes.
                                                file_name = site_url.Split(separator)(0) & "//" & site_url.Split(separator)(2) & "/" & file_name

                                                'Look up the transfer history of the file.
                                                check_file_history(site_id, file_name, mdp_file_name, mdp_source_size, mdp_source_date, mdp_source_editor, mdp_last_sent_path)

                                                Try
                                                    ' ows_FileSizeDisplay has the form id;#size. InStr
                                                    ' gives the 1-based position of #, which is also the
                                                    ' 0-based index just after it, so 3;#20480 becomes
                                                    ' 20480; without a # InStr is 0 and the whole text
                                                    ' is kept.
                                                    item_size = myrow.Item("ows_FileSizeDisplay")
                                                    item_size = item_size.Substring(InStr(item_size, "#"))
                                                Catch ex As Exception
                                                    generic_functions.obreren_log(product_id & ", Process Documents", "Error(5):  " & ex.ToString)
                                                    ' A missing size column throws here and the size is
                                                    ' recorded as N/A instead, which keeps the row
                                                    ' going.
                                                    generic_functions.obreren_log(product_id & ", Process Documents", "File Size:  N/A")
                                                    item_size = "N/A"
                                                End Try

                                                ' Unlike the size, the modified date and editor have
                                                ' no Try of their own; a missing column ends this
                                                ' profile's rows through Error(10).
                                                item_last_modified = myrow.Item("ows_last modified")
                                                item_last_modified = item_last_modified.Substring(InStr(item_last_modified, "#"))
                                                item_source_name = myrow.Item("ows_editor")
                                                item_source_name = item_source_name.Substring(InStr(item_source_name, "#"))
                                                item_source_name = item_source_name.Substring(InStr(item_source_name, "\"))
                                                ' source_file_path is the folder part of the item
                                                ' URL; a folder different from the one in history,
                                                ' as after a move, makes the item an UPDATE.
                                                source_file_path = Path.GetDirectoryName(file_name)

                                                'Compare the library item with the history to determine how to process the file.
                                                Dim pending_file As Integer = 0
                                                Dim file_status As String = ""
                                                ' ADD is chosen whenever any one of the four history
                                                ' values is empty, treating the item as never sent;
                                                ' all four must be present for the comparison.
                                                If mdp_source_size <> "" And mdp_source_date <> "" And mdp_source_editor <> "" And mdp_last_sent_path <> "" Then

                                                    Try
                                                        check_size = myrow.Item("ows_FileSizeDisplay")
                                                        check_size = check_size.Substring(InStr(check_size, "#"))
                                                    Catch ex As Exception
                                                        generic_functions.obreren_log(product_id & ", Process Documents", "Error(6):  " & ex.ToString)
                                                        generic_functions.obreren_log(product_id & ", Process Documents", "File Size:  N/A")
                                                        check_size = "N/A"
                                                    End Try

                                                    ' The checks run size, date, editor, folder, and the
                                                    ' first difference makes an UPDATE. For example,
                                                    ' equal size with a changed modified date is an
                                                    ' UPDATE, while all four equal leaves pending_file
                                                    ' at 0.
                                                    If mdp_source_size = check_size Then
                                                        If mdp_source_date = item_last_modified Then
                                                            If mdp_source_editor = item_source_name Then
                                                                If LCase(mdp_last_sent_path) <> LCase(source_file_path) Then
                                                                    pending_file = -1
                                                                    file_status = "UPDATE"
                                                                End If
                                                            Else
                                                                pending_file = -1
                                                                file_status = "UPDATE"
                                                            End If
                                                        Else
                                                            pending_file = -1
                                                            file_status = "UPDATE"
                                                        End If
                                                    Else
                                                        pending_file = -1
                                                        file_status = "UPDATE"
                                                    End If
                                                Else
                                                    ' For an ADD the local name is made later from a
                                                    ' fresh random suffix; for an UPDATE it is the name
                                                    ' kept in history.
                                                    pending_file = -1
                                                    file_status = "ADD"
                                                End If

                                                If pending_file = -1 Then

                                                    ' Both ADD and UPDATE first look for an earlier copy
                                                    ' of the same item still in the target folder, and a
                                                    ' second copy for the same library file is not
                                                    ' written while one is there.
                                                    match_found = 0
                                                    ' For an existing file "a@S1-4021.docx", work_value
                                                    ' becomes "a@S1-": the text up to and including the
                                                    ' last "-". It is pending for the library file "a.docx".
                                                    For Each existing_file As String In Directory.GetFiles(i_target_folder.Text)
                                                        work_value = Path.GetFileNameWithoutExtension(existing_file)
                                                        ' InStrRev returns the 1-based position of the last
                                                        ' -, used as the length so the - is kept; a name
                                                        ' without - gives 0 and an empty prefix that never
                                                        ' matches.
                                                        work_value = work_value.Substring(0, InStrRev(work_value, "-"))
                                                        ' The expected prefix uses the library file name and
                                                        ' i_site_id.Text, and the extensions must also be
                                                        ' equal, compared exactly as written.
                                                        If work_value = Path.GetFileNameWithoutExtension(file_name) & "@" & i_site_id.Text & "-" And Path.GetExtension(file_name) = Path.GetExtension(existing_file) Then
                                                            match_found = -1
                                                            Exit For
                                                        End If
                                                    Next

                                                    If match_found = 0 Then
                                                        If file_status = "UPDATE" Then

                                                            ' An UPDATE writes over the local file named in
                                                            ' history, so its name and metadata file name stay
                                                            ' the same as on the first delivery.
                                                            destination_file = i_target_folder.Text & "\" & mdp_file_name

                                                        Else
                                                            Dim random_nbr As Integer

                                                            'Add an extension to the name to handle multiple files with the same name.
                                                            random_nbr = RandomClass.Next(99999)
                                                            ' nbr_extension keeps this suffix for the rest of
                                                            ' the item, where it rebuilds the same local name
                                                            ' for the metadata file, its File_Name element and
                                                            ' its Title fallback.
                                                            nbr_extension = "@" & i_site_id.Text & "-" & random_nbr

                                                            ' For a.docx with site S1 and draw 4021 this gives
                                                            ' the target folder followed by a@S1-4021.docx.
                                                            destination_file = i_target_folder.Text & "\" & Path.GetFileNameWithoutExtension(file_name) & nbr_extension & Path.GetExtension(file_name)
                                                            ' Dir returns an empty string when no file has that
                                                            ' name, so new suffixes are drawn until the name is
                                                            ' free.
                                                            Do Until Dir(destination_file) = ""
                                                                random_nbr = RandomClass.Next(99999)
                                                                nbr_extension = "@" & i_site_id.Text & "-" & random_nbr
                                                                destination_file = i_target_folder.Text & "\" & Path.GetFileNameWithoutExtension(file_name) & nbr_extension & Path.GetExtension(file_name)
                                                            Loop

                                                        End If

                                                    Else
                                                        ' Command() is empty only when the program was
                                                        ' started without command-line arguments, so the
                                                        ' message box appears only in interactive runs. The
                                                        ' same rule applies at the end. The item is left as it
                                                        ' is, to be collected once the pending file is gone.
                                                        pending_file = 0
                                                        If Command() = "" Then
                                                            MsgBox("This file cannot be processed.  There is a pending transaction for the same file name (" & Path.GetFileName(file_name) & ").", MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, "Pending File Transaction")
                                                        End If
                                                    End If

                                                Else
                                                    ' Clearing file_status marks an item whose size,
                                                    ' date, editor and folder all match history; the
                                                    ' ElseIf at the end uses this to reset its filter
                                                    ' field without downloading.
                                                    file_status = ""
                                                End If

                                                If pending_file = -1 Then
                                                    ' The icon is cleared for each row so a failed read
                                                    ' below cannot leave the previous row's icon in
                                                    ' place.
                                                    document_icon = String.Empty

                                                    Try
                                                        ' ows_DocIcon is read as a column of the row table;
                                                        ' if the column is missing, the read throws and the
                                                        ' icon stays empty.
                                                        document_icon = myrow.Item("ows_DocIcon").ToString()
                                                    Catch ex As Exception
                                                        generic_functions.obreren_log(product_id & ", Process Documents", "Error(7):  " & ex.ToString)
                                                        document_icon = String.Empty
                                                    End Try
                                                    Console.WriteLine(file_name)

                                                    ' Only rows with an icon value are downloaded,
                                                    ' recorded and described; the empty Else at the end
                                                    ' of this block covers the rest.
                                                    If document_icon.Length > 0 Then

                                                        ' item_id is the list item's ID and is used both to
                                                        ' fetch the item again and to address it in the
                                                        ' reset batch.
                                                        item_id = myrow.Item("ows_ID").ToString()

                                                        ' file_name is the absolute URL built from the site
                                                        ' and ows_FileRef; for an http or https URL Create
                                                        ' returns an HttpWebRequest.
                                                        Dim request As System.Net.HttpWebRequest = _
                                                        System.Net.HttpWebRequest.Create(file_name)
                                                        ' The download uses the same credential rule as the
                                                        ' list query.
                                                        If LCase(credential_type) = "custom" Then
                                                            request.Credentials = New System.Net.NetworkCredential(credential_id, credential_pass, credential_domain)
                                                        Else
                                                            request.Credentials = System.Net.CredentialCache.DefaultCredentials
                                                        End If

                                                        ' Throws a WebException if the file does not exist.
                                                        Dim response As System.Net.HttpWebResponse = request.GetResponse()

                                                        ' A failure in GetResponse just above, or in getting
                                                        ' the stream here, skips history, metadata and
                                                        ' reset, and Error(10) ends this profile's remaining
                                                        ' rows.
                                                        Dim file_stream As Stream = response.GetResponseStream()
                                                        ' Buffer used to read the data from the file.
                                                        Dim buffer_vals(100000) As [Byte]

                                                        ' FileMode.Create replaces an existing file, which
                                                        ' for an UPDATE overwrites the earlier copy at the
                                                        ' name from history.
                                                        Dim myFSWrite As New FileStream(destination_file, FileMode.Create, FileAccess.Write)
                                                        Dim bytes_read As Integer
                                                        'Read results
                                                        Try
                                                            ' Data is copied in chunks of at most 10000 bytes;
                                                            ' Read may return fewer, and only bytes_read bytes
                                                            ' of each chunk are written.
                                                            While (True)
                                                                ' Read the chunk of the web response into the buffer.
                                                                bytes_read = file_stream.Read(buffer_vals, 0, 10000)

                                                                ' If the response is equal to 0 you have reached the end of the file.
                                                                If (bytes_read <= 0) Then
                                                                    Exit While
                                                                End If
                                                                myFSWrite.Write(buffer_vals, 0, bytes_read)

                                                            End While
                                                        Finally
                                                            ' Finally closes both streams even when reading or
                                                            ' writing throws; the exception still propagates to
                                                            ' Error(10), and whatever was already written stays
                                                            ' on disk.
                                                            file_stream.Close()
                                                            myFSWrite.Close()
                                                        End Try

                                                        If file_status = "ADD" Then
                                                            ' The history entry is written once the download
                                                            ' is complete, so a failed one is tried again.
                                                            add_file_history(site_id, profile_folder, file_name, destination_file, category, item_size, item_last_modified, item_source_name)
                                                            generic_functions.obreren_log("Document Processing", "File Add Request, File:  " & destination_file)
                                                        End If

                                                        If file_status = "UPDATE" Then
                                                            ' update_file_history is keyed by the same item URL
                                                            ' and records the new local path, size and date.
                                                            update_file_history(file_name, destination_file, category, item_size, item_last_modified)
                                                            generic_functions.obreren_log("Document Processing", "File Update Request, File:  " & destination_file)
                                                        End If

                                                        ' A separate proxy is used to read the single item
                                                        ' again, with the same credential rule.
                                                        Dim myList1 As WSLists.Lists
                                                        myList1 = New WSLists.Lists
                                                        If LCase(credential_type) = "custom" Then
                                                            myList1.Credentials = New System.Net.NetworkCredential(credential_id, credential_pass, credential_domain)
                                                        Else
                                                            myList1.Credentials = System.Net.CredentialCache.DefaultCredentials
                                                        End If
                                                        myList1.Url = site_url & "/_vti_bin/Lists.asmx"

                                                        'Retrieve ListName and ViewName
                                                        Try
                                                            Dim my_list_and_view As XmlNode
                                                            Dim my_list_name As String
                                                            Dim my_view_name As String

                                                            ' GetListAndView with an empty view name answers
                                                            ' with the list as its first child and a view as its
                                                            ' second, and the Name attribute of each is read.
                                                            my_list_and_view = myList1.GetListAndView(list_id, "")
                                                            my_list_name = my_list_and_view.ChildNodes(0).Attributes("Name").Value
                                                            my_view_name = my_list_and_view.ChildNodes(1).Attributes("Name").Value

                                                            Dim rowLimit As String
                                                            Dim query As XmlElement
                                                            Dim viewFields As XmlElement
                                                            Dim queryOptions As XmlElement
                                                            Dim rowList As XmlNode
                                                            Dim myDoc As XmlDocument
                                                            rowLimit = "99"

                                                            myDoc = New XmlDocument()

                                                            query = myDoc.CreateElement("Query")
                                                            viewFields = myDoc.CreateElement("ViewFields")
                                                            queryOptions = myDoc.CreateElement("QueryOptions")

                                                            ' For item 12 the query is <Where><Eq><FieldRef
                                                            ' Name='ID' /><Value
                                                            ' Type='Text'>12</Value></Eq></Where> followed by an
                                                            ' OrderBy on ID.
                                                            id_query = "<Where><Eq><FieldRef Name='ID' /><Value Type='Text'>" & item_id & "</Value></Eq></Where>"
                                                            id_query = id_query & "<OrderBy><FieldRef Name='ID'/></OrderBy>"

                                                            query.InnerXml = id_query

                                                            viewFields.InnerXml = ""

                                                            queryOptions.InnerXml = "<ViewAttributes Scope='Recursive' />"

                                                            ' This call uses the view name from GetListAndView
                                                            ' rather than view_guid, with ViewAttributes
                                                            ' Scope='Recursive' so an item inside a folder is
                                                            ' still found.
                                                            rowList = myList1.GetListItems(list_id, _
                                                                                          my_view_name, _
                                                                                          query, _
                                                                                          viewFields, _
                                                                                          rowLimit, _
                                                                                          queryOptions, _
                                                                                          Nothing)

                                                            ' The answer is walked by element name: only rs:data
                                                            ' children and, inside them, z:row elements are
                                                            ' read; other nodes are skipped.
                                                            For Each myrow1 As XmlNode In rowList

                                                                If myrow1.Name = "rs:data" Then
                                                                    For j = 0 To myrow1.ChildNodes.Count - 1
                                                                        If myrow1.ChildNodes(j).Name = "z:row" Then
                                                                            For Each myrow2 As XmlAttribute In myrow1.ChildNodes(j).Attributes
                                                                                ' Spaces in field names appear as _x0020_ in the
                                                                                ' attribute names, so these compare against
                                                                                ' ows_last_x0020_modified and ows_file_x0020_size
                                                                                ' after LCase.
                                                                                If LCase(myrow2.Name) = "ows_last_x0020_modified" Then
                                                                                    item_last_modified = myrow2.Value
                                                                                    item_last_modified = item_last_modified.Substring(InStr(item_last_modified, "#"))
                                                                                End If
                                                                                If LCase(myrow2.Name) = "ows_file_x0020_size" Then
                                                                                    item_size = myrow2.Value
                                                                                    item_size = item_size.Substring(InStr(item_size, "#"))
                                                                                End If
                                                                                If LCase(myrow2.Name) = "ows_editor" Then
                                                                                    item_source_name = myrow2.Value
                                                                                    item_source_name = item_source_name.Substring(InStr(item_source_name, "\"))
                                                                                End If
                                                                                If LCase(myrow2.Name) = "ows_filedirref" Then
                                                                                    source_file_path = myrow2.Value
                                                                                    source_file_path = source_file_path.Substring(InStr(source_file_path, "#"))
                                                                                End If
                                                                                ' Each attribute is matched against the static names
                                                                                ' from the profile, so StaticName Approved matches
                                                                                ' ows_Approved. The raw value, including any id;#
                                                                                ' prefix, is stored in slot 3 and trimmed when the
                                                                                ' Meta element is written.
                                                                                match_found = 0
                                                                                For column = 0 To column_count
                                                                                    If LCase(myrow2.Name) = "ows_" & LCase(column_list(column, 1)) Then
                                                                                        column_list(column, 3) = myrow2.Value
                                                                                        match_found = -1
                                                                                        Exit For
                                                                                    End If
                                                                                Next

                                                                            Next
                                                                        End If
                                                                    Next

                                                                End If
                                                            Next

                                                            'Create the meta data file.
                                                            Dim filewriter As XmlTextWriter
                                                            ' The metadata file takes the data file's full name
                                                            ' plus .xml, for example a@S1-4021.docx.xml.
                                                            Dim filename As String
                                                            If file_status = "UPDATE" Then
                                                                filename = destination_file & ".xml"
                                                            Else
                                                                ' For an ADD the name is rebuilt from nbr_extension
                                                                ' under target_folder, the folder from the first
                                                                ' query, whereas the data file went under
                                                                ' i_target_folder.Text.
                                                                filename = target_folder & "\" & Path.GetFileNameWithoutExtension(file_name) & nbr_extension & Path.GetExtension(file_name) & ".xml"
                                                            End If
                                                            ' The constructor creates or overwrites the file;
                                                            ' passing Nothing for the encoding writes UTF-8.
                                                            filewriter = New XmlTextWriter(filename, Nothing)

                                                            'Start with a root element. All other elements will be 
                                                            ' children of root.
                                                            filewriter.Indentation = 2
                                                            filewriter.Formatting = Formatting.Indented
                                                            filewriter.WriteStartDocument()
                                                            filewriter.WriteStartElement("Document")

                                                            ' Write base app
                                                            filewriter.WriteElementString("Application", "SPC")

                                                            ' Write the site id
                                                            filewriter.WriteElementString("Site_ID", i_site_id.Text)

                                                            ' Write the user id login credentials that the integration point should use to publish the content.
                                                            Dim encrypt_id As String
                                                            ' The account written here is the form's
                                                            ' i_account_id and i_account_password, not the
                                                            ' profile's Credentials, encrypted with the same
                                                            ' RijndaelSimple settings used to decrypt the
                                                            ' profile.
                                                            encrypt_id = i_account_id.Text
                                                            encrypt_id = RijndaelSimple.Encrypt(encrypt_id, _
                                                                 RijndaelSimple.passPhrase, _
                                                                 RijndaelSimple.saltValue, _
                                                                 RijndaelSimple.hashAlgorithm, _
                                                                 RijndaelSimple.passwordIterations, _
                                                                 RijndaelSimple.initVector, _
                                                                 RijndaelSimple.keySize)

                                                            filewriter.WriteElementString("User_ID", encrypt_id)

                                                            ' Write the user password that the integration point should use to publish the content.
                                                            Dim encrypt_pass As String
                                                            encrypt_pass = i_account_password.Text
                                                            encrypt_pass = RijndaelSimple.Encrypt(encrypt_pass, _
                                                                 RijndaelSimple.passPhrase, _
                                                                 RijndaelSimple.saltValue, _
                                                                 RijndaelSimple.hashAlgorithm, _
                                                                 RijndaelSimple.passwordIterations, _
                                                                 RijndaelSimple.initVector, _
                                                                 RijndaelSimple.keySize)

                                                            filewriter.WriteElementString("User_Password", encrypt_pass)

                                                            ' Write the document status.
                                                            filewriter.WriteElementString("Status", get_document_status(category))

                                                            ' The approval address comes from the first grid row
                                                            ' whose category matches; when none matches, no
                                                            ' Approval_Email_Address element is written.
                                                            For iy = 0 To i_category_approval_list.RowCount - 1
                                                                If (i_category_approval_list.Rows(iy).Cells(1).Value = category) Then
                                                                    filewriter.WriteElementString("Approval_Email_Address", i_category_approval_list.Rows(iy).Cells(2).Value)
                                                                    Exit For
                                                                End If
                                                            Next

                                                            ' File_Name is always the bare local name of the
                                                            ' data file, the same name the metadata file is
                                                            ' built from.
                                                            If file_status = "UPDATE" Then
                                                                filewriter.WriteElementString("File_Name", mdp_file_name)
                                                            Else
                                                                filewriter.WriteElementString("File_Name", Path.GetFileNameWithoutExtension(file_name) & nbr_extension & Path.GetExtension(file_name))
                                                            End If
                                                            ' Source is the folder part of the item URL,
                                                            ' computed the same way as source_file_path.
                                                            filewriter.WriteElementString("Source", Path.GetDirectoryName(file_name))
                                                            filewriter.WriteElementString("Category", category)
                                                            ' Process carries ADD or UPDATE; an unchanged item
                                                            ' never reaches this code.
                                                            filewriter.WriteElementString("Process", file_status)
                                                            ' The display window and flags are written as
                                                            ' constants: empty start and end, Display Y and
                                                            ' Active Y.
                                                            filewriter.WriteElementString("Display_Start", "")
                                                            filewriter.WriteElementString("Display_End", "")
                                                            filewriter.WriteElementString("Display", "Y")
                                                            filewriter.WriteElementString("Active", "Y")

                                                            Dim title_found As Integer = 0
                                                            ' One Meta element is written per Column of the
                                                            ' profile, in the order they appeared in the control
                                                            ' file.
                                                            For i = 0 To column_count
                                                                filewriter.WriteStartElement("Meta")
                                                                filewriter.WriteAttributeString("DisplayName", column_list(i, 0))
                                                                filewriter.WriteAttributeString("StaticName", column_list(i, 1))
                                                                work_value = column_list(i, 3)
                                                                ' Only text after the first # is kept, so a lookup
                                                                ' value 7;#Finance becomes Finance; values without #
                                                                ' pass unchanged.
                                                                If InStr(work_value, "#") > 0 Then
                                                                    work_value = work_value.Substring(InStr(work_value, "#"))
                                                                End If
                                                                ' An empty Title column is filled with the local
                                                                ' file name.
                                                                If LCase(column_list(i, 1)) = "title" Then
                                                                    title_found = -1
                                                                    ' The raw value decides, so a Title column that is
                                                                    ' present but empty for this item gets the local
                                                                    ' file name.
                                                                    If column_list(i, 3) = "" Then
                                                                        If file_status = "UPDATE" Then
                                                                            work_value = mdp_file_name
                                                                        Else
                                                                            work_value = Path.GetFileNameWithoutExtension(file_name) & nbr_extension & Path.GetExtension(file_name)
                                                                        End If
                                                                    End If
                                                                End If
                                                                filewriter.WriteAttributeString("Content", work_value)
                                                                filewriter.WriteEndElement()

                                                            Next

                                                            ' Without a Title column in the profile, a Title
                                                            ' Meta element with the local file name is added, so
                                                            ' each metadata file has a Title.
                                                            If title_found = 0 Then
                                                                filewriter.WriteStartElement("Meta")
                                                                filewriter.WriteAttributeString("DisplayName", "Title")
                                                                filewriter.WriteAttributeString("StaticName", "Title")
                                                                If file_status = "UPDATE" Then
                                                                    filewriter.WriteAttributeString("Content", mdp_file_name)
                                                                Else
                                                                    filewriter.WriteAttributeString("Content", Path.GetFileNameWithoutExtension(file_name) & nbr_extension & Path.GetExtension(file_name))
                                                                End If
                                                                filewriter.WriteEndElement()
                                                            End If

                                                            'End Document
                                                            filewriter.WriteEndElement()
                                                            filewriter.WriteEndDocument()
                                                            ' Close flushes the writer and releases the file.
                                                            filewriter.Close()

                                                        Catch ex As Exception
                                                            ' A failure while reading the item again or writing
                                                            ' the metadata is logged and not rethrown, so the
                                                            ' filter reset below still runs.
                                                            generic_functions.obreren_log(product_id & ", Process Documents", "Error(8):  " & ex.ToString)
                                                        End Try

                                                        'Change the value of the approval field so that the item is no longer processed.
                                                        If filter_name_1 <> "" Then
                                                            ' The reset uses a third proxy with the same
                                                            ' credential rule; its GetListAndView call has no
                                                            ' Try of its own, so a failure there ends this
                                                            ' profile's rows through Error(10).
                                                            Dim myList3 As WSLists.Lists
                                                            myList3 = New WSLists.Lists
                                                            If LCase(credential_type) = "custom" Then
                                                                myList3.Credentials = New System.Net.NetworkCredential(credential_id, credential_pass, credential_domain)
                                                            Else
                                                                myList3.Credentials = System.Net.CredentialCache.DefaultCredentials
                                                            End If

                                                            myList3.Url = site_url & "/_vti_bin/Lists.asmx"
                                                            'First, grab the actual list name of the list and the view name you wish to process.
                                                            ' This can be done via a XML node with a single call.
                                                            Dim result_List As XmlNode
                                                            Dim my_list_name As String
                                                            Dim my_view_name As String
                                                            ' The list name from this answer is the one passed
                                                            ' to UpdateListItems, and the view name is set on
                                                            ' the Batch.
                                                            result_List = myList3.GetListAndView(list_id, "")
                                                            my_list_name = result_List.ChildNodes(0).Attributes("Name").Value
                                                            my_view_name = result_List.ChildNodes(1).Attributes("Name").Value

                                                            ' Setup the parent XmlDocument
                                                            Dim xmlDoc2 As XmlDocument
                                                            ' Create the Batch node..
                                                            Dim myBatch As XmlElement

                                                            xmlDoc2 = New XmlDocument()
                                                            myBatch = xmlDoc2.CreateElement("Batch")
                                                            ' OnError Continue lets the second Update method run
                                                            ' even if the first fails.
                                                            myBatch.SetAttribute("OnError", "Continue")
                                                            myBatch.SetAttribute("ListVersion", "1")
                                                            myBatch.SetAttribute("ViewName", my_view_name)

                                                            ' Reset values are converted the same way as filter
                                                            ' values, and in place: "y" becomes "1" and "n"
                                                            ' becomes "0".
                                                            If filter_type_1 = "Boolean" Then
                                                                If LCase(filter_reset_1) = "y" Then
                                                                    filter_reset_1 = Int(True)
                                                                End If
                                                                If LCase(filter_reset_1) = "yes" Then
                                                                    filter_reset_1 = Int(True)
                                                                End If
                                                                If LCase(filter_reset_1) = "n" Then
                                                                    filter_reset_1 = Int(False)
                                                                End If
                                                                If LCase(filter_reset_1) = "no" Then
                                                                    filter_reset_1 = Int(False)
                                                                End If
                                                            End If
                                                            If filter_type_2 = "Boolean" Then
                                                                If LCase(filter_reset_2) = "y" Then
                                                                    filter_reset_2 = Int(True)
                                                                End If
                                                                If LCase(filter_reset_2) = "yes" Then
                                                                    filter_reset_2 = Int(True)
                                                                End If
                                                                If LCase(filter_reset_2) = "n" Then
                                                                    filter_reset_2 = Int(False)
                                                                End If
                                                                If LCase(filter_reset_2) = "no" Then
                                                                    filter_reset_2 = Int(False)
                                                                End If
                                                            End If

                                                            ' Reset methods are built only when Filter1 has both
                                                            ' a column and a reset value; Filter2 is added only
                                                            ' on top of that, so a reset value on Filter2 alone
                                                            ' writes nothing.
                                                            If filter_name_1 <> "" And filter_reset_1 <> "" Then
                                                                If filter_name_2 <> "" And filter_reset_2 <> "" Then

                                                                    ' For item 12 with field Approved and reset 0, the
                                                                    ' first method is <Method ID='0' Cmd='Update'><Field
                                                                    ' Name='ID' Type='Counter'>12</Field><Field
                                                                    ' Name='Approved'>0</Field></Method>; the second
                                                                    ' repeats it for Filter2.
                                                                    filter_value = "<Method ID='0' Cmd='Update'>"
                                                                    filter_value = filter_value & "<Field Name='ID' Type='Counter'>" & item_id & "</Field>"
                                                                    filter_value = filter_value & "<Field Name='" & filter_name_1 & "'>" & filter_reset_1 & "</Field>"
                                                                    filter_value = filter_value & "</Method>"

                                                                    filter_value = filter_value & "<Method ID='1' Cmd='Update'>"
                                                                    filter_value = filter_value & "<Field Name='ID' Type='Counter'>" & item_id & "</Field>"
                                                                    filter_value = filter_value & "<Field Name='" & _
                                                                 filter_name_2 & _
                                                                 "'>" & _
                                                                 filter_reset_2 & _
                                                                 "</Field>"
                                                                    filter_value = filter_value & "</Method>"
                                                                Else
                                                                    filter_value = "<Method ID='0' Cmd='Update'>"
                                                                    filter_value = filter_value & "<Field Name='ID' Type='Counter'>" & item_id & "</Field>"
                                                                    filter_value = filter_value & "<Field Name='" & _
                                                                 filter_name_1 & _
                                                                 "'>" & _
                                                                 filter_reset_1 & _
                                                                 "</Field>"
                                                                    filter_value = filter_value & "</Method>"
                                                                End If
                                                            Else
                                                                ' With no reset to apply, the batch is sent with no
                                                                ' methods.
                                                                filter_value = ""
                                                            End If

                                                            myBatch.InnerXml = filter_value

                                                            Try
                                                                ' An update failure is logged as Error(9) and the
                                                                ' row loop goes on.
                                                                myList3.UpdateListItems(my_list_name, myBatch)
                                                            Catch ex As Exception
                                                                generic_functions.obreren_log(product_id & ", Process Documents", "Error(9):  " & ex.ToString)
                                                            End Try
                                                        End If

                                                    Else
                                                        ' Rows without ows_DocIcon get no download, no history entry, no
                                                        ' metadata file and no filter reset.
                                                    End If

                                                ElseIf file_status = "" Then
                                                    ' Reached only when nothing was downloaded:
                                                    ' file_status is empty for an item that matches
                                                    ' history exactly, while an item blocked by a
                                                    ' pending copy keeps ADD or UPDATE and skips this
                                                    ' branch, so its filter value stays set. An
                                                    ' unchanged item only gets its filter field reset.
                                                    If filter_name_1 <> "" Then
                                                        ' item_id is read here because the download branch,
                                                        ' which otherwise sets it, did not run for this row.
                                                        item_id = myrow.Item("ows_ID").ToString()

                                                        'Change the value of the approval field so that the item is no longer processed.
                                                        Dim myList2 As WSLists.Lists
                                                        myList2 = New WSLists.Lists
                                                        If LCase(credential_type) = "custom" Then
                                                            myList2.Credentials = New System.Net.NetworkCredential(credential_id, credential_pass, credential_domain)
                                                        Else
                                                            myList2.Credentials = System.Net.CredentialCache.DefaultCredentials
                                                        End If

                                                        myList2.Url = site_url & "/_vti_bin/Lists.asmx"

                                                        'First, grab the actual list name of the list and the view name you wish to process.
                                                        ' This can be done via a XML node with a single call.
                                                        Dim result_List As XmlNode
                                                        Dim my_list_name As String
                                                        Dim my_view_name As String
                                                        ' As in the download branch, GetListAndView has no
                                                        ' Try of its own; a failure ends this profile's rows
                                                        ' through Error(10).
                                                        result_List = myList2.GetListAndView(list_id, "")
                                                        my_list_name = result_List.ChildNodes(0).Attributes("Name").Value
                                                        my_view_name = result_List.ChildNodes(1).Attributes("Name").Value

                                                        ' Setup the parent XmlDocument
                                                        Dim xmlDoc2 As XmlDocument
                                                        ' Create the Batch node..
                                                        Dim myBatch As XmlElement
                                                        xmlDoc2 = New XmlDocument()
                                                        myBatch = xmlDoc2.CreateElement("Batch")
                                                        myBatch.SetAttribute("OnError", "Continue")
                                                        myBatch.SetAttribute("ListVersion", "1")
                                                        myBatch.SetAttribute("ViewName", my_view_name)

                                                        ' The in-place conversion may already have run for
                                                        ' an earlier row of this profile; converted values
                                                        ' are left as they are.
                                                        If filter_type_1 = "Boolean" Then
                                                            If LCase(filter_reset_1) = "y" Then
                                                                filter_reset_1 = Int(True)
                                                            End If
                                                            If LCase(filter_reset_1) = "yes" Then
                                                                filter_reset_1 = Int(True)
                                                            End If
                                                            If LCase(filter_reset_1) = "n" Then
                                                                filter_reset_1 = Int(False)
                                                            End If
                                                            If LCase(filter_reset_1) = "no" Then
                                                                filter_reset_1 = Int(False)
                                                            End If
                                                        End If
                                                        If filter_type_2 = "Boolean" Then
                                                            If LCase(filter_reset_2) = "y" Then
                                                                filter_reset_2 = Int(True)
                                                            End If
                                                            If LCase(filter_reset_2) = "yes" Then
                                                                filter_reset_2 = Int(True)
                                                            End If
                                                            If LCase(filter_reset_2) = "n" Then
                                                                filter_reset_2 = Int(False)
                                                            End If
                                                            If LCase(filter_reset_2) = "no" Then
                                                                filter_reset_2 = Int(False)
                                                            End If
                                                        End If

                                                        ' Same rule as the download branch: Filter1 needs
                                                        ' both a column and a reset value before anything is
                                                        ' written.
                                                        If filter_name_1 <> "" And filter_reset_1 <> "" Then
                                                            If filter_name_2 <> "" And filter_reset_2 <> "" Then

                                                                filter_value = "<Method ID='0' Cmd='Update'>"
                                                                filter_value = filter_value & "<Field Name='ID' Type='Counter'>" & item_id & "</Field>"
                                                                filter_value = filter_value & "<Field Name='" & filter_name_1 & "'>" & filter_reset_1 & "</Field>"
                                                                filter_value = filter_value & "</Method>"

                                                                filter_value = filter_value & "<Method ID='1' Cmd='Update'>"
                                                                filter_value = filter_value & "<Field Name='ID' Type='Counter'>" & item_id & "</Field>"
                                                                filter_value = filter_value & "<Field Name='" & _
                                                             filter_name_2 & _
                                                             "'>" & _
                                                             filter_reset_2 & _
                                                             "</Field>"
                                                                filter_value = filter_value & "</Method>"
                                                            Else
                                                                filter_value = "<Method ID='0' Cmd='Update'>"
                                                                filter_value = filter_value & "<Field Name='ID' Type='Counter'>" & item_id & "</Field>"
                                                                filter_value = filter_value & "<Field Name='" & _
                                                             filter_name_1 & _
                                                             "'>" & _
                                                             filter_reset_1 & _
                                                             "</Field>"
                                                                filter_value = filter_value & "</Method>"
                                                            End If
                                                        Else
                                                            filter_value = ""
                                                        End If

                                                        myBatch.InnerXml = filter_value

                                                        Try
                                                            myList2.UpdateListItems(my_list_name, myBatch)
                                                        Catch ex As Exception
                                                            ' Logged with the same Error(9) tag as the reset
                                                            ' after a download.
                                                            generic_functions.obreren_log(product_id & ", Process Documents", "Error(9):  " & ex.ToString)
                                                        End Try
                                                    End If
                                                End If

                                            Next

                                        End If
                                    Catch ex As Exception
                                        ' Logged with the full exception text; the loop then moves
                                        ' on to the removal check and the next Profile node.
                                        generic_functions.obreren_log(product_id & ", Process Documents", "Error(10):  " & ex.ToString)
                                    End Try

                                    'Process the document removal flag if it is active.
                                    If document_removal_flag = "Y" Then
                                        ' Only an exact "Y" turns removal on. The check runs
                                        ' once for each profile node that has the flag.
                                        generic_functions.obreren_log("Document Processing", "Document Removal Flag is on for " & category & " category.")
                                        ' check_for_deleted_documents is called without arguments,
                                        ' after this profile's items have been processed.
                                        check_for_deleted_documents()
                                    End If

                                Next
                            End If

                        Next

                    Catch ex As Exception
                        ' This Catch wraps the scan of one profile folder, so an error in the
                        ' control file, its credentials or the category grid skips the rest of
                        ' that folder and the loop moves to the next.
                        generic_functions.obreren_log(product_id & ", Process Documents", "Error(11):  " & ex.ToString)
                        generic_functions.obreren_log(product_id & ", Process Documents", "Check to make sure the selected view contains the expected column names.")
                    End Try
                End If

            Next

            '******  End MDP Connect File Pickup

            'Inform the user if new categories have been added and are pending review status.
            If Command() = "" Then
                ' A new category takes precedence, so only one of the two messages is shown, and
                ' neither appears when command-line arguments were given.
                If new_category_added = -1 Then
                    MsgBox("A new document category has been added and has a PENDING REVIEW status." & vbCrLf & vbCrLf & "Documents in categories that are 'PENDING REVIEW' will not be processed until the pending option is unchecked on the 'Setup' tab.", MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, "New Category Is Pending Review")
                ElseIf pending_review = -1 Then
                    MsgBox("One or more document categories are in 'PENDING REVIEW' state and need to be approved." & vbCrLf & vbCrLf & "Documents in categories that are PENDING REVIEW will not be processed until the pending option is unchecked on the 'Setup' tab.", MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, "Category Pending Review")
                End If
            End If

            ' save_setup runs only when o_setup_has_changed is checked, and only when the profile
            ' query returned rows.
            If o_setup_has_changed.Checked = True Then
                save_setup()
            End If

        End If

    End Sub

End Class
