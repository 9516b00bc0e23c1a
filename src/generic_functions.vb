Imports System.IO
Imports System.Threading
Imports System.Xml

''' <summary>
''' Shared helpers for the main form. They sanitize text before it goes into SQL, read site accounts
''' from an XML config file, check folder choices, work out the license through the webdata dialog,
''' and keep a dated CSV log. Every routine writes its errors through obreren_log.
''' </summary>
Public Class generic_functions
    ''' <summary>
    ''' Set only through get_license_info, which passes this shared field ByRef to get_product_info.
    ''' It holds "" when no product row matches, and it prefixes every log entry and fills the
    ''' product_id filters in the license queries.
    ''' </summary>
    Public Shared product_id As String
    ''' <summary>
    ''' Built by get_product_info as "major.minor", for example "3.7". get_license_info writes it
    ''' into the license row it inserts.
    ''' </summary>
    Public Shared current_version As String
    ''' <summary>
    ''' get_license_info has ByRef parameters with these same three names, which hide the shared
    ''' fields inside it. The fields change only when a caller passes them in as the arguments.
    ''' </summary>
    Public Shared license_type As String
    Public Shared license_expiration_date As Date
    Public Shared license_sw As String
    ''' <summary>
    ''' The colors below are shared, so changing one changes what initialize_objects applies across
    ''' the whole main form.
    ''' </summary>
    Public Shared button_background_updated As System.Drawing.Color = System.Drawing.Color.Red
    Public Shared button_background_normal As System.Drawing.Color = System.Drawing.Color.White
    Public Shared panel_background_normal As System.Drawing.Color = System.Drawing.Color.AliceBlue
    Public Shared tab_body_background_normal As System.Drawing.Color = System.Drawing.Color.AliceBlue
    Public Shared tab_background_normal As System.Drawing.Color = System.Drawing.Color.AliceBlue
    Public Shared statusbar_background_normal As System.Drawing.Color = System.Drawing.Color.WhiteSmoke
    Public Shared dropdown_list_background_normal As System.Drawing.Color = System.Drawing.Color.Chocolate

    ''' <summary>
    ''' Three stages. First it collapses doubled apostrophes and dashes. Next it drops an apostrophe
    ''' sitting right before "or" or "=". Then it scans a lowercase, space-free copy for blocked
    ''' patterns. Any hit replaces the whole value with "{invalid input}". Otherwise it strips
    ''' characters by level and doubles apostrophes. value and level are untyped, so the Case values
    ''' compare against whatever the caller passes.
    ''' </summary>
    Public Shared Sub sanitize_data(ByRef value, ByVal level)
        ' ----------------------------------------------
        '   Replace Dangerous SQL Syntax
        '       note: apostrophe(') will show as two if original column value had one
        '             when retrieving.  This is bad practice in the database but...
        '
        '    level=1 max protection
        '    level=2 keeps apostrophes and parentheses
        '    level=3 Trusted value
        '    level=4 notes field
        ' ----------------------------------------------

        Dim flag As Integer
        Dim tmp_value As String

        ' flag only matters as zero versus nonzero. It stays local, and the caller sees the effect
        ' only through value.
        flag = 0

        '   Get rid of '' -> '
        If InStr(LCase(value), "''") > 0 Then
            ' Replace works left to right without overlap. A value read back as "O''Brien" becomes
            ' "O'Brien" here, and the last step turns it back into "O''Brien". Sanitizing a stored
            ' value again therefore does not keep doubling it.
            value = Replace(value, "''", "'") ' double up apostrophe always a bad thing
        End If
        If InStr(LCase(value), "'''") > 0 Then
            value = Replace(value, "'''", "'") ' double up apostrophe always a bad thing
        End If
        If InStr(LCase(value), "''''") > 0 Then
            value = Replace(value, "''''", "'") ' double up apostrophe always a bad thing
        End If

        '   Get rid of - -> -
        If InStr(LCase(value), "--") > 0 Then
            ' Each "--" pair in a single pass becomes one dash.
            value = Replace(value, "--", "-") ' sql injection attack
        End If

        '   Adjust for using single apostrophes separating or condition
        If InStr(LCase(value), "' or") > 0 Then
            ' CompareMethod.Text makes the match ignore case, so "' OR" and "' Or" also lose their
            ' apostrophe. These five checks cover one to five spaces between the apostrophe and
            ' "or".
            value = Replace(value, "' or", " or", , , CompareMethod.Text) ' handle single apostrophe
        End If
        If InStr(LCase(value), "'  or") > 0 Then
            value = Replace(value, "'  or", " or", , , CompareMethod.Text) ' handle single apostrophe
        End If
        If InStr(LCase(value), "'   or") > 0 Then
            value = Replace(value, "'   or", " or", , , CompareMethod.Text) ' handle single apostrophe
        End If
        If InStr(LCase(value), "'    or") > 0 Then
            value = Replace(value, "'    or", " or", , , CompareMethod.Text) ' handle single apostrophe
        End If
        If InStr(LCase(value), "'     or") > 0 Then
            value = Replace(value, "'     or", " or", , , CompareMethod.Text) ' handle single apostrophe
        End If
        ' The same apostrophe removal for "=", with zero to five spaces before it. The default
        ' binary compare is enough here because "=" has no case.
        If InStr(LCase(value), "'=") > 0 Then
            value = Replace(value, "'=", "=") ' handle single apostrophe
        End If
        If InStr(LCase(value), "' =") > 0 Then
            value = Replace(value, "' =", " =") ' handle single apostrophe
        End If
        If InStr(LCase(value), "'  =") > 0 Then
            value = Replace(value, "'  =", " =") ' handle single apostrophe
        End If
        If InStr(LCase(value), "'   =") > 0 Then
            value = Replace(value, "'   =", " =") ' handle single apostrophe
        End If
        If InStr(LCase(value), "'    =") > 0 Then
            value = Replace(value, "'    =", " =") ' handle single apostrophe
        End If
        If InStr(LCase(value), "'     =") > 0 Then
            value = Replace(value, "'     =", " =") ' handle single apostrophe
        End If

        ' tmp_value is used only for detection, so spaces stay in value itself. For example, "a'
        ' OR 'x'='x" becomes "a OR 'x'='x" through the steps above, and its space-free copy
        ' "aor'x'='x" contains "'='".
        tmp_value = LCase(Replace(value, " ", "")) ' get rid of spaces

        ' These tests are independent and not chained with ElseIf, so when several patterns match,
        ' flag ends with the code of the last one. Because the spaces are removed, "select *",
        ' "union select" and "drop table" are caught as well as their joined forms.
        If InStr(LCase(tmp_value), "'or") > 0 Then
            flag = 101
        End If
        If InStr(LCase(tmp_value), "1=1") > 0 Then
            flag = 102
        End If
        If InStr(LCase(tmp_value), "'='") > 0 Then
            flag = 103
        End If
        If InStr(LCase(tmp_value), "<script") > 0 Then
            flag = 104
        End If
        If InStr(LCase(tmp_value), "select*") > 0 Then
            flag = 105
        End If
        If InStr(LCase(tmp_value), "selecttop") > 0 Then
            flag = 106
        End If
        If InStr(LCase(tmp_value), "unionselect") > 0 Then
            flag = 107
        End If
        If InStr(LCase(tmp_value), "sp_makewebtask") > 0 Then
            flag = 108
        End If
        If InStr(LCase(tmp_value), "xp_cmdshell") > 0 Then
            flag = 109
        End If
        If InStr(LCase(tmp_value), "xp_startmail") > 0 Then
            flag = 110
        End If
        If InStr(LCase(tmp_value), "xp_sendmail") > 0 Then
            flag = 111
        End If
        If InStr(LCase(tmp_value), "selectcount(*)") > 0 Then
            flag = 112
        End If
        If InStr(LCase(tmp_value), "sysobj") > 0 Then
            flag = 113
        End If
        If InStr(LCase(tmp_value), "</script") > 0 Then
            flag = 114
        End If
        If InStr(LCase(tmp_value), "insertinto") > 0 Then
            flag = 115
        End If
        If InStr(LCase(tmp_value), "droptable") > 0 Then
            flag = 116
        End If
        If InStr(LCase(tmp_value), "dbo.") > 0 Then
            flag = 117
        End If
        ' Characters are stripped by level only when no blocked pattern was found. A level outside
        ' 1–4 matches no Case, strips nothing, and still gets its apostrophes doubled below.
        If flag = 0 Then
            Select Case level
                Case 1 ' remove special characters |&;$%@'"<>()+, line breaks and backslashes
                    value = Replace(value, "|", "")  ' get rid of excessive special characters
                    value = Replace(value, "&", "")  ' get rid of excessive special characters
                    value = Replace(value, ";", "")  ' get rid of excessive special characters
                    value = Replace(value, "$", "")  ' get rid of excessive special characters
                    value = Replace(value, "%", "")  ' get rid of excessive special characters
                    value = Replace(value, "@", "")  ' get rid of excessive special characters
                    ' Apostrophes are removed before the backslash pairs and the bare backslash,
                    ' so at level 1 no apostrophe is left for the final doubling step.
                    value = Replace(value, "'", "")  ' get rid of excessive special characters
                    value = Replace(value, """", "")  ' get rid of excessive special characters
                    value = Replace(value, "\'", "")  ' get rid of excessive special characters
                    value = Replace(value, "\""", "")  ' get rid of excessive special characters
                    value = Replace(value, "<", "")  ' get rid of excessive special characters
                    value = Replace(value, ">", "")  ' get rid of excessive special characters
                    value = Replace(value, "(", "")  ' get rid of excessive special characters
                    value = Replace(value, ")", "")  ' get rid of excessive special characters
                    value = Replace(value, "+", "")  ' get rid of excessive special characters
                    value = Replace(value, vbCr, "")  '   remove carriage returns
                    value = Replace(value, vbLf, "")  '   remove line feeds
                    value = Replace(value, ",", "")  '   remove commas
                    value = Replace(value, "\", "")  '   remove backslash
                Case 2 ' as level 1, but apostrophes and parentheses are kept
                    value = Replace(value, "|", "")  ' get rid of excessive special characters
                    value = Replace(value, "&", "")  ' get rid of excessive special characters
                    value = Replace(value, ";", "")  ' get rid of excessive special characters
                    value = Replace(value, "$", "")  ' get rid of excessive special characters
                    value = Replace(value, "%", "")  ' get rid of excessive special characters
                    value = Replace(value, "@", "")  ' get rid of excessive special characters
                    value = Replace(value, """", "")  ' get rid of excessive special characters
                    value = Replace(value, "\'", "")  ' get rid of excessive special characters
                    value = Replace(value, "\""", "")  ' get rid of excessive special characters
                    value = Replace(value, "<", "")  ' get rid of excessive special characters
                    value = Replace(value, ">", "")  ' get rid of excessive special characters
                    value = Replace(value, "+", "")  ' get rid of excessive special characters
                    value = Replace(value, vbCr, "")  '   remove carriage returns
                    value = Replace(value, vbLf, "")  '   remove line feeds
                    value = Replace(value, ",", "")  '   remove commas
                    value = Replace(value, "\", "")  '   remove backslash
                ' Level 3 still removes apostrophes and parentheses. Like level 1, it keeps line
                ' text on one line by removing both CR and LF.
                Case 3 ' as level 1, but & % @ and commas are kept
                    value = Replace(value, "|", "")  ' get rid of excessive special characters
                    value = Replace(value, ";", "")  ' get rid of excessive special characters
                    value = Replace(value, "$", "")  ' get rid of excessive special characters
                    value = Replace(value, "'", "")  ' get rid of excessive special characters
                    value = Replace(value, """", "")  ' get rid of excessive special characters
                    value = Replace(value, "\'", "")  ' get rid of excessive special characters
                    value = Replace(value, "\""", "")  ' get rid of excessive special characters
                    value = Replace(value, "<", "")  ' get rid of excessive special characters
                    value = Replace(value, ">", "")  ' get rid of excessive special characters
                    value = Replace(value, "(", "")  ' get rid of excessive special characters
                    value = Replace(value, ")", "")  ' get rid of excessive special characters
                    value = Replace(value, "+", "")  ' get rid of excessive special characters
                    value = Replace(value, vbCr, "")  '   remove carriage returns
                    value = Replace(value, vbLf, "")  '   remove line feeds
                    value = Replace(value, "\", "")  '   remove backslash
                ' Line feeds and backslashes are removed but carriage returns stay, so a CR LF
                ' pair in a note becomes a lone CR.
                Case 4 ' notes field
                    value = Replace(value, "\'", "")  ' get rid of excessive special characters
                    value = Replace(value, "\""", "")  ' get rid of excessive special characters
                    value = Replace(value, vbLf, "")  '   remove line feeds
                    value = Replace(value, "\", "")  '   remove backslash
            End Select
            ' This runs for every level that passed the pattern scan. Level 2 turns "it's" into
            ' "it''s", which stays a single literal when placed between quotes in SQL.
            value = Replace(value, "'", "''")  '   double up apostrophes (ANSI Standard)
        Else
            ' The marker replaces the entire input, so a caller that stores value unchanged writes
            ' this literal text.
            value = "{invalid input}"
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the site dropdown on the main form from the given XML file. For each Account
    ''' element, it adds the text of every direct child named exactly "Site_ID", so an Account with
    ''' two such children adds two entries.
    ''' </summary>
    Public Shared Sub get_site_id_list(ByVal xmlfile)
        ' ----------------------------------
        ' Get Site_ID list
        ' ----------------------------------
        Dim n As Integer
        Dim nodelist As XmlNodeList
        Dim node As XmlNode
        Dim doc As XmlDocument
        Try
            doc = New XmlDocument
            ' With the resolver set to Nothing, Load does not fetch external DTDs or entities that
            ' the file refers to.
            doc.XmlResolver = Nothing
            doc.Load(xmlfile)
            nodelist = doc.GetElementsByTagName("Account")
            ' The list is cleared before loading. If the file fails partway, the dropdown holds
            ' only the entries added before the error, and the error is logged.
            frmMainPage.i_site_id.Items.Clear()
            For Each node In nodelist
                For n = 0 To (node.ChildNodes.Count - 1)
                    If node.ChildNodes.Item(n).Name = "Site_ID" Then
                        frmMainPage.i_site_id.Items.Add(node.ChildNodes.Item(n).InnerText)
                    End If
                Next n
            Next node
            '--------------------------------------
        Catch ex As Exception
            ' If get_product_info has not run yet, product_id is Nothing, which string
            ' concatenation treats as empty.
            obreren_log(product_id + ", Get Site ID List", "Error:  " + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up one Account in MDPSPCconfig.xml in the startup folder by its Site_ID. It returns
    ''' the site name, and the user id and password after decrypting them. If no Account matches,
    ''' all three ByRef outputs keep the values the caller passed in.
    ''' </summary>
    Public Shared Sub get_user_id_and_password(ByVal sid, ByRef site_name, ByRef uid, ByRef upwd)
        ' ----------------------------------
        ' Get user id and password
        ' ----------------------------------
        Dim n As Integer
        Dim nodelist As XmlNodeList
        Dim node As XmlNode
        Dim doc As XmlDocument
        Dim tmp_site_id As String = ""
        Dim tmp_site_name As String = ""
        Dim tmp_uid As String = ""
        Dim tmp_upwd As String = ""
        Try
            doc = New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(Application.StartupPath & "\MDPSPCconfig.xml")
            nodelist = doc.GetElementsByTagName("Account")
            For Each node In nodelist
                For n = 0 To (node.ChildNodes.Count - 1)
                    ' When a child name appears more than once within one Account, the last
                    ' occurrence wins.
                    If node.ChildNodes.Item(n).Name = "Site_ID" Then
                        tmp_site_id = node.ChildNodes.Item(n).InnerText
                    End If
                    If node.ChildNodes.Item(n).Name = "Site_Name" Then
                        tmp_site_name = node.ChildNodes.Item(n).InnerText
                    End If
                    If node.ChildNodes.Item(n).Name = "User_ID" Then
                        tmp_uid = node.ChildNodes.Item(n).InnerText
                    End If
                    If node.ChildNodes.Item(n).Name = "User_Password" Then
                        tmp_upwd = node.ChildNodes.Item(n).InnerText
                    End If
                Next n
                ' sid is untyped, so this uses late-bound equality against the Site_ID text.
                If tmp_site_id = sid Then
                    site_name = tmp_site_name
                    ' --------------------------------------
                    ' Get user id (uid)
                    ' --------------------------------------
                    uid = tmp_uid ' encrypted uid
                    ' The stored uid is encrypted. Decrypt gets the same shared parameters from
                    ' RijndaelSimple for both fields, so the uid and password must have been
                    ' encrypted with those values. If Decrypt throws, site_name is already set
                    ' when the Catch logs the error.
                    uid = encryption_functions.RijndaelSimple.Decrypt(uid, encryption_functions.RijndaelSimple.passPhrase, encryption_functions.RijndaelSimple.saltValue, encryption_functions.RijndaelSimple.hashAlgorithm, encryption_functions.RijndaelSimple.passwordIterations, encryption_functions.RijndaelSimple.initVector, encryption_functions.RijndaelSimple.keySize)
                    '--------------------------------------
                    ' Get user password (upwd)
                    '--------------------------------------
                    upwd = tmp_upwd ' encrypted upwd
                    upwd = encryption_functions.RijndaelSimple.Decrypt(upwd, encryption_functions.RijndaelSimple.passPhrase, encryption_functions.RijndaelSimple.saltValue, encryption_functions.RijndaelSimple.hashAlgorithm, encryption_functions.RijndaelSimple.passwordIterations, encryption_functions.RijndaelSimple.initVector, encryption_functions.RijndaelSimple.keySize)
                    '-----------------------------------------
                    Exit For
                End If
            Next node
            '--------------------------------------
        Catch ex As Exception
            obreren_log(product_id + ", Get User ID and Password", "Error:  " + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an always-true condition for callers to append after "and". The rows returned stay
    ''' the same, while the query text differs from call to call.
    ''' </summary>
    Public Shared Function random_and_for_query()
        Dim rndnumber As String
        Dim rnd_str As String
        Randomize()
        ' Rnd is in [0, 1), so the expression falls in [1, 90000) and Int gives a whole number
        ' from 1 to 89999. Randomize reseeds from the system timer on every call.
        rndnumber = Int((89999 * Rnd()) + 1)
        ' For example, 4321 gives " (4321 = 4321)". rndnumber is a String, so "+" joins text here
        ' rather than adding numbers.
        rnd_str = " (" + rndnumber + " = " + rndnumber + ")"
        Return rnd_str
    End Function
    ''' <summary>
    ''' Walks four levels of frmMainPage controls and resets background colors. Each top-level
    ''' control becomes cyan and each control below it gets the tab body color. At the third level,
    ''' names starting "p_" get the panel color. At the fourth level, "b_" and "i_" names both get
    ''' the button color.
    ''' </summary>
    Public Shared Sub initialize_objects()
        ' ----------------------------------------------
        ' Initiliaze various objects
        ' ----------------------------------------------

        ' ----------------------------------------------
        ' 1/20/2013: Trying to get rid of screen flicker - relocate most of this logic to
        ' forms properties.
        ' ----------------------------------------------

        '----------------------------------------------
        ' Reset the default colors of the main page controls; panels, buttons and inputs
        ' are recognized by their name prefix (p_, b_, i_).
        '----------------------------------------------
        Dim top_control, subcontrol, subsubcontrol, subsubsubcontrol As Control
        For Each top_control In frmMainPage.Controls
            top_control.BackColor = Color.Cyan  ' default color
            For Each subcontrol In top_control.Controls
                subcontrol.BackColor = tab_body_background_normal  ' default color
                For Each subsubcontrol In subcontrol.Controls
                    ' Substring(0, 2) throws for a name shorter than two characters, so every
                    ' control at the third and fourth levels needs a name of at least that length.
                    If subsubcontrol.Name.Substring(0, 2) = "p_" Then
                        subsubcontrol.BackColor = panel_background_normal ' default color
                    End If
                    For Each subsubsubcontrol In subsubcontrol.Controls
                        If subsubsubcontrol.Name.Substring(0, 2) = "b_" Then
                            subsubsubcontrol.BackColor = button_background_normal  ' default color
                        End If
                        If subsubsubcontrol.Name.Substring(0, 2) = "i_" Then
                            subsubsubcontrol.BackColor = button_background_normal  ' default color
                        End If
                    Next subsubsubcontrol
                Next subsubcontrol
            Next subcontrol
        Next top_control
    End Sub
    ''' <summary>
    ''' Rejects a folder the user picked when it matches any rule, shows one message box listing the
    ''' rules, and returns False. Otherwise it returns True. Every rule sets the same -1, so the
    ''' message does not say which rule failed.
    ''' </summary>
    Public Shared Function validate_folder_selection(ByVal folder)

        Dim rtn As Integer
        Dim err_str As String
        rtn = 0

        ' Any three-character path counts as a drive root, for example "C:\" or "D:\".
        If Len(folder) = 3 Then
            rtn = -1
        End If

        ' Mono has no Program Files folder: its empty path would match every folder.
        If Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) <> "" AndAlso InStr(LCase(folder), LCase(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))) > 0 Then
            rtn = -1
        End If

        ' These are substring tests without regard to case, so any folder inside these special
        ' folders is rejected along with the folder itself.
        If InStr(LCase(folder), LCase(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))) > 0 Then
            rtn = -1
        End If

        If InStr(LCase(folder), LCase(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))) > 0 Then
            rtn = -1
        End If

        If InStr(LCase(folder), LCase("\users")) > 0 Then
            rtn = -1
        End If

        ' Only the part of My.User.Name after the last backslash is used. "CORP\jdoe" gives
        ' "jdoe", so "D:\jdoe_backup" is rejected. With no backslash, LastIndexOf returns -1 and
        ' the whole name is used.
        If InStr(LCase(folder), LCase(My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1))) > 0 Then
            rtn = -1
        End If

        If rtn = -1 Then
            err_str = "The folder you have selected is invalid.  The folder cannot be any of the following:" + vbNewLine + vbNewLine
            err_str = err_str + "- Root folder of any drive (ie. C:\)" + vbNewLine
            err_str = err_str + "- Program Files Folder ('" + Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "')" + vbNewLine
            err_str = err_str + "- Application Data Folder ('" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "')" + vbNewLine
            err_str = err_str + "- User Folders ('*\Users')" + vbNewLine
            err_str = err_str + "- Current Logged In User Folders ('*\" + My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1) + "')" + vbNewLine
            MsgBox(err_str, MsgBoxStyle.OkOnly, "Invalid Folder Selection")
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Checks a document folder with the same rules as validate_folder_selection, plus the startup
    ''' folder itself. It then asks the web data service whether another site on this machine
    ''' already uses the folder. It returns False when a rule fails, 0 when another site uses it and
    ''' -1 when it is free. Since -1 equals True and both False and 0 convert to 0, a Boolean test
    ''' is true only for a free folder.
    ''' </summary>
    Public Shared Function validate_file_folder(ByVal folder)

        Dim flag As Integer
        Dim errstr As String
        Dim sql As String
        flag = 0

        If Len(folder) = 3 Then
            flag = -1
        End If

        ' Mono has no Program Files folder: its empty path would match every folder.
        If Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) <> "" AndAlso InStr(LCase(folder), LCase(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))) > 0 Then
            flag = -1
        End If

        If InStr(LCase(folder), LCase(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))) > 0 Then
            flag = -1
        End If

        If InStr(LCase(folder), LCase(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))) > 0 Then
            flag = -1
        End If

        ' Only an exact match of the startup folder is rejected here; its subfolders pass this
        ' test.
        If LCase(folder) = LCase(Application.StartupPath) Then
            flag = -1
        End If

        If InStr(LCase(folder), LCase("\users")) > 0 Then
            flag = -1
        End If

        If InStr(LCase(folder), LCase(My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1))) > 0 Then
            flag = -1
        End If

        If flag = -1 Then
            errstr = "The folder you have selected is invalid.  The folder cannot be any of the following:" + vbNewLine + vbNewLine
            errstr = errstr + "- Root folder of any drive (ie. C:\)" + vbNewLine
            errstr = errstr + "- Program Files Folder ('" + Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "')" + vbNewLine
            errstr = errstr + "- Application Startup Folder ('" + Application.StartupPath + "')" + vbNewLine
            errstr = errstr + "- Application Data Folder ('" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "')" + vbNewLine
            errstr = errstr + "- User Folders ('*\Users')" + vbNewLine
            errstr = errstr + "- Current Logged In User Folders ('*\" + My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1) + "')" + vbNewLine
            ' Command() returns the command-line arguments. The dialog appears only when the
            ' program started without arguments, so a run with arguments returns False silently.
            If Command() = "" Then
                MsgBox(errstr, MsgBoxStyle.OkOnly, "Invalid Folder Selection")
            End If
            Return False
        End If

        '--------
        ' query webdata for in use folder
        '--------

        sql = "SELECT *,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
        sql = sql & "from obreren_client_folder "
        ' "[SID]" goes into the text handed to webdata unchanged; this routine puts no site id
        ' into it.
        sql = sql & "where site_id <> '[SID]'"
        sql = sql & "and computer_id = '" & Environment.MachineName & "' "
        sql = sql & "and client_application = 'SPC' "
        sql = sql & "and folder_type = 'DOCUMENT' "
        ' Apostrophes in the path are doubled so the folder stays one SQL string literal.
        sql = sql & "and folder = '" & Replace(folder, "'", "''") & "' "
        sql = sql & "and " & random_and_for_query()
        ' The webdata exchange works by setting webdata_functions.webdata_sql, then calling
        ' ShowDialog, which blocks until the dialog closes. The results are then read from
        ' webdata_functions.webdata_rowcnt and webdata_fields. Every query in this class follows
        ' that order.
        webdata_functions.webdata_sql = sql
        webdata.ShowDialog()
        ' A row means the same computer has this folder registered as the SPC DOCUMENT folder
        ' under a different site id.
        If webdata_functions.webdata_rowcnt > 0 Then
            Return 0
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' NoInlining and NoOptimization keep this method as its own unoptimized JIT frame. Up to two
    ''' attempts are made to settle this PC user's license for the current product. Each attempt
    ''' reads the site's account, the product's client limit, the count of licenses in use, and this
    ''' machine and user's own row. With no row and room left, it grants a trial and inserts the
    ''' row. Otherwise it reports the shortage or copies the existing license.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Shared Sub get_license_info(ByRef license_type, ByRef license_expiration_date, ByRef license_sw)

        Dim sql As String
        Dim account_id As String
        Dim licensed_client As Integer
        Dim license_checked As Integer = 0
        Dim l_count As Integer
        Dim max_client As Integer
        Dim rtn_cnt As Integer

        ' license_checked turns -1 only on the paths that set license_sw to "OK". A "TOMANY" or
        ' "NOTLICENSED" result, or an empty account lookup, runs the whole sequence a second time.
        For l_count = 1 To 2
            If license_checked = 0 Then

                ' ----------------------------------------
                ' need to get product version
                ' ----------------------------------------
                Call get_product_info(product_id, current_version)
                ' ----------------------------------------
                ' Get account id
                ' ----------------------------------------
                sql = "SELECT account_id,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                sql = sql & "from obreren_site "
                sql = sql & "where site_id = '[SID]' "
                sql = sql & "and " & random_and_for_query()
                If frmMainPage.log_sql_statements = -1 Then
                    ' SQL is logged only when the form's flag is -1. Table prefixes are swapped
                    ' for "table_name_" in the logged copy only; the query sent is unchanged.
                    obreren_log(product_id + ", Get License Info", ">>>>>QUERY(1):  " & Replace(sql, "obreren_", "table_name_"))
                End If
                webdata_functions.webdata_sql = sql
                webdata.ShowDialog()
                If webdata_functions.webdata_rowcnt > 0 Then
                    ' Row 1 is the first result row, and get_column_id turns a column name into
                    ' its column index in webdata_fields. If this lookup returns no rows, the
                    ' attempt ends with every ByRef output unchanged.
                    account_id = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("account_id"))
                    ' ----------------------------------------
                    ' Get # of Licensed clients from v_obreren_license
                    ' ----------------------------------------
                    sql = "SELECT *,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                    sql = sql & "from v_obreren_license "
                    sql = sql & "where account_id = '" & account_id & "' "
                    sql = sql & "and site_id  = '[SID]' "
                    sql = sql & "and " & random_and_for_query()
                    If frmMainPage.log_sql_statements = -1 Then
                        obreren_log(product_id + ", Get License Info", ">>>>>QUERY(1):  " & Replace(sql, "obreren_", "table_name_"))
                    End If
                    webdata_functions.webdata_sql = sql
                    webdata.ShowDialog()
                    If webdata_functions.webdata_rowcnt > 0 Then

                        ' Each product reads its own limit column. A product_id not listed here,
                        ' including "" after a failed product lookup, leaves max_client at its
                        ' default 0, so the check below ends in "NOTLICENSED".
                        Select Case product_id
                            Case "FSB"
                                max_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("max_fsb_count"))
                            Case "FSCA"
                                max_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("max_fsca_count"))
                            Case "FSC"
                                max_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("max_fsc_count"))
                            Case "SPCA"
                                max_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("max_spca_count"))
                            Case "SPC"
                                max_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("max_spc_count"))
                            Case "DSHUTTLE"
                                max_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("max_ds_count"))
                        End Select
                    Else
                        ' The string "0" converts implicitly to the Integer 0 here and in the
                        ' licensed_client assignment below.
                        max_client = "0"
                    End If

                    ' ----------------------------------------
                    ' Get # of Licensed Clients
                    ' ----------------------------------------
                    sql = "SELECT count(*) as cnt,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                    sql = sql & "from v_obreren_license_type "
                    sql = sql & "where account_id = '" & account_id & "' "
                    ' This count covers the whole account for the product, across all computers
                    ' and users.
                    sql = sql & "and product_id  = '" & product_id & "' "
                    sql = sql & "and " & random_and_for_query()
                    If frmMainPage.log_sql_statements = -1 Then
                        obreren_log(product_id + ", Get License Info", ">>>>>QUERY(1):  " & Replace(sql, "obreren_", "table_name_"))
                    End If
                    webdata_functions.webdata_sql = sql
                    webdata.ShowDialog()
                    If webdata_functions.webdata_rowcnt > 0 Then
                        licensed_client = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("cnt"))
                    Else
                        licensed_client = "0"
                    End If
                    '------------------------------------------
                    ' Get License Information for this client PC
                    '------------------------------------------
                    sql = "SELECT *,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
                    sql = sql & "from v_obreren_license_type "
                    sql = sql & "where account_id = '" & account_id & "' "
                    sql = sql & "and computer_id  = '" & Environment.MachineName.ToString & "' "
                    sql = sql & "and product_id  = '" & product_id & "' "
                    sql = sql & "and license_id = '" & Replace(Environment.UserName.ToString, "'", "''") & "' "
                    sql = sql & "and " & random_and_for_query()
                    If frmMainPage.log_sql_statements = -1 Then
                        obreren_log(product_id + ", Get License Info", ">>>>>QUERY(1):  " & Replace(sql, "obreren_", "table_name_"))
                    End If
                    webdata_functions.webdata_sql = sql
                    webdata.ShowDialog()
                    ' No row for this computer, product and user means a first run here. With max
                    ' 5 and 3 in use, it grants a trial. With 5 of 5 in use, it sets "TOMANY".
                    ' With a limit of 0, it sets "NOTLICENSED".
                    If webdata_functions.webdata_rowcnt = 0 Then
                        If Int(licensed_client) < Int(max_client) Then
                            license_checked = -1
                            license_sw = "OK" ' passed initial test

                            license_type = "TRIAL"

                            ' These two account ids get a 50-year expiration; every other account
                            ' gets 30 days from now.
                            If account_id = "844899929" Or account_id = "549226043" Then
                                license_expiration_date = DateAdd(DateInterval.Year, 50, Now())
                            Else
                                license_expiration_date = DateAdd(DateInterval.Day, 30, Now())
                            End If

                            ' ----------------------------------------
                            ' First time user let's add them to the license table
                            ' ----------------------------------------
                            sql = "insert into obreren_license (account_id,  product_id, license_id, computer_id, product_version) "
                            sql = sql + "select "
                            sql = sql + "'" & account_id & "',"
                            sql = sql + "'" & product_id & "',"
                            sql = sql + "'" & Replace(Environment.UserName.ToString, "'", "''") & "',"
                            sql = sql + "'" & Environment.MachineName.ToString & "',"
                            sql = sql + "'" & current_version & "' "
                            sql = sql + "where " & random_and_for_query()
                            If frmMainPage.log_sql_statements = -1 Then
                                obreren_log(product_id + ", Get License Info", ">>>>>QUERY(1):  " & Replace(sql, "obreren_", "table_name_"))
                            End If
                            webdata_functions.webdata_sql = sql
                            webdata.ShowDialog()
                        Else
                            ' Error - Too many clients - at maximum
                            If max_client = 0 Then
                                license_sw = "NOTLICENSED"
                            Else
                                license_sw = "TOMANY"
                            End If
                        End If
                    Else
                        license_checked = -1
                        license_sw = "OK" ' passed initial test
                        ' An existing row supplies the license type and expiration date directly,
                        ' and both are logged for support.
                        license_type = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("license_type"))
                        obreren_log(product_id + ", Get License Info", "License Expiration Type = " & license_type)
                        license_expiration_date = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("expiration_date"))
                        obreren_log(product_id + ", Get License Info", "License Expiration Date = " & license_expiration_date)
                        'retrieve number of days remaining
                        If license_type = "TRIAL" Then
                            ' DateDiff counts day boundaries from now to the expiration. An
                            ' expiration three days ahead gives 3 and "3 days remaining", 1 takes
                            ' the singular wording, and a past date gives a negative count.
                            rtn_cnt = CInt(DateDiff(DateInterval.Day, Now(), license_expiration_date))
                            If rtn_cnt <> 1 Then
                                frmMainPage.Text = My.Application.Info.Title & " - " & license_type & " (" & rtn_cnt & " days remaining)"
                            Else
                                frmMainPage.Text = My.Application.Info.Title & " - " & license_type & " (" & rtn_cnt & " day remaining)"
                            End If
                        End If
                    End If
                End If
            End If
            ' The pause follows only an attempt that did not succeed, including the second one. A
            ' full failure therefore waits about two seconds on top of the queries.
            If license_checked = 0 Then
                Thread.Sleep(1000)
            End If
        Next

    End Sub
    ''' <summary>
    ''' NoInlining and NoOptimization keep this method as its own unoptimized JIT frame. It finds
    ''' the product by the assembly's ProductName and returns its id and "major.minor" version
    ''' through the ByRef parameters. When nothing matches, both become "".
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Shared Sub get_product_info(ByRef product_id, ByRef current_version)

        Dim sql As String

        sql = "SELECT *,'[" & Now() & "]' as ROWDATE,'[ROWEND]' as ROWEND "
        sql = sql & "from obreren_product "
        sql = sql & "where product_name = '" & My.Application.Info.ProductName & "' "
        ' Results are ordered by version_major and then version_minor, and only row 1 of that
        ' order is read. version_major 3 and version_minor 7 give "3.7".
        sql = sql & "order by version_major, version_minor"
        webdata_functions.webdata_sql = sql
        webdata.ShowDialog()
        If webdata_functions.webdata_rowcnt > 0 Then
            product_id = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("product_id"))
            current_version = webdata_functions.webdata_fields(1, webdata_functions.get_column_id("version_major")) & "." & webdata_functions.webdata_fields(1, webdata_functions.get_column_id("version_minor"))
        Else
            product_id = ""
            current_version = ""
        End If

    End Sub
    ''' <summary>
    ''' NoInlining and NoOptimization keep this method as its own unoptimized JIT frame. It rewrites
    ''' the log through a ".new" file that keeps only lines dated within trim_days. It then deletes
    ''' the original and renames the new file into its place. Every error is swallowed, so a failure
    ''' never reaches the caller.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Shared Sub trim_log_file()

        ' ----------------------------------------------
        ' Check to see if we need to clean out the log file
        ' ----------------------------------------------
        Dim row_date As String
        Dim Write As StreamWriter
        Dim line As String
        Dim file_path As String
        Dim file_path_new As String
        Dim trim_days As Integer

        ' This path must match the one in obreren_log, which writes the lines parsed here.
        file_path = System.AppDomain.CurrentDomain.BaseDirectory & "\OBREREN_Log.csv"
        file_path_new = System.AppDomain.CurrentDomain.BaseDirectory & "\OBREREN_Log.new"
        ' DateDiff below must be at least -trim_days, so with 2 a line from two calendar days ago
        ' is kept and one from three days ago is dropped.
        trim_days = 2 ' up days to keep in log

        Try
            If Dir(file_path) <> "" Then
                Using fileReader As New StreamReader(file_path)
                    Write = File.CreateText(file_path_new)
                    Do
                        line = fileReader.ReadLine
                        If Not (line Is Nothing) Then
                            Try
                                ' InStr is 1-based, so this keeps the text up to and including the
                                ' first space, which is the date part of the Now() stamp
                                ' obreren_log writes. A line with no space gives an empty string,
                                ' CDate throws, and the inner Catch drops that line.
                                row_date = line.Substring(0, InStr(line, " "))
                                If DateDiff(DateInterval.Day, DateTime.Now, CDate(row_date)) >= (trim_days * -1) Then
                                    Write.WriteLine(line)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Loop Until line Is Nothing
                End Using
                ' The reader is already disposed here, so both handles are released before the
                ' original is deleted and the new file is moved over it.
                Write.Close()
                Kill(file_path)
                File.Move(file_path_new, file_path)
                Thread.Sleep(500)
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' NoInlining and NoOptimization keep this method as its own unoptimized JIT frame. It appends
    ''' one "timestamp, routine, msg" line to the CSV log in the base directory. Every exception is
    ''' swallowed, so logging cannot throw into its many callers.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Shared Sub obreren_log(ByVal routine, ByVal msg)

        ' ----------------------------------------------
        ' Log Errors/notable events for supportability
        ' ----------------------------------------------

        Dim file_path As String
        Dim Write As StreamWriter
        Dim tmp_msg As String

        Try
            ' ----------------------------------------------
            ' Truncate anything after vbcrlf 
            ' ----------------------------------------------
            If InStr(msg, vbCrLf) > 0 Then
                tmp_msg = msg
                ' InStr is 1-based. For "abc" & vbCrLf & "def" it returns 4, and Substring(0, 3)
                ' keeps "abc".
                msg = tmp_msg.Substring(0, InStr(tmp_msg, vbCrLf) - 1)
            End If

            file_path = System.AppDomain.CurrentDomain.BaseDirectory & "\OBREREN_Log.csv"
            If Dir(file_path) <> "" Then
                Write = File.AppendText(file_path)
            Else
                Write = File.CreateText(file_path)
            End If
            ' The line starts with the Now() text, because trim_log_file reads the date from
            ' before the first space.
            Write.WriteLine(Now() & ", " & routine & ", " & msg)
            Write.Close()
        Catch ex As Exception
        End Try

    End Sub
End Class
