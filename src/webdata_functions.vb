Imports System.Xml

Module webdata_functions

    ' ----------------------------------------------
    ' Shared state of the webdata dialog: the statement to run, and the rows it
    ' brought back.  webdata_fields(0, j) holds the column names, rows 1 to n the
    ' values; webdata_rowcnt is n + 1 when n rows came back and 0 when none did.
    ' ----------------------------------------------
    Public webdata_url As String = My.Settings.webdata_url
    Public webdata_sql As String = ""
    Public webdata_rowcnt As Integer = 0
    Public webdata_fields(,) As String

    Public Function get_column_id(ByVal column_name As String) As Integer
        Dim j As Integer
        For j = 0 To webdata_fields.GetUpperBound(1)
            If LCase(webdata_fields(0, j)) = LCase(column_name) Then
                Return j
            End If
        Next
        Return -1
    End Function

    Public Sub fill_webdata_fields(ByVal response_xml As String)
        ' ----------------------------------------------
        ' <webdata><columns><column/>...</columns><row><value/>...</row>...</webdata>
        ' ----------------------------------------------
        Dim doc As New XmlDocument
        Dim columns As XmlNodeList
        Dim rows As XmlNodeList
        Dim i As Integer
        Dim j As Integer

        doc.XmlResolver = Nothing
        doc.LoadXml(response_xml)
        columns = doc.SelectNodes("/webdata/columns/column")
        rows = doc.SelectNodes("/webdata/row")
        ReDim webdata_fields(rows.Count, Math.Max(columns.Count - 1, 0))
        For j = 0 To columns.Count - 1
            webdata_fields(0, j) = columns(j).InnerText
        Next
        For i = 1 To rows.Count
            For j = 0 To rows(i - 1).ChildNodes.Count - 1
                webdata_fields(i, j) = rows(i - 1).ChildNodes(j).InnerText
            Next
        Next
        If rows.Count > 0 Then
            webdata_rowcnt = rows.Count + 1
        End If
    End Sub

    Public Sub launch_web_page(ByVal encrypted_string As String)
        ' ----------------------------------------------
        ' Open the vendor web site's page, on the host of the account service, that
        ' takes the encrypted site|user|password|page string.
        ' ----------------------------------------------
        Dim web_address As String
        Try
            web_address = New Uri(webdata_url).GetLeftPart(UriPartial.Authority) & "/weblink.aspx?link=" & Uri.EscapeDataString(encrypted_string)
            obreren_log(product_id & ", Launch Web Page", web_address)
            System.Diagnostics.Process.Start(web_address)
        Catch ex As Exception
            obreren_log(product_id & ", Launch Web Page", "Error(1):  " & ex.ToString)
        End Try
    End Sub

End Module
