Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' ----------------------------------------------
' Runs every test's form work on one UI thread, shows the program's main form
' (its default instance) once, and answers the message boxes the code opens.
' ----------------------------------------------
Module test_support
    ''' <summary>
    ''' Texts of the message boxes answered since the last main_form call; the timer adds to it and
    ''' main_form clears it, so each test sees only its own boxes.
    ''' </summary>
    Public message_texts As New List(Of String)
    ''' <summary>
    ''' Every message box the timer finds gets this result; a test sets it before the action to take
    ''' another answer's branch.
    ''' </summary>
    Public message_answer As DialogResult = DialogResult.OK
    ''' <summary>
    ''' Work items run in order on the single UI thread; the queue object is also the lock that
    ''' guards creating that thread.
    ''' </summary>
    Private ui_queue As New BlockingCollection(Of Action)
    Private ui_thread As Thread
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that created it and only while that thread pumps
    ''' messages, which a modal message box does; it is created once, on the first main_form call.
    ''' </summary>
    Private message_timer As System.Windows.Forms.Timer

    Public ReadOnly Property config_file As String
        Get
            Return Application.StartupPath & "/MDPSPCconfig.xml"
        End Get
    End Property

    Public ReadOnly Property log_file As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory & "/OBREREN_Log.csv"
        End Get
    End Property

    ''' <summary>
    ''' Runs work on the one STA thread and blocks the caller until it ends; work must not call
    ''' on_ui itself, as the thread would wait on its own queue.
    ''' </summary>
    Public Sub on_ui(ByVal work As Action)
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim
        SyncLock ui_queue
            ' The lock lets two callers arriving at once create only one thread.
            If ui_thread Is Nothing Then
                ui_thread = New Thread(Sub()
                                           ' GetConsumingEnumerable blocks while the queue is
                                           ' empty, so the thread lives for the whole run and
                                           ' takes items one at a time in the order added.
                                           For Each queued In ui_queue.GetConsumingEnumerable()
                                               queued()
                                           Next
                                       End Sub)
                ' As a background thread it never keeps the process alive; STA is the apartment
                ' Windows Forms needs for its controls and dialogs.
                ui_thread.IsBackground = True
                ui_thread.SetApartmentState(ApartmentState.STA)
                ui_thread.Start()
            End If
        End SyncLock
        ' Finally sets done even when work throws, so the Wait below never hangs on a failing
        ' test.
        ui_queue.Add(Sub()
                         Try
                             work()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             done.Set()
                         End Try
                     End Sub)
        done.Wait()
        ' Rethrowing through ExceptionDispatchInfo keeps the original stack trace, so the test
        ' fails at the real line.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ' The main form as the program starts it; the first call deletes any saved configuration first.
    Public Function main_form() As SPCollector.frmMainPage
        ' The default instance is created on first access and returned again afterwards, so all
        ' tests share one form and its state.
        Dim form As SPCollector.frmMainPage = Global.SPCollector.My.MyProject.Forms.frmMainPage
        ' Only on the first call: no saved configuration is left, the form is shown, and DoEvents
        ' lets its load work run before the test starts.
        If message_timer Is Nothing Then
            message_timer = New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler message_timer.Tick, AddressOf answer_message_boxes
            message_timer.Start()
            File.Delete(config_file)
            form.Show()
            Application.DoEvents()
        End If
        message_texts.Clear()
        Return form
    End Function

    Private Sub answer_message_boxes(ByVal sender As Object, ByVal e As EventArgs)
        ' The open forms are copied first, because a closing box changes Application.OpenForms
        ' during the loop.
        For Each open_form As Form In Application.OpenForms.Cast(Of Form).ToList()
            If open_form.GetType().Name = "MessageBoxForm" Then
                ' The text is read from the box's private msgbox_text field; setting DialogResult
                ' closes the modal box and hands that answer back to the code that opened it.
                message_texts.Add(CStr(open_form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open_form)))
                open_form.DialogResult = message_answer
            End If
        Next
    End Sub

    Public Sub call_handler(ByVal form As Object, ByVal name As String)
        ' The private handler is invoked with the form itself as sender and EventArgs.Empty; an
        ' unknown name leaves GetMethod with Nothing, and the call fails.
        form.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {form, EventArgs.Empty})
    End Sub

    ' Raises a control's own event (Click, LostFocus, ...) as the user's action would.
    Public Sub raise_event(ByVal target As Control, ByVal on_event As String)
        ' The method is looked up on Control, so only On methods declared there with a single
        ' EventArgs parameter can be raised.
        GetType(Control).GetMethod(on_event, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {EventArgs.Empty})
    End Sub

    Public Function encrypt(ByVal text As String) As String
        ' The program's own key settings are used, so the text matches what the program stores and
        ' sends.
        Return SPCollector.encryption_functions.RijndaelSimple.Encrypt(text, SPCollector.encryption_functions.RijndaelSimple.passPhrase, SPCollector.encryption_functions.RijndaelSimple.saltValue, SPCollector.encryption_functions.RijndaelSimple.hashAlgorithm, SPCollector.encryption_functions.RijndaelSimple.passwordIterations, SPCollector.encryption_functions.RijndaelSimple.initVector, SPCollector.encryption_functions.RijndaelSimple.keySize)
    End Function

    Public Function decrypt(ByVal text As String) As String
        Return SPCollector.encryption_functions.RijndaelSimple.Decrypt(text, SPCollector.encryption_functions.RijndaelSimple.passPhrase, SPCollector.encryption_functions.RijndaelSimple.saltValue, SPCollector.encryption_functions.RijndaelSimple.hashAlgorithm, SPCollector.encryption_functions.RijndaelSimple.passwordIterations, SPCollector.encryption_functions.RijndaelSimple.initVector, SPCollector.encryption_functions.RijndaelSimple.keySize)
    End Function

    Public Sub write_config(ByVal accounts_xml As String, Optional ByVal file_name As String = Nothing)
        ' A null file_name writes to the program's configuration file.
        File.WriteAllText(If(file_name, config_file), "<?xml version=""1.0""?><Configuration>" & accounts_xml & "</Configuration>")
    End Sub

    Public Function account_xml(ByVal site_id As String, ByVal email As String, ByVal password As String) As String
        ' Values go in unescaped and must hold no XML special characters; the site name follows
        ' the same "Site " pattern that add_site_user stores.
        Return "<Account><Site_ID>" & site_id & "</Site_ID><Site_Name>Site " & site_id & "</Site_Name><User_ID>" & encrypt(email) & "</User_ID><User_Password>" & encrypt(password) & "</User_Password><Target_Folder /></Account>"
    End Function

    ' The form as a successful login leaves it: all four tabs shown.
    Public Sub show_all_tabs(ByVal form As SPCollector.frmMainPage)
        form.o_tabs.TabPages.Clear()
        form.o_tabs.TabPages.Add(form.process_documents_tab)
        form.o_tabs.TabPages.Add(form.setup_tab)
        form.o_tabs.TabPages.Add(form.web_site_tab)
        form.o_tabs.TabPages.Add(form.login_tab)
        form.o_login_credentials_changed.Checked = False
    End Sub
End Module
