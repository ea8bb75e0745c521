' Drives the served card as a browser does: a GET, then form posts carrying the page's own fields.
Public Class CardPage
    ''' <summary>
    ''' One client shared by all pages. Its address comes from ANTENATAL_URL, else port 8080 on this
    ''' machine.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient With {.BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("ANTENATAL_URL"), "http://127.0.0.1:8080"))}
    Private ReadOnly Url As String
    Public Html As String
    Public ReadOnly Fields As New Dictionary(Of String, String)

    Public Sub New(ByVal patientNo As String, Optional ByVal visitNo As String = "1")
        ' Every page uses doctor D01 and the same visit date; the patient and visit number choose
        ' the consultation.
        Url = "/EMR_AntenatalCard.aspx?pt_no=" & patientNo & "&VisitNo=" & visitNo & "&DoCode=D01&VisitDate=15/12/2026"
        Load(Client.GetStringAsync(Url).Result)
    End Sub

    Public Shared Function NewPatient() As String
        ' Each test gets a new random patient, so no test sees another test's saved cards.
        Return "T" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\b" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    Private Sub Load(ByVal page As String)
        Html = page
        Fields.Clear()
        ' Hidden inputs include ASP.NET's view state and event validation, so posting Fields back
        ' keeps the page's server state.
        For Each m As Match In Regex.Matches(page, "<input [^>]*type=""(text|hidden)""[^>]*>")
            Fields(Attr(m.Value, "name")) = Attr(m.Value, "value")
        Next
        For Each m As Match In Regex.Matches(page, "<textarea name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            ' A browser drops the line break after the opening textarea tag, so it is dropped here
            ' too.
            Fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value).TrimStart(ControlChars.Cr, ControlChars.Lf)
        Next
        For Each m As Match In Regex.Matches(page, "<select name=""([^""]+)"".*?</select>", RegexOptions.Singleline)
            Dim opt As Match = Regex.Match(m.Value, "<option selected=""selected"" value=""([^""]*)""")
            ' As a browser posts it: the selected option, else the first one.
            Fields(m.Groups(1).Value) = If(opt.Success, opt, Regex.Match(m.Value, "<option value=""([^""]*)""")).Groups(1).Value
        Next
    End Sub

    ' The names of a repeater's controls of that id, in the page's order; the last one is the footer's.
    Public Function Names(ByVal repeater As String, ByVal id As String) As List(Of String)
        ' Matches ASP.NET's naming of repeater controls, repeater$ctlNN$id.
        Return Regex.Matches(Html, "name=""(" & repeater & "\$ctl\d+\$" & id & ")""").Select(Function(m) m.Groups(1).Value).ToList
    End Function

    Public Function Footer(ByVal repeater As String, ByVal id As String) As String
        Return Names(repeater, id).Last
    End Function

    ' Sets the fields of a repeater's footer, id and value in turn.
    Public Sub Fill(ByVal repeater As String, ByVal ParamArray idValues() As String)
        ' Steps through id and value pairs, resolving each id to the footer's control name.
        For i As Integer = 0 To idValues.Length - 1 Step 2
            Fields(Footer(repeater, idValues(i))) = idValues(i + 1)
        Next
    End Sub

    ' Posts the form back: an image button clicked, btSave, or btnNew through __doPostBack.
    Public Sub Post(ByVal clicked As String)
        ' A copy is posted, so the click's extra keys never enter Fields.
        Dim form As New Dictionary(Of String, String)(Fields)
        If clicked = "btSave" Then
            form("btSave") = "Save"
        ElseIf clicked = "btnNew" Then
            form("__EVENTTARGET") = "btnNew"
        Else
            ' ASP.NET treats an image button as clicked when its name.x and name.y coordinates are
            ' posted.
            form(clicked & ".x") = "5"
            form(clicked & ".y") = "5"
        End If
        Using response As HttpResponseMessage = Client.PostAsync(Url, New FormUrlEncodedContent(form)).Result
            ' A non-success status throws. Otherwise the response becomes the page, replacing Html
            ' and Fields.
            Load(response.EnsureSuccessStatusCode.Content.ReadAsStringAsync.Result)
        End Using
    End Sub

    Public Function Shows(ByVal kind As String, ByVal message As String) As Boolean
        ' Messages are matched as the text of the page's ShowError script call.
        Return Html.Contains("ShowError('" & kind & "','" & message & "')")
    End Function
End Class
