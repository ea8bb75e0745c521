' One test a job of the antenatal card, through the page as it is served (host/serve test).
Public Class AntenatalCardTests
    Private Const Course As String = "rptCourseDetail"
    Private Const Investigations As String = "rptInvestigations"

    ''' <summary>
    ''' Reads the last loaded value of each control of that id in the repeater, in page order.
    ''' </summary>
    Private Shared Function Values(ByVal card As CardPage, ByVal repeater As String, ByVal id As String) As String()
        Return card.Names(repeater, id).Select(Function(n) card.Fields(n)).ToArray
    End Function

    <Fact>
    Public Sub OpenShowsTheSavedCardAndEarlierVisitsRowsWithoutButtons()
        Dim patientNo As String = CardPage.NewPatient
        Dim card As New CardPage(patientNo, "1")
        Dim groups As String() = Regex.Matches(card.Html, "<option[^>]*>([^<]*)</option>").Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal("--Select Blood Group--", groups(0))
        ' After the sign is trimmed, each group appears twice, so each group is listed in a
        ' positive and a negative form, sorted by group.
        Assert.Equal({"A", "A", "AB", "AB", "B", "B", "O", "O"}, groups.Skip(1).Select(Function(g) g.TrimEnd("+"c, "-"c)))

        ' One value per card field, set before the save and compared field by field after the same
        ' visit is reopened.
        Dim typed As New Dictionary(Of String, String) From {
            {"txtHusband", "Ravi"}, {"txtML", "12 weeks"}, {"txtPastMc", "Regular"}, {"txtUpt", "01/10/2026"}, {"txtGravida", "2"},
            {"txtPara", "1"}, {"txtAbortion", "1"}, {"txtLive", "1"}, {"txtLMP", "01/09/2026"}, {"txtEstimated", "08/06/2027"},
            {"cmb_bloodgroup", "BPOS"}, {"txtICT", "Negative"}, {"txtMaternal", "Married 4 years"}, {"txtFoetal", "Normal"},
            {"txtPOH1", "FTND 2024"}, {"txtPOH2", "b"}, {"txtPOH3", "c"}, {"txtPOH4", "d"}, {"txtPOH5", "e"}, {"txtMedical", "Asthma"},
            {"txtSurgical", "None"}, {"txtAllergy", "Penicillin"}, {"txtOthers", "o"}, {"txtAnc", "Folic acid"}, {"txtRemarks", "Review in 4 weeks"}}
        For Each field In typed
            card.Fields(field.Key) = field.Value
        Next
        ' Footer values posted with the save become a stored row, as the asserts after reopening
        ' show.
        card.Fill(Course, "txtfooterdate", "01/12/2026", "txtfooterWeight", "60", "txtFooterAdvice", "Rest")
        card.Fill(Investigations, "txtDate", "02/12/2026", "txtHb", "11.5", "txtHIV", "Negative")
        card.Post("btSave")

        ' A fresh GET reads back what the database holds, not the posted form.
        card = New CardPage(patientNo, "1")
        For Each field In typed
            Assert.Equal(field.Value, card.Fields(field.Key))
        Next
        Assert.Equal({"01/12/2026"}, Values(card, Course, "hidDate"))
        Assert.Equal({"Rest"}, Values(card, Course, "hidAdvice"))
        Assert.Equal({"11.5"}, Values(card, Investigations, "hidhb"))
        ' The open visit's own row has its edit button.
        Assert.Single(card.Names(Course, "imgEdit"))

        ' Saving visit 2 of the same patient gives its card the start key of visit 1's card, so
        ' visit 1's course row appears here.
        Dim second As New CardPage(patientNo, "2")
        second.Fields("txtHusband") = "Ravi"
        second.Post("btSave")
        Assert.Equal({"01/12/2026"}, Values(second, Course, "hidDate"))
        ' Rows of an earlier consultation are shown without edit or delete buttons.
        Assert.Empty(second.Names(Course, "imgEdit"))
        Assert.Empty(second.Names(Course, "imgDelete"))
    End Sub

    <Fact>
    Public Sub CourseGridAddsEditsAndDeletesRows()
        Dim card As New CardPage(CardPage.NewPatient)
        card.Post(card.Footer(Course, "imgAdd"))
        ' An add with an empty footer date is refused with a warning.
        Assert.True(card.Shows("Warning", "Date cannot be blank"))
        card.Fill(Course, "txtfooterdate", "31/02/2026")
        card.Post(card.Footer(Course, "imgAdd"))
        Assert.True(card.Shows("Warning", "Invalid Date "))
        Assert.Empty(card.Names(Course, "hidDate"))

        card.Fill(Course, "txtfooterdate", "01/12/2026", "txtfooterWeight", "60")
        card.Post(card.Footer(Course, "imgAdd"))
        card.Fill(Course, "txtfooterdate", "08/12/2026", "txtfooterBP", "120/80")
        card.Post(card.Footer(Course, "imgAdd"))
        Assert.Equal({"01/12/2026", "08/12/2026"}, Values(card, Course, "hidDate"))

        ' After row 0 is edited and row 1 deleted, the next add appends: the rows are 01/12 and
        ' 15/12, not 15/12 in place of row 0.
        card.Post(card.Names(Course, "imgEdit")(0))
        card.Post(card.Names(Course, "imgDelete")(1))
        card.Fill(Course, "txtfooterdate", "15/12/2026")
        card.Post(card.Footer(Course, "imgAdd"))
        Assert.Equal({"01/12/2026", "15/12/2026"}, Values(card, Course, "hidDate"))

        ' Edit copies row 0's values into the footer. The next add writes the changed weight back
        ' into row 0 in place, and row 1's weight stays empty.
        card.Post(card.Names(Course, "imgEdit")(0))
        Assert.Equal("60", card.Fields(card.Footer(Course, "txtfooterWeight")))
        card.Fill(Course, "txtfooterWeight", "61")
        card.Post(card.Footer(Course, "imgAdd"))
        Assert.Equal({"61", ""}, Values(card, Course, "hidWeight"))
    End Sub

    <Fact>
    Public Sub InvestigationsGridAddsEditsAndDeletesRows()
        Dim card As New CardPage(CardPage.NewPatient)
        card.Post(card.Footer(Investigations, "imgAdd"))
        Assert.True(card.Shows("Warning", "Obstetric Date cannot be blank"))
        card.Fill(Investigations, "txtDate", "31/02/2026")
        card.Post(card.Footer(Investigations, "imgAdd"))
        Assert.True(card.Shows("Warning", "Invalid Date "))
        Assert.Empty(card.Names(Investigations, "hidDate"))

        card.Fill(Investigations, "txtDate", "01/12/2026", "txtHb", "11")
        card.Post(card.Footer(Investigations, "imgAdd"))
        card.Fill(Investigations, "txtDate", "08/12/2026", "txtRBS", "90")
        card.Post(card.Footer(Investigations, "imgAdd"))
        Assert.Equal({"01/12/2026", "08/12/2026"}, Values(card, Investigations, "hidDate"))

        ' Editing row 1 loads its RBS 90 into the footer. Adding puts 95 back into row 1, and row
        ' 0's RBS stays empty.
        card.Post(card.Names(Investigations, "imgEdit")(1))
        Assert.Equal("90", card.Fields(card.Footer(Investigations, "txtRBS")))
        card.Fill(Investigations, "txtRBS", "95")
        card.Post(card.Footer(Investigations, "imgAdd"))
        Assert.Equal({"", "95"}, Values(card, Investigations, "hidRBS"))

        card.Post(card.Names(Investigations, "imgDelete")(0))
        Assert.Equal({"08/12/2026"}, Values(card, Investigations, "hidDate"))
    End Sub

    <Fact>
    Public Sub SaveStoresTheCardAndChecksItsDates()
        Dim patientNo As String = CardPage.NewPatient
        Dim card As New CardPage(patientNo)
        card.Fields("txtLMP") = "31/02/2026"
        ' An invalid LMP stops the save before anything is stored, so a fresh load of the patient
        ' still has no consultation key.
        card.Post("btSave")
        Assert.True(card.Shows("Warning", "Select valid LMP"))
        Assert.Equal("", New CardPage(patientNo).Fields("hidOPNKey"))

        card.Fields("txtLMP") = "01/09/2026"
        card.Fill(Course, "txtfooterWeight", "60")
        card.Post("btSave")
        ' A footer holding only a weight counts as a course row, and it needs a date before the
        ' card can save.
        Assert.True(card.Shows("Warning", "Date cannot be blank"))

        card.Fields("txtRemarks") = "No blood group"
        card.Fill(Course, "txtfooterdate", "31/02/2026")
        card.Post("btSave")
        Assert.True(card.Shows("Warning", "Invalid Date "))
        ' The refused save keeps the typed invalid date in the footer.
        Assert.Equal("31/02/2026", card.Fields(card.Footer(Course, "txtfooterdate")))
        card.Fill(Course, "txtfooterdate", "01/12/2026")
        card.Fill(Investigations, "txtDate", "31/02/2026")
        card.Post("btSave")
        ' An invalid investigation footer date also blocks the save, and still no consultation is
        ' stored.
        Assert.True(card.Shows("Warning", "Invalid Date "))
        Assert.Equal("", New CardPage(patientNo).Fields("hidOPNKey"))

        card.Fill(Investigations, "txtDate", "")
        ' With the investigation footer emptied, the save succeeds even though no blood group was
        ' chosen, and the course footer's weight 60 becomes a stored row.
        card.Post("btSave")
        Assert.True(card.Shows("Info", "Data saved successfully"))
        card = New CardPage(patientNo)
        Assert.Equal("No blood group", card.Fields("txtRemarks"))
        Assert.Equal({"60"}, Values(card, Course, "hidWeight"))

        ' Deleting the saved row and saving again removes it from the database, because the save
        ' rewrites the consultation's rows.
        card.Post(card.Names(Course, "imgDelete")(0))
        card.Post("btSave")
        Assert.Empty(New CardPage(patientNo).Names(Course, "hidDate"))
    End Sub

    <Fact>
    Public Sub NewEmptiesTheGridsAndTheTextFields()
        Dim card As New CardPage(CardPage.NewPatient)
        card.Fill(Course, "txtfooterdate", "01/12/2026")
        card.Post(card.Footer(Course, "imgAdd"))
        card.Fill(Investigations, "txtDate", "01/12/2026")
        card.Post(card.Footer(Investigations, "imgAdd"))
        ' New empties both grids on the server and sends a script that clears every text box and
        ' text area in the browser.
        card.Post("btnNew")
        Assert.Empty(card.Names(Course, "hidDate"))
        Assert.Empty(card.Names(Investigations, "hidDate"))
        Assert.Contains("$('input[type=text],textarea').val('');", card.Html)
    End Sub
End Class
