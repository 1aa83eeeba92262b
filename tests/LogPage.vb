''' <summary>
''' The result edit log page as a browser drives it: a GET with the query string, then postbacks
''' that send the page's own hidden fields back with __EVENTTARGET set to a button.
''' </summary>
Public Class LogPage
    Private Shared ReadOnly Client As New HttpClient()
    Private ReadOnly url As String
    ''' <summary>An input tag, whose quoted values may hold "&gt;".</summary>
    Private Const InputTag As String = "<input(?:[^>""]|""[^""]*"")*>"
    Public Property Html As String

    Private Sub New(ByVal url As String)
        Me.url = url
    End Sub

    Public Shared Function Open(ByVal query As String) As LogPage
        Dim port As String = If(Environment.GetEnvironmentVariable("PORT"), "8080")
        Dim page As New LogPage("http://127.0.0.1:" & port & "/LabResult/ResultEditLogView.aspx?" & query)
        page.Html = Client.GetStringAsync(page.url).Result
        Return page
    End Function

    ''' <summary>Posts the page back as a click on the button with this id.</summary>
    Public Sub Click(ByVal button As String)
        Dim fields As New Dictionary(Of String, String)
        For Each tag As Match In Regex.Matches(Html, InputTag)
            If Attribute(tag.Value, "type") = "hidden" Then fields(Attribute(tag.Value, "name")) = Attribute(tag.Value, "value")
        Next
        fields("__EVENTTARGET") = button
        Dim response = Client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
        Html = response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>The decoded text of the element with this id, inner markup included.</summary>
    Public Function Field(ByVal id As String) As String
        Dim found = Regex.Match(Html, "<(\w+)[^>]*\bid=""" & id & """[^>]*>(.*?)</\1>", RegexOptions.Singleline)
        Assert.True(found.Success, "no element " & id)
        Return WebUtility.HtmlDecode(found.Groups(2).Value).Trim()
    End Function

    ''' <summary>The markup the log was drawn into.</summary>
    Public ReadOnly Property PrintArea As String
        Get
            Dim found = Regex.Match(Html, "id=""PrintAreaDiv""[^>]*>(.*?)</div>\s*<div style=""margin-top: 7px;"">", RegexOptions.Singleline)
            Return found.Groups(1).Value.Trim()
        End Get
    End Property

    Public Function Disabled(ByVal button As String) As Boolean
        Return Regex.Matches(Html, InputTag).First(Function(tag) tag.Value.Contains("id=""" & button & """")).Value.Contains("disabled")
    End Function

    ''' <summary>The four buttons' states in the order |&lt; &lt;&lt; &gt;&gt; &gt;|, "x" for a disabled one.</summary>
    Public ReadOnly Property Buttons As String
        Get
            Return String.Join(" ", {"btnMoveFirst", "btnMovePrev", "btnMoveNext", "btnMoveLast"}.Select(Function(b) If(Disabled(b), "x", "o")))
        End Get
    End Property

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Dim found = Regex.Match(tag, "\b" & name & "=""([^""]*)""")
        Return If(found.Success, WebUtility.HtmlDecode(found.Groups(1).Value), "")
    End Function
End Class

''' <summary>
''' The tests' own rows in the page's database, each keyed by a fresh invoice line.
''' </summary>
Public Module Db
    Public Const ConnectionString As String = "Host=127.0.0.1;Port=5432;Database=labresult;Username=labresult;Password=labresult"

    Public Sub Run(ByVal sql As String, ParamArray values() As Object)
        Using connection As New NpgsqlConnection(ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                For index As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & index, If(values(index), DBNull.Value))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A new invoice line of patient PT-7 (Asha Menon), invoiced 01/12/2026 09:30:00 AM.</summary>
    Public Function NewInvoiceLine() As String
        Dim line As String = Guid.NewGuid().ToString("N").Substring(0, 16)
        Run("INSERT INTO invoice (bm_no, bmd_date, pt_no, ptc_name) VALUES (@p0, '2026-12-01 09:30:00', 'PT-7', 'Asha Menon')", "B" & line)
        Run("INSERT INTO invoice_line (bmc_slno, bm_no) VALUES (@p0, @p1)", line, "B" & line)
        Return line
    End Function
End Module
