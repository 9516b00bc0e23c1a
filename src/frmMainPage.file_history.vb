' Keeps a per-folder XML history of source files, reads per-site settings from a configuration
' file, and queues a category-review email through the webdata dialog. get_history_file turns a
' file's directory into the path of its history file, and the other four history methods each
' start by calling it, so files in one folder share one history file. check_file_history creates
' an empty History document when none exists and then reads it, so add_file_history can load that
' file without checking for it. update_file_history and delete_file_history rebuild the whole
' document into newhistory.xml in the current directory and copy it over the history file only
' when the read raised no exception, so the two share that scratch file name.
Imports System.Xml

Partial Public Class frmMainPage
	Inherits System.Windows.Forms.Form

#Region "Category Email"
	''' <summary>
	''' Queues at most one review email per category. The SQL is handed to the webdata dialog
	''' through webdata_functions.webdata_sql, and the row count is read back from webdata_rowcnt
	''' after the dialog closes. The insert runs only when no unprocessed message with this subject
	''' already mentions the category.
	''' </summary>
	Private Sub create_category_email(ByVal category As Object)
		Dim sql As String
		Dim email_address, message_body As String

		sql = "SELECT *,'[" & Now & "]' as ROWDATE,'[ROWEND]' as ROWEND from epe_email_messages "
		sql += "where site_id = '[SID]' "
		sql += "and subject = 'PriveLio.com - A New Category Pending Review/Approval' "
		' Single quotes in the category are doubled so it can sit inside the LIKE pattern; a
		' category of O'Brien becomes the pattern '%O''Brien%'.
		sql += "and content like '%" & Replace(CStr(category), "'", "''") & "%' "
		sql += "and processed = 'N'"
		sql += "and " & random_and_for_query()
		webdata_functions.webdata_sql = sql
		webdata.ShowDialog()
		If webdata_functions.webdata_rowcnt = 0 Then
			Dim subject As String
			subject = "PriveLio.com - A New Category Pending Review/Approval"
			' INSERT ... SELECT of literal values lets a WHERE clause be appended. The twelve
			' values below follow this column order, with empty cc and reply_to, and 'N' for both
			' send_from_user_machine and processed.
			sql = "insert into epe_email_messages (site_id, email_address, format, subject, [content], cc, reply_to, edit_mode, character_set, send_from_user_machine, processed, date_created) "
			sql += "select "
			sql += "'[SID]',"
			' The two demo account IDs send to one fixed address; any other account ID is itself
			' used as the recipient.
			If i_account_id.Text = "demo1@demo-vendor.example" _
			Or i_account_id.Text = "demo2@demo-vendor.example" Then
				email_address = "5555550123@vtext.com"
			Else
				email_address = i_account_id.Text
			End If
			message_body = "The following MDP category needs to be reviewed and updated:  " & category & "<p>"
			message_body += "To approve the category, log into your RalneTra.com SharePoint Collector Application for this category."

			sql += "'" & Replace(email_address, "'", "''") & "', "
			sql += "'HTML',"
			sql += "'" & subject & "',"
			sql += "'" & Replace(message_body, "'", "''") & "', "
			sql += "'', "
			sql += "'', "
			sql += "'C', "
			sql += "'UTF-8', "
			sql += "'N', "
			sql += "'N', "
			sql += "'" & Now & "' "
			sql += "where " & random_and_for_query()
			webdata_functions.webdata_sql = sql
			webdata.ShowDialog()
		End If
	End Sub
#End Region
#Region "File History"
	''' <summary>
	''' Returns, through the ByRef arguments, the MDP name, size, date, owner and source of the
	''' entry whose Original_Name equals srcfle's file name. All five are empty when no entry
	''' matches or the load fails. Category is not returned.
	''' </summary>
	Private Sub check_file_history(ByVal site_id As Object, ByVal srcfle As Object, ByRef mfname As Object, ByRef fsize As Object, ByRef fdate As Object, ByRef fowner As Object, ByRef fsource As Object)
		Dim tag As String
		Dim istr As String
		Dim original_name As String = ""
		Dim FSA_history_xml As String = ""
		Dim i, j As Integer
		Dim root As XmlNode
		Dim list As XmlNodeList
		Dim doc As XmlDocument
		get_history_file(site_id, profile_folder, srcfle, FSA_history_xml)
		Try
			' Dir returns "" when the file is missing, so a first call writes an empty History
			' root for the load below and for add_file_history.
			If Dir(FSA_history_xml) = "" Then
				Dim writer As XmlTextWriter = New XmlTextWriter(FSA_history_xml, Nothing)
				writer.Indentation = 2
				writer.Formatting = System.Xml.Formatting.Indented
				writer.WriteStartDocument()
				writer.WriteStartElement("History")
				writer.WriteEndElement()
				writer.WriteEndDocument()
				writer.Close()
			End If
		Catch ex As Exception
			obreren_log(product_id + ", Check File History", "Error(12):  " + ex.ToString)
		End Try
		Try
			mfname = ""
			fsize = ""
			fdate = ""
			fowner = ""
			fsource = ""
			doc = New XmlDocument()
			doc.Load(FSA_history_xml)
			list = doc.GetElementsByTagName("History")
			For Each root In list
				' Each File element's attributes are read in whatever order they appear. If its
				' Original_Name does not match, all values are cleared so the next element cannot
				' inherit them.
				For i = 0 To root.ChildNodes.Count - 1
					For j = 0 To root.ChildNodes.Item(i).Attributes.Count - 1
						tag = root.ChildNodes.Item(i).Attributes.Item(j).Name
						istr = root.ChildNodes.Item(i).Attributes.Item(j).Value
						If tag = "Original_Name" Then
							original_name = istr
						End If
						If tag = "MDP_Name" Then
							mfname = istr
						End If
						If tag = "Size" Then
							fsize = istr
						End If
						If tag = "Date" Then
							fdate = istr
						End If
						If tag = "Owner" Then
							fowner = istr
						End If
						If tag = "Source" Then
							fsource = istr
						End If
					Next
					' Exit For leaves only the element loop, and the values of the first match
					' stay in the ByRef arguments; for C:\docs\a.txt an entry with Original_Name
					' a.txt is returned.
					If original_name = System.IO.Path.GetFileName(srcfle) Then
						Exit For
					Else
						original_name = ""
						mfname = ""
						fsize = ""
						fdate = ""
						fowner = ""
						fsource = ""
					End If
				Next
			Next
		Catch ex As Exception
			obreren_log(product_id + ", Check File History", "Error(13):  " + ex.ToString)
		End Try
	End Sub
	Public Sub get_history_file(ByVal site_id, ByVal profile_folder, ByVal file_name, ByRef src_xml)
		' Mono keeps the address's "/" where Windows gives "\"; both end up as "\".
		src_xml = Replace(System.IO.Path.GetDirectoryName(file_name), "/", "\")
		' The prefix uses i_site_id.Text, not the site_id argument. For a directory of
		' https:\host\lib with site ID 7, the result is MDPSPC_7_host_lib.
		src_xml = Replace(LCase(src_xml), "http:\", "MDPSPC_" + i_site_id.Text + "_")
		src_xml = Replace(LCase(src_xml), "https:\", "MDPSPC_" + i_site_id.Text + "_")
		src_xml = Replace(LCase(src_xml), "\", "_")
		' The LCase above also lowercases the prefix inserted earlier, so this restores its upper
		' case.
		src_xml = Replace(src_xml, "mdpspc_", "MDPSPC_")
		src_xml = profile_folder & "\" & src_xml & "_history.xml"
	End Sub
	''' <summary>
	''' Appends one File element with seven attributes and saves the file. No existing entry is
	''' checked, so two calls for one file leave two entries, and check_file_history returns the
	''' first. The History file must already exist, or the load fails and is logged.
	''' </summary>
	Private Sub add_file_history(ByVal site_id, ByVal profile_folder, ByVal ofname, ByVal mfname, ByVal category, ByVal fsize, ByVal fdate, ByVal fowner)
		Dim category_attr, odate_attr As XmlAttribute
		Dim nroot As XmlNode
		Dim nchild As XmlNode
		Dim nomdp_attr, nofld_attr, source_attr, nsize_attr, nfowner_attr As XmlAttribute
		Dim FSA_history_xml As String = ""
		Dim myXmlDocument As XmlDocument
		get_history_file(site_id, profile_folder, ofname, FSA_history_xml)
		Try
			myXmlDocument = New XmlDocument()
			myXmlDocument.Load(FSA_history_xml)
			nroot = myXmlDocument.SelectSingleNode("History")
			nchild = myXmlDocument.CreateNode(XmlNodeType.Element, "File", Nothing)
			nofld_attr = myXmlDocument.CreateAttribute("Original_Name")
			nofld_attr.Value = System.IO.Path.GetFileName(ofname)
			nomdp_attr = myXmlDocument.CreateAttribute("MDP_Name")
			nomdp_attr.Value = System.IO.Path.GetFileName(mfname)
			category_attr = myXmlDocument.CreateAttribute("Category")
			' Only the last path segment of category is kept, so Books\Fiction is stored as
			' Fiction.
			category_attr.Value = System.IO.Path.GetFileName(category)
			nsize_attr = myXmlDocument.CreateAttribute("Size")
			nsize_attr.Value = fsize
			odate_attr = myXmlDocument.CreateAttribute("Date")
			odate_attr.Value = fdate
			nfowner_attr = myXmlDocument.CreateAttribute("Owner")
			nfowner_attr.Value = fowner
			source_attr = myXmlDocument.CreateAttribute("Source")
			source_attr.Value = System.IO.Path.GetDirectoryName(ofname)
			nchild.Attributes.Append(nofld_attr)
			nchild.Attributes.Append(nomdp_attr)
			nchild.Attributes.Append(category_attr)
			nchild.Attributes.Append(nsize_attr)
			nchild.Attributes.Append(odate_attr)
			nchild.Attributes.Append(nfowner_attr)
			nchild.Attributes.Append(source_attr)
			nroot.AppendChild(nchild)
			myXmlDocument.Save(FSA_history_xml)
		Catch ex As Exception
			obreren_log(product_id + ", Add File History", "Error(14):  " + ex.ToString)
		End Try
	End Sub
	''' <summary>
	''' Rewrites every entry into the scratch file. For the entry whose Original_Name matches
	''' ofname's file name, ignoring case, Size and Date become fsize and fdate. Every other entry
	''' keeps its size and date, but its Source is set to ofname's directory. site_id and
	''' profile_folder come from the class, not from the parameters.
	''' </summary>
	Private Sub update_file_history(ByVal ofname, ByVal mfname, ByVal category, ByVal fsize, ByVal fdate)
		Dim tag As String = ""
		Dim o_FSA_mdate, o_FSA_owner, o_FSA_srcdir, o_FSA_size, mdp_name As String
		Dim istr As String = ""
		Dim original_name As String = ""
		Dim FSA_history_xml As String = ""
		Dim read_ok As Integer
		Dim i, j As Integer
		Dim root As XmlNode
		Dim list As XmlNodeList
		Dim doc As XmlDocument
		get_history_file(site_id, profile_folder, ofname, FSA_history_xml)
		Dim xmlTextWriter As XmlTextWriter
		' "newhistory.xml" is relative to the current directory. It is rebuilt in full and then
		' copied over the real history file, only when the read finished without an exception.
		xmlTextWriter = New XmlTextWriter("newhistory.xml", Nothing)
		xmlTextWriter.Indentation = 2
		xmlTextWriter.Formatting = System.Xml.Formatting.Indented
		xmlTextWriter.WriteStartDocument()
		xmlTextWriter.WriteStartElement("History")
		' -1 marks a read with no exception; the Catch sets 0, which stops the copy below.
		read_ok = -1
		Try
			doc = New XmlDocument()
			doc.Load(FSA_history_xml)
			list = doc.GetElementsByTagName("History")
			For Each root In list
				If root.NodeType = XmlNodeType.XmlDeclaration Then Continue For

				For i = 0 To root.ChildNodes.Count - 1
					original_name = ""
					mdp_name = ""
					o_FSA_size = ""
					o_FSA_mdate = ""
					o_FSA_owner = ""
					o_FSA_srcdir = ""

					For j = 0 To root.ChildNodes.Item(i).Attributes.Count - 1
						tag = root.ChildNodes.Item(i).Attributes.Item(j).Name
						istr = root.ChildNodes.Item(i).Attributes.Item(j).Value
						If tag = "Original_Name" Then
							original_name = istr
						End If
						If tag = "MDP_Name" Then
							mdp_name = istr
						End If
						If tag = "Category" Then
							' The Category written for each entry is the last Category attribute
							' read so far, starting from the category argument.
							category = istr
						End If
						If tag = "Size" Then
							o_FSA_size = istr
						End If
						If tag = "Date" Then
							o_FSA_mdate = istr
						End If
						If tag = "Owner" Then
							o_FSA_owner = istr
						End If
						If tag = "Source" Then
							o_FSA_srcdir = istr
						End If
					Next

					xmlTextWriter.WriteStartElement("File")
					' The match ignores case, so Report.PDF matches an entry named report.pdf.
					If LCase(System.IO.Path.GetFileName(ofname)) = LCase(original_name) Then
						xmlTextWriter.WriteAttributeString("Original_Name", original_name)
						xmlTextWriter.WriteAttributeString("MDP_Name", mdp_name)
						xmlTextWriter.WriteAttributeString("Category", category)
						xmlTextWriter.WriteAttributeString("Size", fsize)
						xmlTextWriter.WriteAttributeString("Date", fdate)
						xmlTextWriter.WriteAttributeString("Owner", o_FSA_owner)
						xmlTextWriter.WriteAttributeString("Source", o_FSA_srcdir)
					Else
						xmlTextWriter.WriteAttributeString("Original_Name", original_name)
						xmlTextWriter.WriteAttributeString("MDP_Name", mdp_name)
						xmlTextWriter.WriteAttributeString("Category", category)
						xmlTextWriter.WriteAttributeString("Size", o_FSA_size)
						xmlTextWriter.WriteAttributeString("Date", o_FSA_mdate)
						xmlTextWriter.WriteAttributeString("Owner", o_FSA_owner)
						xmlTextWriter.WriteAttributeString("Source", System.IO.Path.GetDirectoryName(ofname))
					End If
					xmlTextWriter.WriteEndElement()
				Next
			Next
		Catch ex As Exception
			obreren_log(product_id + ", Update File History", "Error(15):  " + ex.ToString)
			read_ok = 0
		End Try
		' The root is closed even after a failed read so the writer can be closed and the scratch
		' file removed.
		xmlTextWriter.WriteEndElement()
		xmlTextWriter.WriteEndDocument()
		xmlTextWriter.Close()
		If read_ok = -1 Then
			FileCopy("newhistory.xml", FSA_history_xml)
		End If
		' The scratch file is deleted whether or not it was copied.
		Kill("newhistory.xml")
	End Sub
	''' <summary>
	''' Rebuilds the history without the entries whose MDP_Name equals ofname's file name and keeps
	''' all others as read. The path comes from get_history_file with ofname and the class's
	''' profile_folder, not from the FSA_history_xml argument.
	''' </summary>
	Private Sub delete_file_history(ByVal site_id, ByVal ofname, ByVal FSA_history_xml)
		Dim o_FSA_category As String
		Dim tag As String = ""
		Dim o_FSA_mdate, o_FSA_owner, o_fdir, o_FSA_size As String
		Dim read_ok As Integer
		Dim ofile As String
		Dim original_name As String = ""
		Dim history_xml As String = ""
		Dim istr As String = ""
		Dim i, j As Integer
		Dim root As XmlNode
		Dim list As XmlNodeList
		Dim doc As XmlDocument
		get_history_file(site_id, profile_folder, ofname, history_xml)
		Dim xmlTextWriter As XmlTextWriter
		xmlTextWriter = New XmlTextWriter("newhistory.xml", Nothing)
		xmlTextWriter.Indentation = 2
		xmlTextWriter.Formatting = System.Xml.Formatting.Indented
		xmlTextWriter.WriteStartDocument()
		xmlTextWriter.WriteStartElement("History")
		read_ok = -1
		Try
			doc = New XmlDocument()
			doc.Load(history_xml)
			list = doc.GetElementsByTagName("History")
			For Each root In list
				If root.NodeType = XmlNodeType.XmlDeclaration Then Continue For
				For i = 0 To root.ChildNodes.Count - 1
					original_name = ""
					ofile = ""
					o_FSA_size = ""
					o_FSA_mdate = ""
					o_FSA_owner = ""
					o_fdir = ""
					For j = 0 To root.ChildNodes.Item(i).Attributes.Count - 1
						tag = root.ChildNodes.Item(i).Attributes.Item(j).Name
						istr = root.ChildNodes.Item(i).Attributes.Item(j).Value
						If tag = "Original_Name" Then
							original_name = istr
						End If
						If tag = "MDP_Name" Then
							ofile = istr
						End If
						If tag = "Category" Then
							o_FSA_category = istr
						End If
						If tag = "Size" Then
							o_FSA_size = istr
						End If
						If tag = "Date" Then
							o_FSA_mdate = istr
						End If
						If tag = "Owner" Then
							o_FSA_owner = istr
						End If
						If tag = "Source" Then
							o_fdir = istr
						End If
					Next
					' Unlike check_file_history and update_file_history, this matches on MDP_Name,
					' and the comparison does not lowercase.
					If System.IO.Path.GetFileName(ofname) <> ofile Then
						xmlTextWriter.WriteStartElement("File")
						xmlTextWriter.WriteAttributeString("Original_Name", original_name)
						xmlTextWriter.WriteAttributeString("MDP_Name", ofile)
						xmlTextWriter.WriteAttributeString("Category", o_FSA_category)
						xmlTextWriter.WriteAttributeString("Size", o_FSA_size)
						xmlTextWriter.WriteAttributeString("Date", o_FSA_mdate)
						xmlTextWriter.WriteAttributeString("Owner", o_FSA_owner)
						xmlTextWriter.WriteAttributeString("Source", o_fdir)
						xmlTextWriter.WriteEndElement()
					End If
				Next
			Next
		Catch ex As Exception
			obreren_log(product_id + ", Delete File History", "Error(16):  " + ex.ToString)
			read_ok = 0
		End Try
		xmlTextWriter.WriteEndElement()
		xmlTextWriter.WriteEndDocument()
		xmlTextWriter.Close()
		If read_ok = -1 Then
			FileCopy("newhistory.xml", history_xml)
		End If
		Kill("newhistory.xml")
	End Sub
#End Region
#Region "Configuration"
	''' <summary>
	''' Loads MDPSPCconfig.xml from the application folder. For each Account whose Site_ID equals
	''' i_site_id.Text, it sets the target folder, fills the category approval grid and saves the
	''' setup. Site_ID has to come before Target_Folder and Approval within an Account, because
	''' earlier children are compared against the previous account's site ID.
	''' </summary>
	Private Sub read_configuration()
		'Will reload any category lists previously saved for the current user.
		Dim root As XmlNode
		Dim list As XmlNodeList
		Dim doc As XmlDocument
		Dim attr, istr, category, required, email, pending_review As String
		Dim site_id As String
		Dim i, j As Integer

		Try
			doc = New XmlDocument()
			doc.Load(Application.StartupPath + "\MDPSPCconfig.xml")
			list = doc.GetElementsByTagName("Account")
			' The grid is cleared once, before any account is read.
			i_category_approval_list.Rows.Clear()
			For Each root In list
				For i = 0 To root.ChildNodes.Count - 1
					If root.ChildNodes.Item(i).Name = "Site_ID" Then site_id = root.ChildNodes.Item(i).InnerText
					If site_id = i_site_id.Text Then

						If root.ChildNodes.Item(i).Name = "Target_Folder" Then
							' A missing folder falls back to the Upload folder under the
							' application path. MkDir errors, such as the folder already existing,
							' are only logged, and the setup is marked as changed.
							If System.IO.Directory.Exists(root.ChildNodes.Item(i).InnerText) Then
								target_folder = root.ChildNodes.Item(i).InnerText
							Else
								target_folder = Application.StartupPath + "\Upload"
								Try
									MkDir(target_folder)
								Catch ex As Exception
									obreren_log(product_id + ", Read Configuration", "Error(17):  " + ex.ToString)
								End Try
								o_setup_has_changed.Checked = True
							End If
						End If

						If root.ChildNodes.Item(i).Name = "Approval" Then
							category = ""
							required = ""
							email = ""
							pending_review = ""
							For j = 0 To root.ChildNodes.Item(i).Attributes.Count - 1
								attr = root.ChildNodes.Item(i).Attributes.Item(j).Name
								istr = root.ChildNodes.Item(i).Attributes.Item(j).Value
								If attr = "Category" Then category = istr
								If attr = "Required" Then required = istr
								If attr = "Email_Address" Then email = istr
								If attr = "Pending_Review" Then pending_review = istr
							Next
							' Approval elements without a Category attribute are skipped.
							If category <> "" Then
								add_category_to_list(required, category, email, pending_review)
							End If
						End If
					End If
				Next
				' Runs after each matching Account. If the account had no Target_Folder,
				' target_folder keeps its earlier value.
				If site_id = i_site_id.Text Then
					i_target_folder.Text = target_folder
					o_setup_has_changed.Checked = True
					save_setup()
				End If
			Next
			' The flag is cleared only when the whole read succeeds. After an exception it stays
			' as last set.
			o_setup_has_changed.Checked = False
		Catch ex As Exception
			obreren_log(product_id + ", Read Configuration", "Error(18):  " + ex.ToString)
		End Try
	End Sub
#End Region
End Class
