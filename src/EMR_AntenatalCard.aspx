<%@ Page AutoEventWireup="false" Inherits="EMR_AntenatalCard" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Antenatal Card</title>
    <link href="Content/jquery.ui.core.css" rel="stylesheet" />
    <link href="Content/jquery.ui.datepicker.css" rel="stylesheet" />
    <link href="Content/jquery.ui.theme.css" rel="stylesheet" />
    <script src="Scripts/jquery-1.10.2.min.js"></script>
    <script src="Scripts/jquery-ui-1.8.20.min.js"></script>
    <script>
        // jQuery UI 1.8's datepicker reads $.browser, which jQuery 1.9 dropped.
        $.browser = $.browser || {};
        function setDatePicker() {
            $(function () { $('input.date').datepicker({ dateFormat: 'dd/mm/yy' }); });
        }
        function Initialisedatepick() {
            setDatePicker();
        }
        function ShowError(kind, message) {
            alert(kind + ': ' + message);
        }
    </script>
</head>
<body>
    <form id="AntenatalCard" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:UpdateProgress ID="updateProgress1" runat="server">
            <ProgressTemplate>Please wait...</ProgressTemplate>
        </asp:UpdateProgress>
        <div id="divTitle" runat="server"><h2>Antenatal Card</h2></div>
        <div id="div1" runat="server">
            <label>Husband's name <input type="text" id="txtHusband" runat="server" /></label>
            <label>Maturity <input type="text" id="txtML" runat="server" /></label>
            <label>Past menstrual cycle <input type="text" id="txtPastMc" runat="server" /></label>
            <label>UPT (dd/mm/yyyy) <input type="text" id="txtUpt" runat="server" class="date" /></label><br />
            <label>Gravida <input type="text" id="txtGravida" runat="server" /></label>
            <label>Para <input type="text" id="txtPara" runat="server" /></label>
            <label>Abortions <input type="text" id="txtAbortion" runat="server" /></label>
            <label>Live births <input type="text" id="txtLive" runat="server" /></label><br />
            <label>LMP (dd/mm/yyyy) <input type="text" id="txtLMP" runat="server" class="date" /></label>
            <label>Estimated due date (dd/mm/yyyy) <input type="text" id="txtEstimated" runat="server" class="date" /></label>
            <label>Blood group <select id="cmb_bloodgroup" runat="server"></select></label>
            <label>ICT <input type="text" id="txtICT" runat="server" /></label><br />
            <label>Marital history <textarea id="txtMaternal" runat="server"></textarea></label>
            <label>Foetal (USG) <input type="text" id="txtFoetal" runat="server" /></label>
        </div>
        <div id="divPastObstetricHistory" runat="server">
            <h3>Past obstetric history</h3>
            <label>1 <textarea id="txtPOH1" runat="server"></textarea></label>
            <label>2 <textarea id="txtPOH2" runat="server"></textarea></label>
            <label>3 <textarea id="txtPOH3" runat="server"></textarea></label>
            <label>4 <textarea id="txtPOH4" runat="server"></textarea></label>
            <label>5 <textarea id="txtPOH5" runat="server"></textarea></label>
        </div>
        <div id="divPastMedicalSurgicalHistory" runat="server">
            <h3>Past medical and surgical history</h3>
            <label>Medical <textarea id="txtMedical" runat="server"></textarea></label>
            <label>Surgical <textarea id="txtSurgical" runat="server"></textarea></label>
            <label>Allergies <textarea id="txtAllergy" runat="server"></textarea></label>
            <label>Others <textarea id="txtOthers" runat="server"></textarea></label>
            <label>Antenatal notes <textarea id="txtAnc" runat="server"></textarea></label>
        </div>
        <input type="hidden" id="hdnRemarksMode" runat="server" />
        <h3>Investigations</h3>
        <asp:UpdatePanel ID="UpdatePanel2" runat="server">
            <ContentTemplate>
                <asp:Repeater ID="rptInvestigations" runat="server">
                    <HeaderTemplate>
                        <table border="1"><tr><th>Date</th><th>Hb</th><th>Platelets</th><th>BT</th><th>CT</th><th>HBsAg</th><th>VDRL</th><th>HIV</th><th>TSH</th><th>GTT</th><th>RBS</th><th></th></tr>
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr><td><%# Eval("ORD_DATE") %></td><td><%# Eval("ORC_HAEMOGLOBIN") %></td><td><%# Eval("ORC_PLATELET") %></td><td><%# Eval("ORC_BT") %></td>
                            <td><%# Eval("ORC_CT") %></td><td><%# Eval("ORC_HBSAG") %></td><td><%# Eval("ORC_VRDL") %></td><td><%# Eval("ORC_HIV") %></td>
                            <td><%# Eval("ORC_TSH") %></td><td><%# Eval("ORC_GTT") %></td><td><%# Eval("ORC_RBS") %></td>
                            <td><input type="hidden" id="hidItemSlno" runat="server" value='<%# Eval("ORN_SLNo") %>' />
                                <input type="hidden" id="hidDate" runat="server" value='<%# Eval("ORD_DATE") %>' />
                                <input type="hidden" id="hidhb" runat="server" value='<%# Eval("ORC_HAEMOGLOBIN") %>' />
                                <input type="hidden" id="hidPLTcour" runat="server" value='<%# Eval("ORC_PLATELET") %>' />
                                <input type="hidden" id="hidBT" runat="server" value='<%# Eval("ORC_BT") %>' />
                                <input type="hidden" id="hidCT" runat="server" value='<%# Eval("ORC_CT") %>' />
                                <input type="hidden" id="hidHBSAG" runat="server" value='<%# Eval("ORC_HBSAG") %>' />
                                <input type="hidden" id="hidVRDL" runat="server" value='<%# Eval("ORC_VRDL") %>' />
                                <input type="hidden" id="hidHIV" runat="server" value='<%# Eval("ORC_HIV") %>' />
                                <input type="hidden" id="hidTSH" runat="server" value='<%# Eval("ORC_TSH") %>' />
                                <input type="hidden" id="hidGTT" runat="server" value='<%# Eval("ORC_GTT") %>' />
                                <input type="hidden" id="hidRBS" runat="server" value='<%# Eval("ORC_RBS") %>' />
                                <input type="hidden" id="hidRemoved" runat="server" value='<%# Eval("Removed") %>' />
                                <input type="hidden" id="hidSaved" runat="server" value='<%# Eval("Saved") %>' />
                                <input type="hidden" id="hidOPNKey" runat="server" value='<%# Eval("OPN_KEY") %>' />
                                <asp:ImageButton ID="imgEdit" runat="server" CommandName="EditRow" AlternateText="Edit" CommandArgument='<%# String.Concat(Eval("ORN_SLNo"), Eval("OPN_KEY")) %>' />
                                <asp:ImageButton ID="imgDelete" runat="server" CommandName="DeleteRow" AlternateText="Delete" CommandArgument='<%# String.Concat(Eval("ORN_SLNo"), ",", Eval("OPN_KEY")) %>' /></td></tr>
                    </ItemTemplate>
                    <FooterTemplate>
                        <tr><td><input type="text" id="txtDate" runat="server" class="date" /></td><td><input type="text" id="txtHb" runat="server" /></td>
                            <td><input type="text" id="txtPLTCour" runat="server" /></td><td><input type="text" id="txtBT" runat="server" /></td>
                            <td><input type="text" id="txtCT" runat="server" /></td><td><input type="text" id="txtHBSAg" runat="server" /></td>
                            <td><input type="text" id="txtVDRL" runat="server" /></td><td><input type="text" id="txtHIV" runat="server" /></td>
                            <td><input type="text" id="txtTSH" runat="server" /></td><td><input type="text" id="txtGTT" runat="server" /></td>
                            <td><input type="text" id="txtRBS" runat="server" /></td>
                            <td><input type="hidden" id="hidFooterItemSlno" runat="server" /><input type="hidden" id="hidFooterOPNKey" runat="server" />
                                <asp:ImageButton ID="imgAdd" runat="server" CommandName="AddRow" AlternateText="Add" /></td></tr></table>
                    </FooterTemplate>
                </asp:Repeater>
            </ContentTemplate>
        </asp:UpdatePanel>
        <div id="divRemarks" runat="server">
            <label>Review <textarea id="txtRemarks" runat="server"></textarea></label>
        </div>
        <input type="hidden" id="hidMode" runat="server" />
        <input type="hidden" id="hidOPNKey" runat="server" />
        <input type="hidden" id="hidStartOPNKey" runat="server" />
        <input type="hidden" id="hdnMode" runat="server" />
        <h3>Antenatal course</h3>
        <asp:UpdatePanel ID="updPanel1" runat="server">
            <ContentTemplate>
                <asp:Repeater ID="rptCourseDetail" runat="server">
                    <HeaderTemplate>
                        <table border="1"><tr><th>Date</th><th>Weight</th><th>BP</th><th>UT</th><th>Presentation</th><th>FHS</th><th>On examination</th><th>Advice</th><th></th></tr>
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr><td><%# Eval("AC_DATE") %></td><td><%# Eval("AC_WEIGHT") %></td><td><%# Eval("AC_BP") %></td><td><%# Eval("ACC_UT") %></td>
                            <td><%# Eval("AC_PRESENTN") %></td><td><%# Eval("AC_FH") %></td><td><%# Eval("AC_COMM") %></td><td><%# Eval("ACC_COMPLAINTS") %></td>
                            <td><input type="hidden" id="hidDate" runat="server" value='<%# Eval("AC_DATE") %>' />
                                <input type="hidden" id="hidWeight" runat="server" value='<%# Eval("AC_WEIGHT") %>' />
                                <input type="hidden" id="hidBP" runat="server" value='<%# Eval("AC_BP") %>' />
                                <input type="hidden" id="hidUT" runat="server" value='<%# Eval("ACC_UT") %>' />
                                <input type="hidden" id="hidPre" runat="server" value='<%# Eval("AC_PRESENTN") %>' />
                                <input type="hidden" id="hidFHS" runat="server" value='<%# Eval("AC_FH") %>' />
                                <input type="hidden" id="hidOnExamination" runat="server" value='<%# Eval("AC_COMM") %>' />
                                <input type="hidden" id="hidAdvice" runat="server" value='<%# Eval("ACC_COMPLAINTS") %>' />
                                <input type="hidden" id="hidRemoved" runat="server" value='<%# Eval("Removed") %>' />
                                <input type="hidden" id="hidSaved" runat="server" value='<%# Eval("Saved") %>' />
                                <input type="hidden" id="hidItemSlno" runat="server" value='<%# Eval("AC_SLNO") %>' />
                                <input type="hidden" id="hdnitemOpnkey" runat="server" value='<%# Eval("opn_key") %>' />
                                <asp:ImageButton ID="imgEdit" runat="server" CommandName="EditRow" AlternateText="Edit" CommandArgument='<%# String.Concat(Eval("AC_SLNO"), Eval("opn_key")) %>' />
                                <asp:ImageButton ID="imgDelete" runat="server" CommandName="DeleteRow" AlternateText="Delete" CommandArgument='<%# String.Concat(Eval("AC_SLNO"), Eval("opn_key")) %>' /></td></tr>
                    </ItemTemplate>
                    <FooterTemplate>
                        <tr><td><input type="text" id="txtfooterdate" runat="server" class="date" /></td><td><input type="text" id="txtfooterWeight" runat="server" /></td>
                            <td><input type="text" id="txtfooterBP" runat="server" /></td><td><input type="text" id="txtfooterut" runat="server" /></td>
                            <td><input type="text" id="txtfooterpre" runat="server" /></td><td><input type="text" id="txtfooterfhs" runat="server" /></td>
                            <td><textarea id="txtFooterOnExamination" runat="server"></textarea></td><td><textarea id="txtFooterAdvice" runat="server"></textarea></td>
                            <td><input type="hidden" id="hidfooterItemSlno" runat="server" /><input type="hidden" id="hdnFootOpnkey" runat="server" />
                                <asp:ImageButton ID="imgAdd" runat="server" CommandName="AddRow" AlternateText="Add" /></td></tr></table>
                    </FooterTemplate>
                </asp:Repeater>
            </ContentTemplate>
        </asp:UpdatePanel>
        <input type="button" id="btnNew" runat="server" value="New" />
        <asp:Button ID="btSave" runat="server" Text="Save" />
    </form>
</body>
</html>
