' Stand-in for the vendor's account service (dbquery_mdp.aspx): runs each posted statement on
' the SQLite database data_folder/account.db and answers <webdata> XML. It is the licence server
' too and always refuses: a statement naming a licence table gets no rows and changes nothing.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Mono.Data.Sqlite

Public Module account_service

    Private ReadOnly licence_tables As New Regex("\b(mdp_license|obreren_license|v_obreren_license|v_obreren_license_type)\b", RegexOptions.IgnoreCase)

    ''' <summary>Creates account.db from schema.sql (beside the exe) when it does not exist.</summary>
    Public Sub create_database(ByVal data_folder As String)
        Dim db_file As String
        Dim connection As SqliteConnection
        Dim command As SqliteCommand

        db_file = Path.Combine(data_folder, "account.db")
        If File.Exists(db_file) Then
            Exit Sub
        End If
        Try
            connection = New SqliteConnection("Data Source=" & db_file)
            connection.Open()
            command = connection.CreateCommand()
            command.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
            command.ExecuteNonQuery()
            connection.Close()
            Console.WriteLine("account service: created " & db_file)
        Catch ex As Exception
            Console.WriteLine("account service, create database: " & ex.ToString)
            SqliteConnection.ClearAllPools()
            Try
                File.Delete(db_file)
            Catch ex2 As Exception
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>Turns the client's T-SQL into SQLite's; '[SID]' becomes the parameter @site_id.</summary>
    Public Function translate_sql(ByVal sql As String, ByVal site_id As String) As String
        ' delete <table> where ... -> delete from <table> where ...
        sql = Regex.Replace(sql, "(^|;)(\s*delete)\s+(?!from\s)", "$1$2 from ", RegexOptions.IgnoreCase)
        ' The quoted token is a parameter; spaces keep it apart from a following "and".
        sql = Replace(sql, "'[SID]'", " @site_id ")
        sql = Replace(sql, "[SID]", Replace(site_id, "'", "''"))
        Return sql
    End Function

    Public Sub handle_request(ByVal context As System.Net.HttpListenerContext, ByVal data_folder As String)
        Dim body As String
        Dim form As System.Collections.Specialized.NameValueCollection
        Dim sql As String
        Dim site_id As String
        Dim answer As String
        Dim status As Integer = 200
        Dim content_type As String = "text/xml; charset=utf-8"
        Dim bytes() As Byte

        Try
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            form = System.Web.HttpUtility.ParseQueryString(body, Encoding.UTF8)
            sql = form("sql")
            site_id = form("site_id")
            If sql Is Nothing Then
                sql = context.Request.QueryString("sql")
                site_id = context.Request.QueryString("site_id")
            End If
            If sql Is Nothing Then sql = ""
            If site_id Is Nothing Then site_id = ""
            sql = translate_sql(sql, site_id)

            If licence_tables.IsMatch(sql) Then
                Console.WriteLine("account service [" & site_id & "] licence refused: " & sql)
                answer = "<webdata><columns /></webdata>"
            Else
                Console.WriteLine("account service [" & site_id & "]: " & sql)
                answer = run_sql(data_folder, sql, site_id)
            End If
        Catch ex As Exception
            Console.WriteLine("account service, error: " & ex.Message)
            status = 500
            content_type = "text/plain; charset=utf-8"
            answer = ex.Message
        End Try

        bytes = New UTF8Encoding(False).GetBytes(answer)
        send_bytes(context, status, content_type, bytes)
    End Sub

    ''' <summary>Runs sql with account.db attached as dbo, so dbo.name and name both resolve.</summary>
    Private Function run_sql(ByVal data_folder As String, ByVal sql As String, ByVal site_id As String) As String
        Dim i As Integer
        Dim text As New StringWriter()
        Dim writer As XmlTextWriter

        create_database(data_folder)
        Using connection As New SqliteConnection("Data Source=:memory:")
            connection.Open()
            Using attach As SqliteCommand = connection.CreateCommand()
                attach.CommandText = "attach database @db_file as dbo"
                attach.Parameters.AddWithValue("@db_file", Path.Combine(data_folder, "account.db"))
                attach.ExecuteNonQuery()
            End Using
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = sql
                If InStr(sql, "@site_id") > 0 Then
                    command.Parameters.AddWithValue("@site_id", site_id)
                End If
                Using reader As SqliteDataReader = command.ExecuteReader()
                    writer = New XmlTextWriter(text)
                    writer.WriteStartElement("webdata")
                    writer.WriteStartElement("columns")
                    For i = 0 To reader.FieldCount - 1
                        writer.WriteElementString("column", reader.GetName(i))
                    Next
                    writer.WriteEndElement()
                    If reader.FieldCount > 0 Then
                        While reader.Read()
                            writer.WriteStartElement("row")
                            For i = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then
                                    writer.WriteElementString("value", "")
                                Else
                                    writer.WriteElementString("value", Convert.ToString(reader.GetValue(i), System.Globalization.CultureInfo.InvariantCulture))
                                End If
                            Next
                            writer.WriteEndElement()
                        End While
                    End If
                    writer.WriteEndElement()
                    writer.Close()
                End Using
            End Using
        End Using
        Return text.ToString()
    End Function

End Module
