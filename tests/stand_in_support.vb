Imports System.Collections.Specialized
Imports System.Net
Imports System.Text

' ----------------------------------------------
' One stand-in (account service and SharePoint) for the whole test run, on a free port of
' 127.0.0.1 with a data folder of its own; the program's webdata_url points at it.
' ----------------------------------------------
Module stand_in_support
    Private stand_in_process As Process
    Public stand_in_url As String
    Public stand_in_data As String

    Public Sub start_stand_in()
        Dim port As Integer
        Dim probe As Sockets.TcpListener
        Dim line As String
        If stand_in_process Is Nothing Then
            probe = New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            stand_in_data = Path.Combine(Path.GetTempPath(), "spc_stand_in_" & port)
            Directory.CreateDirectory(stand_in_data)
            stand_in_process = Process.Start(New ProcessStartInfo("mono", """" & Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/../../../../stubs/bin/Debug/net48/stand_in.exe") & """ " & port & " """ & stand_in_data & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() stand_in_process.Kill()
            ' The tests run in an AppDomain of their own, which is unloaded rather than exited.
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() stand_in_process.Kill()
            Do
                line = stand_in_process.StandardOutput.ReadLine()
            Loop Until line Is Nothing OrElse line.Contains("listening")
            ' The rest of its output is drained, so a full pipe never stops it.
            stand_in_process.StandardOutput.BaseStream.CopyToAsync(Stream.Null)
            stand_in_url = "http://127.0.0.1:" & port
        End If
        SPCollector.webdata_functions.webdata_url = stand_in_url & "/dbquery/dbquery_mdp.aspx"
    End Sub

    ' Runs one statement on the account service stand-in and gives back its <webdata> answer.
    Public Function service_sql(ByVal sql As String, Optional ByVal site_id As String = "") As XDocument
        Dim client As New WebClient
        start_stand_in()
        Return XDocument.Parse(Encoding.UTF8.GetString(client.UploadValues(stand_in_url & "/dbquery/dbquery_mdp.aspx", New NameValueCollection From {{"sql", sql}, {"site_id", site_id}})))
    End Function

    Public Function service_rows(ByVal sql As String) As List(Of String())
        Return service_sql(sql).Root.Elements("row").Select(Function(row) row.Elements("value").Select(Function(v) v.Value).ToArray()).ToList()
    End Function

    Public Sub add_site_user(ByVal site_id As String, ByVal email As String, ByVal password As String, ByVal permission_level As String)
        service_sql("insert into v_mdp_site_user (site_id, user_id, password, first_name, last_name, site_name, permission_level) values ('" & site_id & "', '" & email & "', '" & password & "', 'Ann', 'Smith', 'Site " & site_id & "', '" & permission_level & "')")
    End Sub
End Module
