Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

''' <summary>
''' Antenatal card page. It loads the card for the visit named by the request values DoCode,
''' VisitNo, pt_no and VisitDate. The user builds two in-memory grids: course visits and obstetric
''' investigations. The whole card is then saved in one call. Between postbacks, grid rows live only
''' in hidden inputs inside repeater items. Each grid command rebuilds a DataTable from those inputs
''' and rebinds, so the repeaters' items are the only record of unsaved rows.
''' </summary>
Public Class EMR_AntenatalCard
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' These control fields are matched to the markup by ID. The HtmlInputText, HtmlSelect and
    ''' HtmlTextArea fields hold the card's header values. LoadAntenatalCard fills them and
    ''' SaveCourseDetails reads them back.
    ''' </summary>
    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents updateProgress1 As System.Web.UI.UpdateProgress
    Protected WithEvents divTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtHusband As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtML As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPastMc As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtUpt As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtGravida As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPara As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtAbortion As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtLive As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtLMP As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEstimated As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents cmb_bloodgroup As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtICT As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtMaternal As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtFoetal As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents div1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtPOH1 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtPOH2 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtPOH3 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtPOH4 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtPOH5 As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents divPastObstetricHistory As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtMedical As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtSurgical As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtAllergy As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtOthers As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents txtAnc As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents divPastMedicalSurgicalHistory As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' The investigations EditRow command sets this to "E". The next AddRow then overwrites the
    ''' matching row instead of appending one, and clears the flag again.
    ''' </summary>
    Protected WithEvents hdnRemarksMode As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Investigations grid. Each item keeps its values in hidden inputs (hidDate, hidhb, hidPLTcour
    ''' and so on, plus hidSaved, hidRemoved and hidOPNKey). The footer holds the entry textboxes
    ''' (txtDate, txtHb and so on) used both to add and to edit a row.
    ''' </summary>
    Protected WithEvents rptInvestigations As System.Web.UI.WebControls.Repeater
    Protected WithEvents UpdatePanel2 As System.Web.UI.UpdatePanel
    Protected WithEvents txtRemarks As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents divRemarks As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Course-grid counterpart of hdnRemarksMode. It is "E" after EditRow and is cleared by the
    ''' AddRow that applies the edit.
    ''' </summary>
    Protected WithEvents hidMode As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Key of the current consultation, set by LoadAntenatalCard. Rows whose own key is non-zero
    ''' and differs from this one are locked in the course grid. Rows from both grids with such keys
    ''' are left out of the save.
    ''' </summary>
    Protected WithEvents hidOPNKey As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Key the stored course and investigation history is loaded from. LoadAntenatalCard takes it
    ''' from ANN_STARTOPNKEY, using 0 when that is null. btnNew_ServerClick resets it to 0.
    ''' </summary>
    Protected WithEvents hidStartOPNKey As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMode As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Course grid. Items hold hidden inputs (hidDate, hidWeight, hidBP, hidUT, hidPre, hidFHS,
    ''' hidOnExamination, hidAdvice, hidItemSlno, hdnitemOpnkey, hidSaved, hidRemoved). The footer
    ''' holds the txtfooter* entry fields plus hidfooterItemSlno and hdnFootOpnkey.
    ''' </summary>
    Protected WithEvents rptCourseDetail As System.Web.UI.WebControls.Repeater
    Protected WithEvents updPanel1 As System.Web.UI.UpdatePanel
    Protected WithEvents btnNew As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btSave As System.Web.UI.WebControls.Button
    Protected WithEvents AntenatalCard As System.Web.UI.HtmlControls.HtmlForm

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            ' DirectCast throws InvalidCastException if the context's profile is not a
            ' DefaultProfile.
            Return DirectCast(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            ' Typed view of the application instance. DirectCast throws if the running application
            ' object is not the site's global_asax class.
            Return DirectCast(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' All setup runs only on the first request. On postbacks the repeaters are recreated from view
    ''' state, and the command handlers carry the rows forward.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            Dim iGenFunction As New GenFunction
            ' Binding an empty table still creates the repeater's footer item. Every
            ' investigations command reaches the entry inputs through that footer as the
            ' repeater's last control, so it must exist before any command arrives.
            Me.rptInvestigations.DataSource = New DataTable
            Me.rptInvestigations.DataBind()
            ' Gives the course repeater its footer entry row in the same way, before any stored
            ' data is loaded.
            InitialiseRepeater()
            ' setDatePicker is registered here and again after loading. Each RunScript call adds
            ' its own block, so both run on the client.
            RunScript("setDatePicker();")
            Dim BloodBank As New BloodBankBLL, dtDatas As New DataTable, dtView As New DataView
            ' Blood groups are sorted by alias ascending. The alias is shown as text and BG_Code
            ' is stored as the value, which is what SaveCourseDetails sends as BG_CODE.
            dtDatas = BloodBank.GetBloodGroups("", "")
            dtView = dtDatas.DefaultView
            dtView.Sort = "BGC_Alias asc"
            cmb_bloodgroup.Items.Clear()
            cmb_bloodgroup.DataSource = dtView
            cmb_bloodgroup.DataTextField = "BGC_Alias"
            cmb_bloodgroup.DataValueField = "BG_Code"
            cmb_bloodgroup.DataBind()
            ' Placeholder at index 0. SaveCourseDetails stores a blood group only when
            ' SelectedIndex is above 0, so leaving the placeholder selected saves none.
            cmb_bloodgroup.Items.Insert(0, "--Select Blood Group--")
            ' Replaces the empty bindings above with stored header values and grid rows when a
            ' consultation exists for the visit.
            LoadAntenatalCard()
            RunScript("setDatePicker();")
        End If
    End Sub

    ''' <summary>
    ''' Binds an empty table with course columns so the course repeater renders its footer entry
    ''' row. With no stored card, that footer is the only way to add a course row.
    ''' </summary>
    Sub InitialiseRepeater()
        Dim dt As New DataTable
        dt.Columns.Add("AC_DATE")
        dt.Columns.Add("AC_WEIGHT")
        dt.Columns.Add("AC_BP")
        dt.Columns.Add("ACC_UT")
        dt.Columns.Add("AC_PRESENTN")
        dt.Columns.Add("AC_FH")
        dt.Columns.Add("AC_ONEXAM")
        dt.Columns.Add("AC_ADVICE")
        dt.Columns.Add("Removed")
        dt.Columns.Add("Saved")

        Me.rptCourseDetail.DataSource = dt
        Me.rptCourseDetail.DataBind()
        RunScript("setDatePicker();")
    End Sub

    ''' <summary>
    ''' Registers JavaScript to run when the page or an update-panel postback renders. With
    ''' addScriptTag, the code is wrapped in a jQuery document-ready handler. The key joins the
    ''' current time, to the second, with a Rnd value. This lets several blocks registered in one
    ''' request get distinct keys, such as an error message followed by setDatePicker. ScriptManager
    ''' ignores a second block with the same type and key.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If

        ' Rnd with a positive argument returns the next value of the VB random sequence in [0, 1).
        ' Only its role in making the key differ matters here.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Handles investigations grid commands. AddRow validates the footer date, copies every item's
    ''' hidden values into a table, then overwrites the row being edited or appends a new one, and
    ''' rebinds. EditRow copies one item's values into the footer inputs. DeleteRow rebinds without
    ''' the chosen unsaved row, or keeps a saved one flagged Removed="T". ViewState("Added") tells
    ''' btSave_Click whether an AddRow completed.
    ''' </summary>
    Protected Sub rptInvestigations_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptInvestigations.ItemCommand
        Try


            ' Columns mirror an item's hidden inputs. Saved and Removed hold "T"/"F" flags, and
            ' OPN_KEY is the consultation the row belongs to. All columns are strings, so the
            ' Select filters below compare text.
            Dim dt As New DataTable, i As Integer, iGenFunction As New GenFunction, dr As DataRow, intMax As Integer = 0, dtDate As Date
            dt.Columns.Add("ORN_SLNo")
            dt.Columns.Add("ORD_DATE")
            dt.Columns.Add("ORC_HAEMOGLOBIN")
            dt.Columns.Add("ORC_PLATELET")
            dt.Columns.Add("ORC_BT")
            dt.Columns.Add("ORC_CT")
            dt.Columns.Add("ORC_HBSAG")
            dt.Columns.Add("ORC_VRDL")
            dt.Columns.Add("ORC_HIV")
            dt.Columns.Add("ORC_TSH")
            dt.Columns.Add("ORC_GTT")
            dt.Columns.Add("ORC_RBS")
            dt.Columns.Add("Removed")
            dt.Columns.Add("Saved")
            dt.Columns.Add("OPN_KEY")

            Dim curItem As Control
            Dim j As Integer = 0
            Dim strValue As String()
            ' Cleared on every command. btSave_Click therefore sees "Y" only when this call's
            ' AddRow reached its rebind.
            ViewState("Added") = ""
            Select Case e.CommandName
                Case "AddRow"
                    ' The repeater's last control is the footer item; FindControl on its first
                    ' child resolves the footer's entry inputs.
                    curItem = rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).Controls(0)
                    ' A blank date stops the add before anything is rebound, leaving
                    ' ViewState("Added") empty so a pending save is abandoned.
                    If CType(curItem.FindControl("txtDate"), HtmlInputText).Value = "" Then
                        RunScript("ShowError('Warning','Obstetric Date cannot be blank');")
                        CType(curItem.FindControl("txtDate"), HtmlInputText).Focus()
                        Return
                    Else
                        ' A date of only spaces is not "", so it passes the check above. It is
                        ' caught here as invalid after trimming.
                        If CType(curItem.FindControl("txtDate"), HtmlInputText).Value.Trim.Length > 0 Then
                            ' ConvertToDate reports whether the text parses as dd/MM/yyyy. Only
                            ' that result is used; the parsed dtDate is not read afterwards.
                            If Not (iGenFunction.ConvertToDate(CType(curItem.FindControl("txtDate"), HtmlInputText).Value.Trim, dtDate, "dd/MM/yyyy")) Then
                                iGenFunction.RunScript(Me, "ShowError('Warning','Invalid Date ');", False)
                                CType(curItem.FindControl("txtDate"), HtmlInputText).Focus()
                                Return
                            End If
                        Else
                            iGenFunction.RunScript(Me, "ShowError('Warning','Invalid Date ');", False)
                            CType(curItem.FindControl("txtDate"), HtmlInputText).Focus()
                            Return
                        End If
                    End If


                    ' Every item is copied, including those hidden as removed, so
                    ' saved-but-deleted rows keep their Removed flag through the rebind and still
                    ' reach the save.
                    For i = 0 To Me.rptInvestigations.Items.Count - 1
                        'Update DT from Other Rows
                        dr = dt.NewRow
                        dr("ORN_SLNo") = CType(rptInvestigations.Items(i).FindControl("hidItemSlno"), HtmlInputHidden).Value
                        dr("ORD_DATE") = CType(rptInvestigations.Items(i).FindControl("hidDate"), HtmlInputHidden).Value
                        dr("ORC_HAEMOGLOBIN") = CType(rptInvestigations.Items(i).FindControl("hidhb"), HtmlInputHidden).Value
                        dr("ORC_PLATELET") = CType(rptInvestigations.Items(i).FindControl("hidPLTcour"), HtmlInputHidden).Value
                        dr("ORC_BT") = CType(rptInvestigations.Items(i).FindControl("hidBT"), HtmlInputHidden).Value
                        dr("ORC_CT") = CType(rptInvestigations.Items(i).FindControl("hidCT"), HtmlInputHidden).Value
                        dr("ORC_HBSAG") = CType(rptInvestigations.Items(i).FindControl("hidHBSAG"), HtmlInputHidden).Value
                        dr("ORC_VRDL") = CType(rptInvestigations.Items(i).FindControl("hidVRDL"), HtmlInputHidden).Value
                        dr("ORC_HIV") = CType(rptInvestigations.Items(i).FindControl("hidHIV"), HtmlInputHidden).Value
                        dr("ORC_TSH") = CType(rptInvestigations.Items(i).FindControl("hidTSH"), HtmlInputHidden).Value
                        dr("ORC_GTT") = CType(rptInvestigations.Items(i).FindControl("hidGTT"), HtmlInputHidden).Value
                        dr("ORC_RBS") = CType(rptInvestigations.Items(i).FindControl("hidRBS"), HtmlInputHidden).Value

                        dr("Removed") = CType(rptInvestigations.Items(i).FindControl("hidRemoved"), HtmlInputHidden).Value
                        dr("Saved") = CType(rptInvestigations.Items(i).FindControl("hidSaved"), HtmlInputHidden).Value
                        dr("OPN_KEY") = CType(rptInvestigations.Items(i).FindControl("hidOPNKey"), HtmlInputHidden).Value
                        dt.Rows.Add(dr)
                        ' intMax ends as the serial of the last item read. Items with serials 1,
                        ' 2, 3 make a new row get serial 4. CInt throws on a blank or non-numeric
                        ' serial; the Catch only logs it, so the add stops.
                        intMax = CInt(dr("ORN_SLNo"))

                    Next

                    'Do not Add any new Row
                    curItem = rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).Controls(0)
                    ' In edit mode, the footer's hidden serial and key name an existing row. That
                    ' row is reused and overwritten below, and the flag is cleared so the
                    ' following add appends. Both columns must match as text: serial "3" with key
                    ' "1205" matches only that row.
                    If dt.Select("ORN_SLNo='" & (CType(curItem.FindControl("hidFooterItemSlno"), HtmlInputHidden)).Value & "' and OPN_KEY='" & (CType(curItem.FindControl("hidFooterOPNKey"), HtmlInputHidden)).Value & "'").Count <> 0 And hdnRemarksMode.Value = "E" Then
                        hdnRemarksMode.Value = ""
                        dr = dt.Select("ORN_SLNo='" & (CType(curItem.FindControl("hidfooterItemSlno"), HtmlInputHidden)).Value & "' and OPN_KEY='" & (CType(curItem.FindControl("hidFooterOPNKey"), HtmlInputHidden)).Value & "'").FirstOrDefault
                    Else
                        'Add new Row
                        dr = dt.NewRow

                        dr("ORN_SLNo") = intMax + 1
                        dr("Saved") = "F"
                        dr("Removed") = "F"
                    End If


                    ' Footer values are copied exactly as typed; only the date has been validated.
                    dr("ORD_DATE") = CType(curItem.FindControl("txtDate"), HtmlInputText).Value
                    dr("ORC_HAEMOGLOBIN") = CType(curItem.FindControl("txtHb"), HtmlInputText).Value
                    dr("ORC_PLATELET") = CType(curItem.FindControl("txtPLTCour"), HtmlInputText).Value
                    dr("ORC_BT") = CType(curItem.FindControl("txtBT"), HtmlInputText).Value
                    dr("ORC_CT") = CType(curItem.FindControl("txtCT"), HtmlInputText).Value
                    dr("ORC_HBSAG") = CType(curItem.FindControl("txtHBSAg"), HtmlInputText).Value
                    dr("ORC_VRDL") = CType(curItem.FindControl("txtVDRL"), HtmlInputText).Value
                    dr("ORC_HIV") = CType(curItem.FindControl("txtHIV"), HtmlInputText).Value
                    dr("ORC_TSH") = CType(curItem.FindControl("txtTSH"), HtmlInputText).Value
                    dr("ORC_GTT") = CType(curItem.FindControl("txtGTT"), HtmlInputText).Value
                    dr("ORC_RBS") = CType(curItem.FindControl("txtRBS"), HtmlInputText).Value

                    ' A fresh entry has an empty footer key, so it takes the current
                    ' consultation's key from hidOPNKey. An edited row keeps the key it was loaded
                    ' with.
                    If CType(curItem.FindControl("hidFooterOPNKey"), HtmlInputHidden).Value = "" Then
                        dr("OPN_KEY") = hidOPNKey.Value
                    Else
                        dr("OPN_KEY") = CType(curItem.FindControl("hidFooterOPNKey"), HtmlInputHidden).Value
                    End If

                    ' Adds the row only when no existing row matches the footer serial and key. An
                    ' edited row is already part of the table, so it is not added twice.
                    If dt.Select("ORN_SLNo='" & (CType(curItem.FindControl("hidFooterItemSlno"), HtmlInputHidden)).Value & "' and OPN_KEY='" & (CType(curItem.FindControl("hidFooterOPNKey"), HtmlInputHidden)).Value & "'").Count = 0 Then
                        dt.Rows.Add(dr)
                    End If
                    ' Commits pending row states before binding. The table is only a transport
                    ' from the hidden inputs to the repeater.
                    dt.AcceptChanges()
                    Me.rptInvestigations.DataSource = dt
                    Me.rptInvestigations.DataBind()
                    ' Read by btSave_Click after it drives this handler directly, as proof that
                    ' the pending entry passed validation.
                    ViewState("Added") = "Y"
                    ' Focus returns to the footer date after rebinding, ready for the next entry.
                    rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).Controls(0).FindControl("txtDate").Focus()

                ' The EditRow argument is the item's serial joined to its key with no separator:
                ' serial 3 and key 1205 give "31205". The matching item's values go into the
                ' footer, with its serial and key in the hidden footer fields, so the next AddRow
                ' finds and overwrites it. Nothing is rebound here.
                Case "EditRow"
                    hdnRemarksMode.Value = "E"
                    With Me.rptInvestigations
                        dt.Clear()
                        For i = 0 To (rptInvestigations.Items.Count - 1)
                            If e.CommandArgument = CType(.Items(i).FindControl("hidItemSlno"), HtmlInputHidden).Value & CType(rptInvestigations.Items(i).FindControl("hidOPNKey"), HtmlInputHidden).Value Then
                                curItem = rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).Controls(0)
                                CType(curItem.FindControl("hidfooterItemSlno"), HtmlInputHidden).Value = CType(rptInvestigations.Items(i).FindControl("hidItemSlno"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtDate"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidDate"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtHb"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidhb"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtPLTCour"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidPLTcour"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtBT"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidBT"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtCT"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidCT"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtHBSAg"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidHBSAG"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtVDRL"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidVRDL"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtHIV"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidHIV"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtTSH"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidTSH"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtGTT"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidGTT"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtRBS"), HtmlInputText).Value = CType(rptInvestigations.Items(i).FindControl("hidRBS"), HtmlInputHidden).Value
                                CType(curItem.FindControl("hidFooterOPNKey"), HtmlInputHidden).Value = CType(rptInvestigations.Items(i).FindControl("hidOPNKey"), HtmlInputHidden).Value
                                curItem = Nothing
                            End If
                        Next i
                    End With

                    rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).Controls(0).FindControl("txtDate").Focus()
                ' The DeleteRow argument is "serial,key", split on the comma into serial and key.
                ' An item is kept when it is not the target, or when it is already saved (hidSaved
                ' "T"). The unsaved target is just left out of the rebound table.
                Case "DeleteRow"
                    With Me.rptInvestigations
                        dt.Clear()
                        strValue = e.CommandArgument.ToString.Split(",")
                        For j = 0 To (rptInvestigations.Items.Count - 1)
                            If strValue(0) <> CType(.Items(j).FindControl("hidItemSlno"), HtmlInputHidden).Value Or strValue(1) <> CType(rptInvestigations.Items(j).FindControl("hidOPNKey"), HtmlInputHidden).Value Or CType(rptInvestigations.Items(j).FindControl("hidSaved"), HtmlInputHidden).Value = "T" Then
                                dr = dt.NewRow
                                intMax = intMax + 1
                                dr("ORN_SLNo") = CType(rptInvestigations.Items(j).FindControl("hidItemSlno"), HtmlInputHidden).Value
                                dr("ORD_DATE") = CType(rptInvestigations.Items(j).FindControl("hidDate"), HtmlInputHidden).Value
                                dr("ORC_HAEMOGLOBIN") = CType(rptInvestigations.Items(j).FindControl("hidhb"), HtmlInputHidden).Value
                                dr("ORC_PLATELET") = CType(rptInvestigations.Items(j).FindControl("hidPLTcour"), HtmlInputHidden).Value
                                dr("ORC_BT") = CType(rptInvestigations.Items(j).FindControl("hidBT"), HtmlInputHidden).Value
                                dr("ORC_CT") = CType(rptInvestigations.Items(j).FindControl("hidCT"), HtmlInputHidden).Value
                                dr("ORC_HBSAG") = CType(rptInvestigations.Items(j).FindControl("hidHBSAG"), HtmlInputHidden).Value
                                dr("ORC_VRDL") = CType(rptInvestigations.Items(j).FindControl("hidVRDL"), HtmlInputHidden).Value
                                dr("ORC_HIV") = CType(rptInvestigations.Items(j).FindControl("hidHIV"), HtmlInputHidden).Value
                                dr("ORC_TSH") = CType(rptInvestigations.Items(j).FindControl("hidTSH"), HtmlInputHidden).Value
                                dr("ORC_GTT") = CType(rptInvestigations.Items(j).FindControl("hidGTT"), HtmlInputHidden).Value
                                dr("ORC_RBS") = CType(rptInvestigations.Items(j).FindControl("hidRBS"), HtmlInputHidden).Value

                                dr("Saved") = CType(rptInvestigations.Items(j).FindControl("hidSaved"), HtmlInputHidden).Value
                                dr("Removed") = CType(rptInvestigations.Items(j).FindControl("hidRemoved"), HtmlInputHidden).Value

                                ' A saved target row stays in the table with Removed="T". The save
                                ' then sends it flagged as removed, and ItemDataBound hides it
                                ' from view.
                                If strValue(0) = CType(rptInvestigations.Items(j).FindControl("hidItemSlno"), HtmlInputHidden).Value And strValue(1) = CType(rptInvestigations.Items(j).FindControl("hidOPNKey"), HtmlInputHidden).Value And CType(rptInvestigations.Items(j).FindControl("hidSaved"), HtmlInputHidden).Value = "T" Then
                                    dr("Removed") = "T"
                                Else
                                    dr("Removed") = CType(rptInvestigations.Items(j).FindControl("hidRemoved"), HtmlInputHidden).Value
                                End If
                                dr("OPN_KEY") = CType(rptInvestigations.Items(j).FindControl("hidOPNKey"), HtmlInputHidden).Value

                                dt.Rows.Add(dr)

                            End If
                        Next j
                    End With
                    ' Rebinding with the filtered table replaces the items, so the omitted row's
                    ' hidden inputs no longer exist and it cannot be posted again.
                    dt.AcceptChanges()
                    Me.rptInvestigations.DataSource = dt
                    Me.rptInvestigations.DataBind()


                    rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).Controls(0).FindControl("txtDate").Focus()
            End Select
        Catch ex As Exception
            Dim iGenFunction As New GenFunction
            iGenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Hides items flagged Removed="T". They stay in the Items collection, so later rebuilds and
    ''' SaveCourseDetails still read their values and flags.
    ''' </summary>
    Protected Sub rptInvestigations_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptInvestigations.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If CType(e.Item.FindControl("hidRemoved"), HtmlInputHidden).Value = "T" Then
                e.Item.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Course grid counterpart of the investigations handler, with the same AddRow, EditRow and
    ''' DeleteRow flow. AddRow matches an edited row on AC_SLNO alone. A new row's key is the
    ''' numeric value of the footer key, so blank becomes 0. DeleteRow flags a saved target as
    ''' removed only when it belongs to the current consultation or has key 0.
    ''' </summary>
    Protected Sub rptCourseDetail_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptCourseDetail.ItemCommand
        Try
            ' Columns mirror the course item's hidden inputs. AC_SLNO is the row serial and
            ' opn_key the owning consultation; Saved and Removed carry "T"/"F" flags.
            Dim dt As New DataTable, i As Integer, iGenFunction As New GenFunction, dr As DataRow, intMax As Integer = 0, dtDate As Date
            dt.Columns.Add("AC_DATE")
            dt.Columns.Add("AC_WEIGHT")
            dt.Columns.Add("AC_BP")
            dt.Columns.Add("ACC_UT")
            dt.Columns.Add("AC_PRESENTN")
            dt.Columns.Add("AC_FH")
            dt.Columns.Add("AC_COMM")
            dt.Columns.Add("ACC_COMPLAINTS")
            dt.Columns.Add("Removed")
            dt.Columns.Add("Saved")
            dt.Columns.Add("AC_SLNO")
            dt.Columns.Add("opn_key")

            Dim curItem As Control
            Dim j As Integer = 0
            ViewState("Added") = ""
            Select Case e.CommandName
                Case "AddRow"

                    curItem = rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0)
                    ' Required-date check. The date picker is re-registered here because returning
                    ' early still re-renders the footer input.
                    If CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value = "" Then
                        RunScript("ShowError('Warning','Date cannot be blank');")
                        CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Focus()
                        RunScript("setDatePicker();")
                        Return
                    Else
                        ' Spaces-only dates slip past the blank check and are rejected here as
                        ' invalid after trimming.
                        If CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value.Trim.Length > 0 Then
                            If Not (iGenFunction.ConvertToDate(CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value.Trim, dtDate, "dd/MM/yyyy")) Then
                                RunScript("ShowError('Warning','Invalid Date ');")
                                CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Focus()
                                Return
                            End If
                        Else
                            RunScript("ShowError('Warning','Invalid Date ');")
                            CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Focus()
                            Return
                        End If
                    End If


                    ' Copies every course item, hidden ones included, so saved rows marked removed
                    ' keep their flag. intMax ends as the last item's serial: serials 1, 2, 3 give
                    ' a new serial 4.
                    For i = 0 To Me.rptCourseDetail.Items.Count - 1
                        'Update DT from Other Rows
                        dr = dt.NewRow
                        dr("AC_DATE") = CType(rptCourseDetail.Items(i).FindControl("hidDate"), HtmlInputHidden).Value
                        dr("AC_WEIGHT") = CType(rptCourseDetail.Items(i).FindControl("hidWeight"), HtmlInputHidden).Value
                        dr("AC_BP") = CType(rptCourseDetail.Items(i).FindControl("hidBP"), HtmlInputHidden).Value
                        dr("ACC_UT") = CType(rptCourseDetail.Items(i).FindControl("hidUT"), HtmlInputHidden).Value
                        dr("AC_PRESENTN") = CType(rptCourseDetail.Items(i).FindControl("hidPre"), HtmlInputHidden).Value
                        dr("AC_FH") = CType(rptCourseDetail.Items(i).FindControl("hidFHS"), HtmlInputHidden).Value
                        dr("AC_COMM") = CType(rptCourseDetail.Items(i).FindControl("hidOnExamination"), HtmlInputHidden).Value
                        dr("ACC_COMPLAINTS") = CType(rptCourseDetail.Items(i).FindControl("hidAdvice"), HtmlInputHidden).Value

                        dr("Removed") = CType(rptCourseDetail.Items(i).FindControl("hidRemoved"), HtmlInputHidden).Value
                        dr("Saved") = CType(rptCourseDetail.Items(i).FindControl("hidSaved"), HtmlInputHidden).Value
                        dr("AC_SLNO") = CType(rptCourseDetail.Items(i).FindControl("hidItemSlno"), HtmlInputHidden).Value
                        dr("opn_key") = CType(rptCourseDetail.Items(i).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value
                        dt.Rows.Add(dr)
                        intMax = CInt(dr("AC_SLNO"))

                    Next

                    'Do not Add any new Row
                    'Add new Row

                    curItem = rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0)
                    ' An edit is recognised only when the footer serial matches an existing row
                    ' and hidMode is "E". The matched row is overwritten in place and the mode is
                    ' cleared.
                    If dt.Select("AC_SLNO='" & (CType(curItem.FindControl("hidfooterItemSlno"), HtmlInputHidden)).Value & "'").Count <> 0 And hidMode.Value = "E" Then
                        hidMode.Value = ""
                        dr = dt.Select("AC_SLNO='" & (CType(curItem.FindControl("hidfooterItemSlno"), HtmlInputHidden)).Value & "'").FirstOrDefault
                    Else
                        ' A new course row starts unsaved and not removed, so deleting it before a
                        ' save discards it outright.
                        dr = dt.NewRow
                        dr("AC_SLNO") = intMax + 1
                        dr("Saved") = "F"
                        dr("Removed") = "F"
                    End If


                    dr("AC_DATE") = CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value
                    dr("AC_WEIGHT") = CType(curItem.FindControl("txtfooterWeight"), HtmlInputText).Value
                    dr("AC_BP") = CType(curItem.FindControl("txtfooterBP"), HtmlInputText).Value
                    dr("ACC_UT") = CType(curItem.FindControl("txtfooterut"), HtmlInputText).Value
                    dr("AC_PRESENTN") = CType(curItem.FindControl("txtfooterpre"), HtmlInputText).Value
                    dr("AC_FH") = CType(curItem.FindControl("txtfooterfhs"), HtmlInputText).Value
                    dr("AC_COMM") = CType(curItem.FindControl("txtFooterOnExamination"), HtmlTextArea).Value
                    dr("ACC_COMPLAINTS") = CType(curItem.FindControl("txtFooterAdvice"), HtmlTextArea).Value
                    ' Val turns a blank footer key into 0. SaveCourseDetails treats key 0 as
                    ' belonging to the current consultation, so new rows are always included in
                    ' the save.
                    dr("opn_key") = Val(CType(curItem.FindControl("hdnFootOpnkey"), HtmlInputHidden).Value)

                    ' Appends only when no row has the footer serial, so an edited row is not
                    ' duplicated.
                    If dt.Select("AC_SLNO='" & (CType(curItem.FindControl("hidfooterItemSlno"), HtmlInputHidden)).Value & "'").Count = 0 Then
                        dt.Rows.Add(dr)
                    End If

                    dt.AcceptChanges()
                    Me.rptCourseDetail.DataSource = dt
                    Me.rptCourseDetail.DataBind()
                    ' Success flag for btSave_Click. It is set only after the rebind, so a logged
                    ' exception leaves it empty.
                    ViewState("Added") = "Y"
                    rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0).FindControl("txtfooterdate").Focus()
                    ' The date picker script is registered again because rebinding re-creates the
                    ' date inputs.
                    RunScript("setDatePicker();")
                Case "EditRow"
                    hidMode.Value = "E"
                    With Me.rptCourseDetail
                        dt.Clear()
                        For i = 0 To (rptCourseDetail.Items.Count - 1)
                            ' The argument is serial and key joined with no separator: serial 2
                            ' and key 1205 give "21205". The matching item's values and
                            ' identifiers are copied into the footer for the next AddRow.
                            If e.CommandArgument = CType(.Items(i).FindControl("hidItemSlno"), HtmlInputHidden).Value & CType(rptCourseDetail.Items(i).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value Then
                                curItem = Me.rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0)
                                CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value = CType(rptCourseDetail.Items(i).FindControl("hidDate"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtfooterWeight"), HtmlInputText).Value = CType(rptCourseDetail.Items(i).FindControl("hidWeight"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtfooterBP"), HtmlInputText).Value = CType(rptCourseDetail.Items(i).FindControl("hidBP"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtfooterut"), HtmlInputText).Value = CType(rptCourseDetail.Items(i).FindControl("hidUT"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtfooterpre"), HtmlInputText).Value = CType(rptCourseDetail.Items(i).FindControl("hidPre"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtfooterfhs"), HtmlInputText).Value = CType(rptCourseDetail.Items(i).FindControl("hidFHS"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtFooterOnExamination"), HtmlTextArea).Value = CType(rptCourseDetail.Items(i).FindControl("hidOnExamination"), HtmlInputHidden).Value
                                CType(curItem.FindControl("txtFooterAdvice"), HtmlTextArea).Value = CType(rptCourseDetail.Items(i).FindControl("hidAdvice"), HtmlInputHidden).Value


                                CType(curItem.FindControl("hidfooterItemSlno"), HtmlInputHidden).Value = CType(rptCourseDetail.Items(i).FindControl("hidItemSlno"), HtmlInputHidden).Value
                                CType(curItem.FindControl("hdnFootOpnkey"), HtmlInputHidden).Value = CType(rptCourseDetail.Items(i).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value
                                curItem = Nothing
                            End If
                        Next i
                    End With
                    Me.rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0).FindControl("txtfooterdate").Focus()
                    RunScript("setDatePicker();")
                ' The course DeleteRow argument is the same joined serial-and-key string as
                ' EditRow, with no comma. An item is kept when it is not the target, or when it is
                ' already saved.
                Case "DeleteRow"
                    With Me.rptCourseDetail
                        dt.Clear()
                        For j = 0 To (rptCourseDetail.Items.Count - 1)
                            If (e.CommandArgument <> CType(.Items(j).FindControl("hidItemSlno"), HtmlInputHidden).Value & CType(rptCourseDetail.Items(j).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) Or CType(rptCourseDetail.Items(j).FindControl("hidSaved"), HtmlInputHidden).Value = "T" Then
                                dr = dt.NewRow
                                intMax = intMax + 1
                                dr("AC_SLNO") = CType(rptCourseDetail.Items(j).FindControl("hidItemSlno"), HtmlInputHidden).Value
                                dr("AC_DATE") = CType(rptCourseDetail.Items(j).FindControl("hidDate"), HtmlInputHidden).Value
                                dr("AC_WEIGHT") = CType(rptCourseDetail.Items(j).FindControl("hidWeight"), HtmlInputHidden).Value
                                dr("AC_BP") = CType(rptCourseDetail.Items(j).FindControl("hidBP"), HtmlInputHidden).Value
                                dr("ACC_UT") = CType(rptCourseDetail.Items(j).FindControl("hidUT"), HtmlInputHidden).Value
                                dr("AC_PRESENTN") = CType(rptCourseDetail.Items(j).FindControl("hidPre"), HtmlInputHidden).Value
                                dr("AC_FH") = CType(rptCourseDetail.Items(j).FindControl("hidFHS"), HtmlInputHidden).Value
                                dr("AC_COMM") = CType(rptCourseDetail.Items(j).FindControl("hidOnExamination"), HtmlInputHidden).Value
                                dr("ACC_COMPLAINTS") = CType(rptCourseDetail.Items(j).FindControl("hidAdvice"), HtmlInputHidden).Value

                                dr("Removed") = CType(rptCourseDetail.Items(j).FindControl("hidRemoved"), HtmlInputHidden).Value
                                dr("Saved") = CType(rptCourseDetail.Items(j).FindControl("hidSaved"), HtmlInputHidden).Value
                                dr("opn_key") = CType(rptCourseDetail.Items(j).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value
                                ' A saved target is flagged removed only if its key equals
                                ' hidOPNKey or is 0 (Val of blank is 0). With a current key of
                                ' 1205, a saved target keyed 1190 stays in the grid with its
                                ' earlier Removed value.
                                If (e.CommandArgument = CType(.Items(j).FindControl("hidItemSlno"), HtmlInputHidden).Value & CType(rptCourseDetail.Items(j).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) And (CType(rptCourseDetail.Items(j).FindControl("hidSaved"), HtmlInputHidden).Value = "T") And (Val(CType(.Items(j).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) = Val(hidOPNKey.Value) Or Val(CType(.Items(j).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) = 0) Then
                                    dr("Removed") = "T"
                                Else
                                    dr("Removed") = CType(rptCourseDetail.Items(j).FindControl("hidRemoved"), HtmlInputHidden).Value
                                End If

                                dt.Rows.Add(dr)
                            End If
                        Next j

                    End With
                    dt.AcceptChanges()
                    Me.rptCourseDetail.DataSource = dt
                    Me.rptCourseDetail.DataBind()


                    ' Focus goes to the footer date, and the date picker is re-attached to the
                    ' newly rendered inputs.
                    rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0).FindControl("txtfooterdate").Focus()
                    RunScript("setDatePicker();")
            End Select
        Catch ex As Exception
            Dim iGenFunction As New GenFunction
            iGenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub

    ''' <summary>
    ''' Runs per bound course item. It hides rows flagged Removed="T" and hides the edit and delete
    ''' images on rows whose key is positive and differs from the current consultation's. Rows from
    ''' earlier visits are therefore read-only. New rows, with a blank key (Val 0), keep their
    ''' buttons. Exceptions, such as a missing control, are logged and the item renders as is.
    ''' </summary>
    Protected Sub rptCourseDetail_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptCourseDetail.ItemDataBound
        Try
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                If CType(e.Item.FindControl("hidRemoved"), HtmlInputHidden).Value = "T" Then
                    e.Item.Visible = False
                End If
                If (Val(CType(e.Item.FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) <> Val(hidOPNKey.Value)) And Val(CType(e.Item.FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) > 0 Then
                    CType(e.Item.FindControl("imgEdit"), System.Web.UI.WebControls.Image).Visible = False
                    CType(e.Item.FindControl("imgDelete"), System.Web.UI.WebControls.Image).Visible = False
                End If


            End If
        Catch ex As Exception
            Dim iGenFunction As New GenFunction
            iGenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub


    ''' <summary>
    ''' Save button. If either footer has a date, that pending entry is first pushed through its
    ''' grid's AddRow, using the same RepeaterCommandEventArgs a click on the footer's imgAdd would
    ''' raise. If an add fails, ViewState("Added") is not "Y" and saving stops. With both dates
    ''' blank, a course footer holding other values but no date gets the blank-date warning and
    ''' nothing is saved. Otherwise the grids are saved as they are.
    ''' </summary>
    Protected Sub btSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSave.Click
        Dim curItem As Control
        curItem = rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1).Controls(0)
        ' Checks the investigations footer by calling FindControl on the footer item itself.
        If CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value <> "" Or CType(rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).FindControl("txtDate"), HtmlInputText).Value <> "" Then
            If CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value <> "" Then
                Dim imgAdd As ImageButton = CType(curItem.FindControl("imgAdd"), ImageButton)
                ' The simulated command takes its name and argument from the footer's imgAdd. The
                ' handler's Select Case then acts on whatever CommandName that button carries.
                Dim args As New CommandEventArgs(imgAdd.CommandName, imgAdd.CommandArgument)
                Dim repeaterCommand As New System.Web.UI.WebControls.RepeaterCommandEventArgs(CType(rptCourseDetail.Controls(rptCourseDetail.Controls.Count - 1), RepeaterItem), imgAdd, args)
                rptCourseDetail_ItemCommand(imgAdd, repeaterCommand)
                ' Stops before saving when the course AddRow returned early or failed, so the
                ' footer values stay on screen.
                If ViewState("Added") <> "Y" Then Return
            End If

            ' Runs after the course add, so both pending entries sit in their grids before saving.
            ' The handler resets ViewState("Added") first, so the check below reflects this add
            ' alone.
            If CType(rptInvestigations.Controls(rptInvestigations.Controls.Count - 1).FindControl("txtDate"), HtmlInputText).Value <> "" Then
                Dim imgAdd As ImageButton = CType(curItem.FindControl("imgAdd"), ImageButton)
                Dim args As New CommandEventArgs(imgAdd.CommandName, imgAdd.CommandArgument)
                Dim repeaterCommand As New System.Web.UI.WebControls.RepeaterCommandEventArgs(CType(rptInvestigations.Controls(rptInvestigations.Controls.Count - 1), RepeaterItem), imgAdd, args)
                rptInvestigations_ItemCommand(imgAdd, repeaterCommand)
                If ViewState("Added") <> "Y" Then Return
            End If

            ' SaveCourseDetails reads the rebound repeater items, so entries just added through
            ' the footers are included.
            SaveCourseDetails()
        Else
            ' Reached only when both footer dates are blank. It catches a course entry typed
            ' without a date, which would otherwise be silently discarded by the save.
            If CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Value.Trim = "" And (CType(curItem.FindControl("txtfooterWeight"), HtmlInputText).Value.Trim <> "" Or CType(curItem.FindControl("txtfooterBP"), HtmlInputText).Value.Trim <> "" Or CType(curItem.FindControl("txtfooterut"), HtmlInputText).Value.Trim <> "" Or CType(curItem.FindControl("txtfooterpre"), HtmlInputText).Value.Trim <> "" Or CType(curItem.FindControl("txtfooterfhs"), HtmlInputText).Value.Trim <> "" Or CType(curItem.FindControl("txtFooterOnExamination"), HtmlTextArea).Value.Trim <> "" Or CType(curItem.FindControl("txtFooterAdvice"), HtmlTextArea).Value.Trim <> "") Then
                RunScript("ShowError('Warning','Date cannot be blank');")
                CType(curItem.FindControl("txtfooterdate"), HtmlInputText).Focus()
                RunScript("setDatePicker();")
            Else
                SaveCourseDetails()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Builds one AntenatalDTO from both grids and the header fields, and saves it through
    ''' AntenatalBLL.SaveAntenatalCard with visit identifiers from the request. Grid rows go in only
    ''' when their key equals the current consultation's or is blank/0, so rows shown from earlier
    ''' visits are not resent. Invalid UPT, LMP or EDD text returns with a warning before the save
    ''' call. On success the card is reloaded from storage. Exceptions are logged and reported as a
    ''' failed save.
    ''' </summary>
    Sub SaveCourseDetails()

        Dim oOpCdto As New OpConsultDto
        Dim iGenFunction As New GenFunction
        Dim dt As New DataTable
        Dim i As Integer
        Dim ACDTo As New AntenatalCourseDTO
        Dim AncDto As New AntenatalDTO
        Dim AncBll As New AntenatalBLL
        Dim dtObsDate As Date
        Dim strObsDate As String
        Dim ORemarksDTO As New ObstetricsRemarks
        Try
            ' The visit date arrives as dd/MM/yyyy text in the request and is parsed into
            ' dtObsDate.
            strObsDate = Request("VisitDate")
            iGenFunction.ConvertToDate(strObsDate, dtObsDate, "dd/MM/yyyy")
            With Me.rptCourseDetail
                If rptCourseDetail.Items.Count > 0 Then
                    For i = 0 To (rptCourseDetail.Items.Count - 1)

                        ' Filters rows by key. With a current key of 1205, rows keyed 1205 or
                        ' blank (Val gives 0) are sent, and a row keyed 1190 is skipped.
                        If (Val(CType(.Items(i).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) = Val(hidOPNKey.Value) Or Val(CType(.Items(i).FindControl("hdnitemOpnkey"), HtmlInputHidden).Value) = 0) Then
                            ACDTo = New AntenatalCourseDTO
                            ' A blank date leaves Coursedate at its default value instead of
                            ' failing.
                            If CType(.Items(i).FindControl("hidDate"), HtmlInputHidden).Value <> "" Then
                                iGenFunction.ConvertToDate(CType(.Items(i).FindControl("hidDate"), HtmlInputHidden).Value, ACDTo.Coursedate, "dd/MM/yyyy")
                            End If
                            If CType(.Items(i).FindControl("hidWeight"), HtmlInputHidden).Value <> "" Then
                                ACDTo.Weight = CType(.Items(i).FindControl("hidWeight"), HtmlInputHidden).Value
                            End If
                            ACDTo.BP = CType(.Items(i).FindControl("hidBP"), HtmlInputHidden).Value
                            ACDTo.UT = CType(.Items(i).FindControl("hidUT"), HtmlInputHidden).Value
                            ACDTo.Presentation = CType(.Items(i).FindControl("hidPre"), HtmlInputHidden).Value
                            ACDTo.FH = CType(.Items(i).FindControl("hidFHS"), HtmlInputHidden).Value
                            ACDTo.OnExamination = CType(.Items(i).FindControl("hidOnExamination"), HtmlInputHidden).Value
                            ACDTo.Advice = CType(.Items(i).FindControl("hidAdvice"), HtmlInputHidden).Value
                            ' Rows deleted after being saved are still sent, with Removed set, so
                            ' SaveAntenatalCard can act on them.
                            If CType(.Items(i).FindControl("hidRemoved"), HtmlInputHidden).Value = "T" Then
                                ACDTo.Removed = True
                            Else
                                ACDTo.Removed = False
                            End If
                            AncDto.lstAntenatalcourse.Add(ACDTo)
                        End If
                    Next
                End If
            End With
            With Me.rptInvestigations
                If rptInvestigations.Items.Count > 0 Then
                    For i = 0 To (rptInvestigations.Items.Count - 1)
                        ' Same key filter as the course grid. Blank keys count as 0 and are
                        ' included; other consultations' rows are skipped.
                        If (Val(CType(.Items(i).FindControl("hidOPNKey"), HtmlInputHidden).Value) = Val(hidOPNKey.Value) Or Val(CType(.Items(i).FindControl("hidOPNKey"), HtmlInputHidden).Value) = 0) Then
                            ORemarksDTO = New ObstetricsRemarks
                            If CType(.Items(i).FindControl("hidDate"), HtmlInputHidden).Value <> "" Then
                                iGenFunction.ConvertToDate(CType(.Items(i).FindControl("hidDate"), HtmlInputHidden).Value, ORemarksDTO.ORD_DATE, "dd/MM/yyyy")
                            End If

                            ' Apostrophes are stripped entirely from every investigation value,
                            ' including the key.
                            ORemarksDTO.ORC_HAEMOGLOBIN = CType(.Items(i).FindControl("hidhb"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_PLATELET = CType(.Items(i).FindControl("hidPLTcour"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_BT = CType(.Items(i).FindControl("hidBT"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_CT = CType(.Items(i).FindControl("hidCT"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_HBSAG = CType(.Items(i).FindControl("hidHBSAG"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_VRDL = CType(.Items(i).FindControl("hidVRDL"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_HIV = CType(.Items(i).FindControl("hidHIV"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_TSH = CType(.Items(i).FindControl("hidTSH"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_GTT = CType(.Items(i).FindControl("hidGTT"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.ORC_RBS = CType(.Items(i).FindControl("hidRBS"), HtmlInputHidden).Value.Replace("'", "")
                            ORemarksDTO.OPN_KEY = CType(.Items(i).FindControl("hidOPNKey"), HtmlInputHidden).Value.Replace("'", "")
                            If CType(.Items(i).FindControl("hidRemoved"), HtmlInputHidden).Value = "T" Then
                                ORemarksDTO.Removed = True
                            Else
                                ORemarksDTO.Removed = False
                            End If
                            AncDto.ObsterticsRemarksList.Add(ORemarksDTO)
                        End If
                    Next
                End If
            End With
            ' Apostrophes in header fields are handled per field. ML, PastMc, Gravida, medical
            ' history, others and notes replace them with a space. The POH, surgical, allergy and
            ' review fields double them. Para drops them. Husband, ICT, maternal and foetal values
            ' keep them as typed.
            AncDto.ML = txtML.Value.Replace("'", " ")
            AncDto.PastMc = txtPastMc.Value.Replace("'", " ")

            ' A blank UPT is skipped. Invalid text returns after both grid lists are built but
            ' before SaveAntenatalCard, so nothing is stored.
            If Not txtUpt.Value = "" Then
                If Not iGenFunction.ConvertToDate(txtUpt.Value, AncDto.UPT, "dd/MM/yyyy") Then
                    RunScript("ShowError('Warning','Select valid UPT');")
                    RunScript("setDatePicker();")
                    txtUpt.Focus()
                    Return
                End If
            End If

            AncDto.HusName = txtHusband.Value
            AncDto.Gravida = txtGravida.Value.Replace("'", " ")
            AncDto.Para = txtPara.Value.Replace("'", "")
            ' Blank counts are saved as 0. LoadAntenatalCard shows 0 as an empty box, so blank
            ' values survive a save and reload unchanged.
            If Not (txtAbortion.Value = "") Then
                AncDto.TotalAbortions = txtAbortion.Value
            Else
                AncDto.TotalAbortions = 0
            End If
            If Not (txtLive.Value = "") Then
                AncDto.TotallivBirth = txtLive.Value
            Else
                AncDto.TotallivBirth = 0
            End If
            If Not txtLMP.Value = "" Then
                If Not iGenFunction.ConvertToDate(txtLMP.Value, AncDto.LMP, "dd/MM/yyyy") Then
                    RunScript("ShowError('Warning','Select valid LMP');")
                    ' The warning is followed by both date-picker scripts so the re-rendered date
                    ' inputs work again.
                    RunScript("Initialisedatepick();")
                    RunScript("setDatePicker();")
                    txtLMP.Focus()
                    Return
                End If
            End If
            If Not txtEstimated.Value = "" Then
                If Not iGenFunction.ConvertToDate(txtEstimated.Value, AncDto.EDD, "dd/MM/yyyy") Then
                    RunScript("ShowError('Warning','Select valid estimated due date');")
                    RunScript("Initialisedatepick();")
                    RunScript("setDatePicker();")
                    txtEstimated.Focus()
                    Return
                End If
            End If
            ' Index 0 is the placeholder, so BG_CODE is left unset when no blood group is chosen.
            If Me.cmb_bloodgroup.SelectedIndex > 0 Then
                AncDto.BG_CODE = Me.cmb_bloodgroup.Value
            End If

            AncDto.ICT = txtICT.Value
            AncDto.ANC_MARITALHIST = txtMaternal.Value
            AncDto.USFL = txtFoetal.Value
            AncDto.ANC_USG1 = txtPOH1.Value.Replace("'", "''")
            AncDto.ANC_USG2 = txtPOH2.Value.Replace("'", "''")
            AncDto.ANC_USG3 = txtPOH3.Value.Replace("'", "''")
            AncDto.ANC_USG4 = txtPOH4.Value.Replace("'", "''")
            AncDto.ANC_USG5 = txtPOH5.Value.Replace("'", "''")
            If txtMedical.Value <> "" Then
                AncDto.MedicalHistory = txtMedical.Value.Trim.Replace("'", " ")
            End If
            AncDto.ANC_PASTSURGICAL = txtSurgical.Value.Trim.Replace("'", "''")
            AncDto.ANC_ALLERGIES = txtAllergy.Value.Trim.Replace("'", "''")
            AncDto.DisccusionOthers = txtOthers.Value.Trim.Replace("'", " ")
            AncDto.AntenatalNotes = txtAnc.Value.Trim.Replace("'", " ")
            AncDto.ANC_REVIEW = txtRemarks.Value.Replace("'", "''")
            ' Visit identity comes from the request's DoCode, VisitNo and pt_no values, and the
            ' user from the session's UserCode.
            oOpCdto.DoctorCode = Request("DoCode")
            oOpCdto.VisitSlNo = Request("VisitNo")
            oOpCdto.PatientNo = Request("pt_no")
            oOpCdto.UserCode = Session("UserCode")
            oOpCdto.VisitDate = dtObsDate
            AncDto.ANC_OBSTETRICSCHART = "Y"
            ' VisitDate, already set from dtObsDate, is parsed again straight from the request
            ' value. The request value is converted with ToString, which throws if it is absent;
            ' the Catch turns that into a failed-save message.
            iGenFunction.ConvertToDate(Request("VisitDate").ToString, oOpCdto.VisitDate, "dd/MM/yyyy")
            ' The Boolean result decides the message. On success, LoadAntenatalCard rebinds both
            ' grids from storage, so the saved rows come back with their stored flags and keys.
            If AncBll.SaveAntenatalCard(oOpCdto, AncDto) Then
                iGenFunction.ConvertToDate(strObsDate, dtObsDate, "dd/MM/yyyy")
                RunScript("ShowError('Info','Data saved successfully');")
                LoadAntenatalCard()
            Else
                RunScript("ShowError('Error','Failed to save details');")
            End If
            RunScript("setDatePicker();")

        Catch ex As Exception
            iGenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to save details');")
        End Try

    End Sub

    ''' <summary>
    ''' Starts a blank card on screen. It sets the start key to 0, rebinds both grids with empty
    ''' tables (footers still render), and clears every text input and textarea on the client once
    ''' the document is ready. Nothing is deleted on the server, and hidden inputs such as hidOPNKey
    ''' keep their values, since the selector matches only text inputs and textareas.
    ''' </summary>
    Protected Sub btnNew_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.ServerClick
        hidStartOPNKey.Value = 0
        rptCourseDetail.DataSource = New DataTable
        rptCourseDetail.DataBind()
        rptInvestigations.DataSource = New DataTable
        rptInvestigations.DataBind()
        RunScript("$('input[type=text],textarea').val('');", True)
    End Sub


    ''' <summary>
    ''' Looks up the consultation for VisitNo, pt_no and DoCode. Only when its OpnKey is positive
    ''' are the key stored, the header filled from the first notes row, and both grids loaded.
    ''' Otherwise fields and grids stay as they were. Exceptions are logged, and the page shows
    ''' whatever was filled before the failure.
    ''' </summary>
    Sub LoadAntenatalCard()
        Dim ANBll As New AntenatalBLL, DiagBll As New DiagnosisBLL, ssBll As New SettingsBLL, dsett As New DoctorSettingsDto, dtCourse As New DataTable, dtNotes As New DataTable, iGenFunction As New GenFunction, OpBll As New OpConsultBLL, ocDto As New OpConsultDto
        Try

            dsett = ssBll.GetDoctorSettings(Request("DoCode"))

            ocDto = OpBll.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")
            If ocDto.OpnKey > 0 Then
                hidOPNKey.Value = ocDto.OpnKey
                ' Notes are loaded by consultation key alone. Only the first returned row is used,
                ' and null or empty results leave the header fields untouched.
                dtNotes = ANBll.LoadAntenatalNotes(ocDto.OpnKey, "", "", DateTime.MinValue, DateTime.MinValue, "")
                If Not dtNotes Is Nothing Then
                    If dtNotes.Rows.Count > 0 Then

                        With dtNotes.Rows(0)
                            If Not IsDBNull(.Item("ANC_HUSNAME")) Then
                                txtHusband.Value = .Item("ANC_HUSNAME").ToString

                            End If
                            If Not IsDBNull(.Item("ANC_MATURITY")) Then
                                txtML.Value = .Item("ANC_MATURITY").ToString

                            End If
                            If Not IsDBNull(.Item("MENSTRUAL")) Then
                                txtPastMc.Value = .Item("MENSTRUAL").ToString

                            End If
                            If Not IsDBNull(.Item("AND_PHYEXAMDATE")) Then
                                ' Stored dates are shown as dd/MM/yyyy, the same format the save
                                ' parses. A loaded card therefore saves back without a date
                                ' warning.
                                txtUpt.Value = iGenFunction.GetDateString(CDate(.Item("AND_PHYEXAMDATE")), "dd/MM/yyyy")
                            End If
                            If Not IsDBNull(.Item("GRAVIDA")) Then
                                txtGravida.Value = .Item("GRAVIDA").ToString
                            End If
                            If Not IsDBNull(.Item("para")) Then
                                txtPara.Value = .Item("para").ToString
                            End If
                            If Not IsDBNull(.Item("TOT_ABORTION")) Then
                                ' Zero counts are left blank, matching the save, which turns
                                ' blanks into 0.
                                If .Item("TOT_ABORTION") <> 0 Then
                                    txtAbortion.Value = .Item("TOT_ABORTION")

                                End If
                            End If
                            If Not IsDBNull(.Item("TOT_LIVE_BIRTH")) Then
                                If .Item("TOT_LIVE_BIRTH") <> 0 Then
                                    txtLive.Value = .Item("TOT_LIVE_BIRTH")
                                End If
                            End If
                            If Not IsDBNull(.Item("LMP")) Then
                                txtLMP.Value = iGenFunction.GetDateString(CDate(.Item("LMP")), "dd/MM/yyyy")
                            End If
                            If Not IsDBNull(.Item("EDD")) Then
                                txtEstimated.Value = iGenFunction.GetDateString(CDate(.Item("EDD")), "dd/MM/yyyy")
                            End If
                            ' Assigned without a null check; a null blood group becomes "" through
                            ' ToString.
                            Me.cmb_bloodgroup.Value = .Item("BG_CODE").ToString
                            If Not IsDBNull(.Item("ANC_ICT")) Then
                                txtICT.Value = .Item("ANC_ICT")
                            End If
                            ' A null start key falls back to 0, which the history loads below
                            ' receive through CLng(Val(...)).
                            If Not IsDBNull(.Item("ANN_STARTOPNKEY")) Then
                                hidStartOPNKey.Value = .Item("ANN_STARTOPNKEY")
                            Else
                                hidStartOPNKey.Value = 0
                            End If
                            txtMaternal.Value = .Item("ANC_MARITALHIST").ToString
                            txtFoetal.Value = .Item("US_FL").ToString
                            txtPOH1.Value = .Item("ANC_USG1").ToString
                            txtPOH2.Value = .Item("ANC_USG2").ToString
                            txtPOH3.Value = .Item("ANC_USG3").ToString
                            txtPOH4.Value = .Item("ANC_USG4").ToString
                            txtPOH5.Value = .Item("ANC_USG5").ToString
                            txtMedical.Value = .Item("ANC_MEDICALHIST").ToString
                            txtSurgical.Value = .Item("ANC_PASTSURGICAL").ToString
                            txtAllergy.Value = .Item("ANC_ALLERGIES").ToString
                            txtOthers.Value = .Item("ANC_OTHERS").ToString
                            txtAnc.Value = .Item("DA_ANTENOTES").ToString
                            txtRemarks.Value = .Item("ANC_REVIEW").ToString
                        End With
                    End If
                End If

                ' Course and investigation rows are loaded by patient number and start key, not by
                ' the current key. Rows from other consultations can therefore appear. Course
                ' ItemDataBound locks those rows, and SaveCourseDetails filters them out by their
                ' own keys.
                dtCourse = ANBll.LoadAntenatalCourse(0, Request("PT_NO").ToString.Trim, "N", CLng(Val(hidStartOPNKey.Value)))
                Me.rptCourseDetail.DataSource = dtCourse
                Me.rptCourseDetail.DataBind()

                Dim dtRemarks As New DataTable
                ' Investigations use the same patient and start key. Their items get no edit lock,
                ' but the save still skips rows keyed to another consultation.
                dtRemarks = ANBll.LoadObstetricsRemarks(0, Request("PT_NO").ToString.Trim, CLng(Val(hidStartOPNKey.Value)))
                Me.rptInvestigations.DataSource = dtRemarks
                Me.rptInvestigations.DataBind()
            End If

            ' Registered even when no consultation was found, so the empty footers still get
            ' working date pickers.
            RunScript("setDatePicker();")


        Catch ex As Exception
            iGenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
