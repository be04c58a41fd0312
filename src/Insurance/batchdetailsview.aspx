<%@ Page Language="C#" AutoEventWireup="false" Inherits="PF_PatientFeedBackEntry" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Claim batch</title>
    <script type="text/javascript">
        function ShowError(title, text) { alert(text === undefined ? title : title + ': ' + text); }
        function ShowSuccess() { alert('Batch details saved.'); }
        function SetDatatable() {
            window.addEventListener('load', function () {
                var rows = document.querySelectorAll('#grdBatch tbody tr');
                for (var i = 1; i < rows.length; i += 2) rows[i].style.backgroundColor = '#F4F4F4';
            });
        }
    </script>
</head>
<body>
<form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
    <asp:UpdateProgress ID="divLoadMessage" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
        <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <Triggers><asp:PostBackTrigger ControlID="btn_upload" /></Triggers>
        <ContentTemplate>
            <table id="tblIp" runat="server">
                <tr>
                    <td><asp:Label ID="Label3" runat="server" Text="Batch No" /></td><td><input type="text" id="txtBatchNo" runat="server" readonly="readonly" /></td>
                    <td><asp:Label ID="Label10" runat="server" Text="No. of Bills" /></td><td><input type="text" id="txtNoOfBills" runat="server" readonly="readonly" /></td>
                </tr>
                <tr>
                    <td>From</td><td><input type="text" id="txtFromDate" runat="server" readonly="readonly" /></td>
                    <td>To</td><td><input type="text" id="txtToDate" runat="server" readonly="readonly" /></td>
                </tr>
                <tr>
                    <td><asp:Label ID="Label7" runat="server" Text="Insurance" /></td><td><input type="text" id="txtInsurance" runat="server" readonly="readonly" /></td>
                    <td><asp:Label ID="Label6" runat="server" Text="TPA" /></td><td><input type="text" id="txtTPA" runat="server" readonly="readonly" /></td>
                </tr>
                <tr>
                    <td><asp:Label ID="Label1" runat="server" Text="Customer" /></td>
                    <td><input type="text" id="txtCustomer" runat="server" readonly="readonly" /><input type="hidden" id="hdn_customer" runat="server" /></td>
                </tr>
            </table>
            <input type="hidden" id="hdn_custcode" runat="server" />
            <input type="hidden" id="hdndecimal" runat="server" />
            <asp:GridView ID="grdBatch" runat="server" AutoGenerateColumns="false">
                <Columns>
                    <asp:BoundField DataField="SLNO" HeaderText="Sl#" />
                    <asp:BoundField DataField="IPNO" HeaderText="I.P.No" />
                    <asp:BoundField DataField="PTNO" HeaderText="Hospital No" />
                    <asp:BoundField DataField="PATIENTNAME" HeaderText="Patient Name" />
                    <asp:BoundField DataField="POCODE" HeaderText="UHID/CCN of Insurance Co" />
                    <asp:BoundField DataField="Customer" HeaderText="Customer" />
                    <asp:BoundField DataField="OPNO" HeaderText="Bill No" />
                    <asp:BoundField DataField="OPDATE" HeaderText="Bill Date" />
                    <asp:BoundField DataField="INC_DESC" HeaderText="Insurance" />
                    <asp:BoundField DataField="TPANAME" HeaderText="TPA" />
                    <asp:BoundField DataField="ADMITDATE" HeaderText="Admitted" />
                    <asp:BoundField DataField="DISCHARGEDATE" HeaderText="Discharged" />
                    <asp:BoundField DataField="NETAMOUNT" HeaderText="Bill Amount" />
                    <asp:BoundField DataField="RPN_PTPAYABLE" HeaderText="Patient Paid" />
                    <asp:BoundField DataField="CREDITAMOUNT" HeaderText="Net Amount" />
                    <asp:BoundField DataField="Resub_Count" HeaderText="Resubmission" />
                </Columns>
            </asp:GridView>
            Total: <asp:Label ID="lbl_totalamt" runat="server" />
            <table>
                <tr>
                    <td>
                        <asp:CheckBox ID="chkCourier" runat="server" Text="Courier" />
                        <asp:CheckBox ID="chkHand" runat="server" Text="By hand" />
                        <asp:CheckBox ID="chkMail" runat="server" Text="Mail" />
                    </td>
                </tr>
                <tr><td>Courier company / sender <asp:TextBox ID="txtCourierCo" runat="server" /></td></tr>
                <tr><td>Consignment # <asp:TextBox ID="txtConsitmentNo" runat="server" /></td></tr>
                <tr><td>Date (dd/MM/yyyy) <asp:TextBox ID="txtDate" runat="server" /></td></tr>
                <tr>
                    <td>
                        Claim PDF <asp:FileUpload ID="txt_fileupload" runat="server" />
                        <asp:Button ID="btn_upload" runat="server" Text="Upload" />
                        <img id="ImgClaim" runat="server" alt="PDF" />
                        <a id="_a_claim" runat="server" target="_blank"></a>
                    </td>
                </tr>
                <tr><td>Remarks <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" /></td></tr>
            </table>
            <div id="divLbl_pId" runat="server" style="display:none"></div>
            <input type="hidden" id="hidFolderName" runat="server" />
            <input type="hidden" id="hdnCheckFileUploaded1" runat="server" />
            <input type="hidden" id="hdnClaimFile" runat="server" />
            <input type="hidden" id="lblClaim" runat="server" />
            <input type="hidden" id="hdnhref" runat="server" />
            <div id="hiddendiv" runat="server" style="display:none"><div id="litData" runat="server"></div></div>
            <asp:Button ID="btnSave" runat="server" Text="Save" UseSubmitBehavior="false"
                OnClientClick="document.getElementById('btn_hiddensave').click(); return false;" />
            <asp:Button ID="btn_hiddensave" runat="server" Text="Save" style="display:none" />
        </ContentTemplate>
    </asp:UpdatePanel>
</form>
</body>
</html>
