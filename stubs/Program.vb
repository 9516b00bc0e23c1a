' Stand-in for the vendor's account service (and the SharePoint stand-in): one console program
' listening on 127.0.0.1 only. Usage: stand_in.exe [port (8090)] [data folder (data beside the exe)]
Imports System.IO
Imports System.Net

Module Program

    Sub Main(ByVal args() As String)
        Dim port As String = "8090"
        Dim data_folder As String
        Dim prefix As String
        Dim listener As HttpListener
        Dim context As HttpListenerContext

        data_folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        If args.Length > 0 Then
            port = args(0)
        End If
        If args.Length > 1 Then
            data_folder = args(1)
        End If
        data_folder = Path.GetFullPath(data_folder)
        Directory.CreateDirectory(data_folder)
        account_service.create_database(data_folder)

        prefix = "http://127.0.0.1:" & port & "/"
        listener = New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("stand_in data folder " & data_folder)
        Console.WriteLine("stand_in listening on " & prefix)
        Console.Out.Flush()

        Do
            context = Nothing
            Try
                context = listener.GetContext()
                If LCase(context.Request.Url.AbsolutePath) = "/dbquery/dbquery_mdp.aspx" Then
                    account_service.handle_request(context, data_folder)
                Else
                    sharepoint_stand_in.handle_request(context, data_folder)
                End If
            Catch ex As Exception
                Console.WriteLine("stand_in, request failed: " & ex.ToString)
                Try
                    If Not context Is Nothing Then
                        context.Response.StatusCode = 500
                        context.Response.Close()
                    End If
                Catch ex2 As Exception
                End Try
            End Try
        Loop
    End Sub

    ' Answers a request with the given status, content type and body, and closes it.
    Public Sub send_bytes(ByVal context As HttpListenerContext, ByVal status As Integer, ByVal content_type As String, ByVal body() As Byte)
        context.Response.StatusCode = status
        context.Response.ContentType = content_type
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

End Module
