Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Configuration
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Page for one claim batch, picked by the BatchNo query value. It lists the batch's pending claims
''' in grdBatch and as an HTML table held in litData. It lets the user attach a PDF, which is saved
''' to a local temp folder and sent over FTP. On save it records how the batch was dispatched
''' (courier, hand or mail) and, for mail, emails the claim table to a TPA, insurer or corporate
''' customer. Page_Load must run FillGrid before it reads Session("TPAName"), because FillGrid
''' writes that value. The attached file's local path passes from FileUpload to btn_hiddensave_Click
''' through ViewState("Path").
''' </summary>
Public Class PF_PatientFeedBackEntry
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents divLoadMessage As System.Web.UI.UpdateProgress
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents txtBatchNo As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Label10 As System.Web.UI.WebControls.Label
    Protected WithEvents txtNoOfBills As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents txtInsurance As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtFromDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtToDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents txtTPA As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomer As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hdn_customer As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tblIp As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents val0 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents val1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents val2 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents val3 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents val4 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents val5 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnptno As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdn_custcode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnIpNo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnFormSlNo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnFBSlNo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnFbDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnType As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdndecimal As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents grdBatch As System.Web.UI.WebControls.GridView
    Protected WithEvents lbl_totalamt As System.Web.UI.WebControls.Label
    Protected WithEvents chkCourier As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkHand As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMail As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtCourierCo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtConsitmentNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_fileupload As System.Web.UI.WebControls.FileUpload
    Protected WithEvents btn_upload As System.Web.UI.WebControls.Button
    Protected WithEvents ImgClaim As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents mailtd As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents txtRemarks As System.Web.UI.WebControls.TextBox
    Protected WithEvents divLbl_pId As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents btn_hiddensave As System.Web.UI.WebControls.Button
    Protected WithEvents btnLoadIngredients As System.Web.UI.WebControls.Button
    Protected WithEvents hdnremoveButn As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents _a_claim As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents _a_file As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel
    Protected WithEvents hdn_value As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCheckFileUploaded1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCheckFileUploaded2 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblFile As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblClaim As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnClaimFile As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidFolderName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnhref As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents litData As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hiddendiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' One business-layer instance shared by Page_Load, loadtohidden_value, FillGrid and the save
    ''' handler; like every page field it exists only for the current request.
    ''' </summary>
    Dim _insBll As New InsuranceBLL
    Dim _pfDto As New PFeedBackDto
    ''' <summary>
    ''' Holds a pending-claims table. FillGrid and loadtohidden_value each overwrite it with their
    ''' own query result, so neither can rely on what the other left in it.
    ''' </summary>
    Dim _dt As New DataTable
    Dim path As String
    Private Property txtOpAge As Object
    ''' <summary>
    ''' Filled from ViewState("Path") in the save handler. A non-empty value supplies the stored
    ''' file name and the path of the extra mail attachment.
    ''' </summary>
    Dim imgpath1 As String
    Dim imgpath2 As String

    ''' <summary>
    ''' Loads data only on the first request. Postbacks depend on view state for the header fields
    ''' and litData. CheckSession is called before any Session value is read. Any exception is only
    ''' logged, so the page can be left partly filled.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objGen As New GenFunction
        Try
            Dim objBLL As New InsuranceBLL
            objGen.CheckSession()
            Dim funCode As String = ""
            Dim strBatchNo As String
            strBatchNo = Request("BatchNo")
            Dim dt As New DataTable
            ' The same moment is passed as both the from and to date. With the "NoFilter" mode,
            ' the extra INN_SUBNO clause narrows the query to the requested batch number.
            Dim mfDate As DateTime = DateTime.Now

            If Not IsPostBack Then
                ' Must run before FillGrid, because FillGrid's total label and
                ' grdBatch_RowDataBound both use hdndecimal.Value as their number format.
                hdndecimal.Value = objBLL.FormatDecimal()
                FillGrid()

                'load the details of batch
                Dim datemodeval As Object = Session("datemodeval")

                ' Apostrophes in the batch number are doubled before it goes into the quoted SQL
                ' literal; for example 12'4 becomes 12''4.
                dt = _insBll.GetBatchDetails(mfDate, mfDate, "", "", "", "NoFilter", " AND INS_ECLAIMSUB.INN_SUBNO='" & Replace(strBatchNo, "'", "''") & "' ", "")
                If dt.Rows.Count > 0 Then
                    txtBatchNo.Value = dt.Rows(0).Item("INN_SUBNO").ToString()
                    txtFromDate.Value = dt.Rows(0).Item("IND_SUBFROM").ToString()
                    txtInsurance.Value = dt.Rows(0).Item("INC_DESC").ToString()
                    txtNoOfBills.Value = dt.Rows(0).Item("count").ToString()
                    txtToDate.Value = dt.Rows(0).Item("IND_SUBTO").ToString()
                    ' DBNull customer name and code become empty strings. An empty txtCustomer
                    ' later makes loadtohidden_value use the general pending-claims query instead
                    ' of the customer one.
                    txtCustomer.Value = IIf(IsDBNull(dt.Rows(0).Item("CUC_CUST")), "", dt.Rows(0).Item("CUC_CUST"))
                    hdn_customer.Value = IIf(IsDBNull(dt.Rows(0).Item("cu_code")), "", dt.Rows(0).Item("cu_code"))

                    ' TPAName exists only after FillGrid has processed at least one row. When it
                    ' is absent, the TPA field keeps its markup value.
                    If IsNothing(Session("TPAName")) Then
                    Else
                        txtTPA.Value = Session("TPAName").ToString
                    End If

                    ' The HTML claim table is built only when the batch row was found, so an
                    ' unknown batch leaves litData untouched.
                    loadtohidden_value()

                End If

                ' The uploaded-file link and icon stay hidden until FileUpload succeeds. Mail is
                ' the preselected dispatch mode.
                _a_claim.Visible = False
                ImgClaim.Visible = False
                chkMail.Checked = True

            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the claim list as an HTML string: a fixed header row of ten columns, then one row per
    ''' pending claim. The string is stored in litData.InnerText, and btn_hiddensave_Click later
    ''' reads the same text back to fill the mail's [Content1] placeholder. Field values are joined
    ''' into the markup as they come from the table, without HTML encoding.
    ''' </summary>
    Sub loadtohidden_value()
        Try
            Dim str As New Text.StringBuilder
            str.AppendLine("<table class='TableData' cellspacing='0' cellpadding='4' style='width:100%;'>")
            str.AppendLine("<tr  style='vertical-align: middle;height:40px'>")
            str.AppendLine("<td height='30'  style='width:5%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
            str.AppendLine("<strong style='float:left'>")
            str.AppendLine("Sl#</strong></td>")
            str.AppendLine("<td height='30'  style='width:12%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
            str.AppendLine("<strong style='float:left'>")
            str.AppendLine("I.P.No/<br>Hospital No</strong></td>")
            str.AppendLine("<td height='25'  style='color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
            str.AppendLine("<strong style='float:left'>")
            str.AppendLine("Patient Name </strong></td>")
            str.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
            str.AppendLine("<strong style='float:left'>")
            str.AppendLine("UHID/CCN of<br>Insurance Co</strong></td>")
            str.AppendLine("<td height='25'  style='width:15%;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'>")
            str.AppendLine("<strong style='float:left'>")
            str.AppendLine("Customer</strong></td>")
            str.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
            str.AppendLine("Bill No</strong></td>")
            str.AppendLine("<td style='width:8%;text-align:left;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
            str.AppendLine("Bill Date</strong></td>")
            str.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
            str.AppendLine("Bill Amount</strong></td>")
            str.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
            str.AppendLine("Patient Paid</strong></td>")
            str.AppendLine("<td style='width:12%;text-align:right;color:#000;background-color:#DDDDDD;height:25px;margin-bottom:5px;'><strong >")
            str.AppendLine("Net Amount</strong></td>")
            str.AppendLine("</tr>")

            Dim tot1, tot2, tot3 As Integer
            Dim dtGstTable As DataTable
            Dim cust As String
            Dim netamt As Double
            Dim paidamt As Double
            Dim i As Integer

            ' A non-blank customer name selects the customer query keyed by hdn_customer.
            ' Otherwise the general pending-claims query runs. Both receive the BatchNo query
            ' value and the "BP" code.
            If Not txtCustomer.Value.Trim = "" Then
                _dt = _insBll.GetCust_PendingClaims(Session("HoCode"), hdn_customer.Value, Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "")
            Else
                _dt = _insBll.GetPendingClaims(Session("HoCode"), "", "", Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "", "")
            End If

            ' With zero rows the table is never closed or stored, so litData keeps whatever it
            ' already held.
            If _dt.Rows.Count > 0 And Not IsNothing(_dt) Then
                tot1 = 0
                tot2 = 0
                tot3 = 0
                dtGstTable = New DataTable()
                cust = ""
                netamt = 0
                paidamt = 0
                i = 0
                For i = 0 To _dt.Rows.Count - 1
                    str.AppendLine("<tr>")
                    ' Serial numbers are one-based, so the first data row shows 1.
                    str.AppendLine("<td class='TableData' style='width:5%;text-align:left'>" & i + 1 & "</td>")

                    ' With an IP number the cell shows "IPNO/<br>PTNO", for example
                    ' 1234/<br>H5678; without one it shows only the PTNO.
                    If _dt.Rows(i)("IPNO").ToString.Trim.Length > 0 Then
                        str.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _
                                        _dt.Rows(i)("IPNO").ToString & "/<br>" & _dt.Rows(i)("PTNO").ToString & "</td>")
                    Else
                        str.AppendLine("<td class='TableData'style='width:12%;white-space:normal;' >" & _
                                _dt.Rows(i)("PTNO").ToString & "</td>")
                    End If

                    ' ProperCase turns text such as "PATIENT NAME" into "Patient Name" before it
                    ' is placed in the cell.
                    str.AppendLine("<td class='TableData'style='white-space:normal;' >" & StrConv(_dt.Rows(i)("PATIENTNAME").ToString, VbStrConv.ProperCase) & "</td>")
                    str.AppendLine("<td class='TableData'style='width:15%;white-space:normal;' >" & _dt.Rows(i)("POCODE").ToString & "</td>")
                    str.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" & _dt.Rows(i)("Customer").ToString & "</td>")
                    str.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" & _dt.Rows(i)("OPNO").ToString & "</td>")
                    str.AppendLine("<td class='TableData'style='width:8%;white-space:normal;' >" & _dt.Rows(i)("OPDATE").ToString & "</td>")
                    ' These three amount cells use the raw ToString text, not the hdndecimal
                    ' formatting that the grid applies.
                    str.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & _dt.Rows(i)("NETAMOUNT").ToString & "</td>")
                    str.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & _dt.Rows(i)("RPN_PTPAYABLE").ToString & "</td>")
                    str.AppendLine("<td class='TableData'style='text-align:right;width:12%;white-space:normal;' >" & _dt.Rows(i)("CREDITAMOUNT").ToString & "</td>")

                    str.AppendLine("</tr>")

                Next

                str.AppendLine("</table>")

                ' Setting InnerText HTML-encodes the markup when the control renders, so the page
                ' shows it as text. Reading InnerText back returns the original markup, which the
                ' mail step relies on.
                litData.InnerText = str.ToString()

            End If
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Loads the batch's pending claims into grdBatch. It adds a serial-number column in front and
    ''' a Resub_Count column holding a word for how many times each claim was resubmitted. A
    ''' non-empty custcode query value selects the customer query over the general one.
    ''' Session("TPAName") and Session("SubCount") are left holding values from the last processed
    ''' row, and Page_Load reads TPAName right after this call. Failures are logged and reported on
    ''' the client through ShowError.
    ''' </summary>
    Public Function FillGrid() As Boolean
        Dim funCode As String = ""
        Dim dt As New DataTable
        Dim strBatchNo As String
        Dim CustCode As String
        Try

            CustCode = Request("custcode")
            hdn_custcode.Value = Request("custcode")

            strBatchNo = Request("BatchNo")

            If Not CustCode = "" Then
                _dt = _insBll.GetCust_PendingClaims(Session("HoCode"), CustCode, Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "")
            Else
                _dt = _insBll.GetPendingClaims(Session("HoCode"), "", "", Nothing, Nothing, "", "", "", True, True, True, True, "BP", "", Request("BatchNo"), "", "")
            End If


            If _dt.Rows.Count > 0 Then
                ' SLNO is inserted at ordinal 0, which shifts every original column one place to
                ' the right. The fixed indexes 4 and 30 below count this new column.
                _dt.Columns.Add("SLNO").SetOrdinal(0)
                _dt.Columns.Add("Resub_Count", Type.GetType("System.String"))
                Dim resub_cnt As String

                Dim dtn As DataTable
                For i As Integer = 0 To _dt.Rows.Count - 1
                    _dt.Rows(i)("SLNO") = i + 1
                    ' Column 4, the fourth original column, is the key passed to
                    ' GetResubmissionCount. The variable is then reused for the count that comes
                    ' back.
                    resub_cnt = _dt.Rows(i)(4)
                    ' Overwritten on every row, so the session ends up with the last row's
                    ' column-30 value, which Page_Load copies into txtTPA.
                    Session("TPAName") = _dt.Rows(i)(30)
                    dtn = New InsuranceBLL().GetResubmissionCount(resub_cnt)


                    resub_cnt = dtn.Rows(0).Item(0).ToString
                    ' The first cell of the count result, minus one, is the number of
                    ' resubmissions. A count of 1 becomes 0 ("Nil"), 3 becomes 2 ("Second"), and
                    ' 10 becomes 9, which falls to "More than 8". An empty cell leaves Resub_Count
                    ' blank for that row.
                    If resub_cnt <> "" Then
                        resub_cnt = resub_cnt - 1
                        ' Also overwritten per row, so after the loop it holds the last row's
                        ' resubmission number.
                        Session("SubCount") = resub_cnt
                        Select Case resub_cnt
                            Case 0
                                _dt.Rows(i)("Resub_Count") = "Nil"
                            Case 1
                                _dt.Rows(i)("Resub_Count") = "First"
                            Case 2
                                _dt.Rows(i)("Resub_Count") = "Second"
                            Case 3
                                _dt.Rows(i)("Resub_Count") = "Third"
                            Case 4
                                _dt.Rows(i)("Resub_Count") = "Fourth"
                            Case 5
                                _dt.Rows(i)("Resub_Count") = "Fifth"
                            Case 6
                                _dt.Rows(i)("Resub_Count") = "Sixth"
                            Case 7
                                _dt.Rows(i)("Resub_Count") = "Seventh"
                            Case 8
                                _dt.Rows(i)("Resub_Count") = "Eighth"
                            Case Else
                                _dt.Rows(i)("Resub_Count") = "More than 8"

                        End Select
                    End If

                Next

                grdBatch.DataSource = _dt
                grdBatch.DataBind()
                RunScript("SetDatatable();")
                ' Compute sums CREDITAMOUNT over every row, and Format applies hdndecimal.Value as
                ' the pattern. With a pattern of 0.00, a sum of 1500.5 would show as 1500.50.
                lbl_totalamt.Text = Format(_dt.Compute("Sum(CREDITAMOUNT)", ""), hdndecimal.Value)
            End If

        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Load Grid.');")
        End Try
    End Function

    ''' <summary>
    ''' Page method called from client script with "divId" and "path" entries. The file name is the
    ''' text after the last "/" in path, or the whole path if it has no "/". A divId of "A" or "C"
    ''' deletes that file from ~/Uploads/ and returns "rmvStatA" or "rmvStatC". Any other divId
    ''' deletes nothing and is returned unchanged. A missing key throws before the Try block, so
    ''' that case is not logged here.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Shared Function btnRemovAFileSatus(ByVal paramData As Dictionary(Of String, String)) As String

        Dim values() As String
        Dim strFilename As String
        Dim str As String = paramData.Item("divId")
        values = paramData.Item("path").Split("/")
        strFilename = values(values.Length - 1)

        Try
            Dim _insBll As New InsuranceBLL
            Dim _result As Integer = 0
            Dim curDir As String = Directory.GetCurrentDirectory()

            Dim objGen As New GenFunction
            objGen.CheckSession()
            If str = "A" Then
                str = "rmvStatA"

                ' UploadFilePath returns Nothing when the name would resolve outside the uploads
                ' folder, and the delete is then skipped.
                Dim uploadFile As String = UploadFilePath(strFilename)
                If uploadFile IsNot Nothing Then
                    File.Delete(uploadFile)
                End If
            ElseIf str = "C" Then
                str = "rmvStatC"
                Dim uploadFile As String = UploadFilePath(strFilename)
                If uploadFile IsNot Nothing Then
                    File.Delete(uploadFile)
                End If
            End If

            If _result = 0 Then
            Else
                Return False
            End If
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

        ' Runs both after the Try and after a logged exception. If the delete throws after the
        ' status text was set, that status text is still returned.
        btnRemovAFileSatus = str.ToString
    End Function
    ''' <summary>
    ''' Maps a name into the ~/Uploads/ folder. GetFileName drops any directory part, so
    ''' "x/../y.pdf" keeps only "y.pdf", and GetFullPath normalizes the result. The base path gets a
    ''' trailing separator first, so the case-insensitive prefix check cannot match a sibling folder
    ''' such as "Uploads2". Any result outside the base returns Nothing.
    ''' </summary>
    Private Shared Function UploadFilePath(ByVal fileName As String) As String
        Dim baseDir As String = System.IO.Path.GetFullPath(HttpContext.Current.Server.MapPath("~/Uploads/"))
        If Not baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseDir &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, System.IO.Path.GetFileName(fileName)))
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return fullPath
    End Function
    ''' <summary>
    ''' Registers a script block for the client, optionally wrapped in jQuery's document-ready
    ''' handler. The key is the current timestamp to the second plus a Rnd value, so two calls in
    ''' one request get different keys; ScriptManager would drop a second block registered under an
    ''' existing key. The final True makes ScriptManager add the script tags itself.
    ''' </summary>
    Private Sub RunScript(Script As String, Optional addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), _
           DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
    ''' <summary>
    ''' Checks the dispatch fields in order and stops at the first problem, focusing that field and
    ''' showing a warning. The date must be set, and in courier mode the company field must be
    ''' filled. In every mode the same txtCourierCo field must be non-blank; there the warning calls
    ''' it the sender name. Returns True only when every check passes.
    ''' </summary>
    Function Validation() As Boolean

        If txtDate.Text = "" Then
            txtDate.Focus()
            RunScript("ShowError('Warning','Please select date')")
            Return False
        ElseIf chkCourier.Checked = True And txtCourierCo.Text.Trim.Length = 0 Then
            txtCourierCo.Focus()
            RunScript("ShowError('Warning','Please enter courier company ')")
            Return False
        ElseIf txtCourierCo.Text.Trim.Length = 0 Then
            txtCourierCo.Focus()
            RunScript("ShowError('Warning','Please enter sender name')")
            txtCourierCo.Focus()
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Saves the dispatch details and, in mail mode, emails the claim table. Mode-specific field
    ''' checks run first, then Validation, all before any update. The batch is then updated with
    ''' status "S". Only when UpdateBatchDetails returns True do the mail step and the success
    ''' script run. A mail failure is logged and shown, but by then the update call has already
    ''' returned True.
    ''' </summary>
    Protected Sub btn_hiddensave_Click(sender As Object, e As EventArgs) Handles btn_hiddensave.Click
        Try
            Dim insdto As New InsuranceClaimBatchDto
            Dim objGen As New GenFunction

            ' Each checked box assigns SendMode in turn, so if several are checked the last one
            ' wins, in the order courier, hand, mail. For example, courier plus mail saves "M".
            If chkCourier.Checked = True Then
                If txtCourierCo.Text.Trim = "" Then
                    RunScript("ShowError('Warning','Please enter courier company.')")
                    txtCourierCo.Focus()
                    Exit Sub
                End If
                ' Courier mode also requires a consignment number, which is copied to
                ' CositementNo.
                insdto.SendMode = "C"
                If txtConsitmentNo.Text.Trim = "" Then
                    RunScript("ShowError('Warning','Please enter consignment #')")
                    txtConsitmentNo.Focus()
                    Exit Sub
                End If
                insdto.CositementNo = txtConsitmentNo.Text
            End If
            If chkHand.Checked = True Then
                insdto.SendMode = "H"
                If txtCourierCo.Text.Trim = "" Then
                    RunScript("ShowError('Warning','Please enter sender name')")
                    txtCourierCo.Focus()
                    Exit Sub
                End If
            End If

            If chkMail.Checked = True Then
                insdto.SendMode = "M"
                If txtCourierCo.Text.Trim = "" Then
                    RunScript("ShowError('Warning','Please enter sender name')")
                    txtCourierCo.Focus()
                    Exit Sub
                End If
            End If
            ' An empty mode here means no box was checked. VB compares Nothing as equal to "", so
            ' an unset property also fails this check.
            If insdto.SendMode = "" Then
                RunScript("ShowError('Warning','Please select sending mode')")
                Exit Sub
            End If

            If Validation() = False Then
                Exit Sub
            End If
            ' CLng throws for a missing or non-numeric BatchNo, and the outer Catch then reports a
            ' save failure.
            insdto.BatchNo = CLng(Request("BatchNo"))
            insdto.CourierName = txtCourierCo.Text
            insdto.DespStatus = "S"
            ' Parses the entered date with the dd/MM/yyyy pattern into SendDate.
            objGen.ConvertToDate(txtDate.Text, insdto.SendDate, "dd/MM/yyyy")
            insdto.SendRemarks = txtRemarks.Text
            insdto.SendUser = Session("UserCode")

            ' ViewState("Path") is the local temp path that FileUpload set on an earlier postback.
            ' Only its last "\" segment is stored, so ...\Documents\Temp\claim.pdf gives
            ' claim.pdf. Without an upload, an empty file name is saved.
            imgpath1 = ViewState("Path")
            If imgpath1 <> "" Or imgpath1 <> Nothing Then
                Dim values() As String
                Dim strFilename1 As String
                values = imgpath1.Split("\")
                strFilename1 = values(values.Length - 1)
                insdto.Filename = strFilename1
            Else


                insdto.Filename = ""
            End If



            If _insBll.UpdateBatchDetails(insdto, "Send") = True Then
                If chkMail.Checked = True Then

                    Try

                        ' Criteria.GetCriteria and HospitalBLL.Retrieve supply the hospital
                        ' records. One round of mail is sent per returned record, using that
                        ' record's mail server, sender, port and SSL settings.
                        Dim _Criteria As New Criteria

                        _Criteria.GetCriteria()

                        'Initialize the list
                        Dim hospitalDtoList As New List(Of HospitalDto)
                        Dim hBAL As New HospitalBLL


                        hospitalDtoList = hBAL.Retrieve(_Criteria)

                        Dim message As New System.Net.Mail.MailMessage
                        Dim message1 As New System.Net.Mail.MailMessage

                        For Each pd As HospitalDto In hospitalDtoList
                            ' Empty server or sender settings are replaced with fixed fallback
                            ' values. Replacing an empty sender also switches SSL on.
                            If pd.mailserverip = "" Then
                                pd.mailserverip = "smtp.gmail.com"
                            End If
                            If pd.flashmail = "" Then
                                pd.flashmail = "claims.sender@mail.example"
                                pd.mailidpwd = "<SMTP_PASSWORD>"
                                pd.sslenable = 1
                            End If


                            ' The HTML template is read and HTML-decoded once per hospital record,
                            ' then copied to MailBody1. The TPA path fills MailBody1 and the other
                            ' two paths fill MailBody, so each path has its own copy.
                            Dim filepath As String = Server.MapPath("~/Insurance/html/InsuranceMailPattern.htm") 'path of template page
                            Dim fInfo As New System.IO.FileInfo(filepath)
                            Dim sReader As StreamReader = fInfo.OpenText
                            Dim MailBody As String = ""
                            Dim MailBody1 As String = ""
                            MailBody = Server.HtmlDecode(sReader.ReadToEnd)
                            MailBody1 = MailBody
                            sReader.Close()

                            message.Subject = " IPD Credit Bills For Payment. "
                            message1.Subject = " IPD Credit Bills For Payment. "

                            ' Wrapping the decoded litData text in a Literal and rendering it
                            ' yields the table markup as a string for [Content1].
                            Dim ltrls As New Literal

                            ltrls.Text = litData.InnerText

                            Dim stw As New StringBuilder()
                            Dim htextw As New HtmlTextWriter(New IO.StringWriter(stw))
                            ltrls.RenderControl(htextw)
                            Dim Str = stw.ToString()

                            message1.IsBodyHtml = True
                            message.IsBodyHtml = True

                            ' Placeholders filled here: [Head] gets the subject, [INSURANCE] and
                            ' [INSURANCEADDRESS] get the hospital name and address lines, [Date]
                            ' gets today in dd/MMM/yyyy form, [ClaimNo] gets the batch number, and
                            ' [PrintDate] gets an invariant-culture timestamp. [Address] is left
                            ' for each recipient.
                            MailBody = Replace(MailBody, "[Head]", message.Subject)
                            MailBody = Replace(MailBody, "[INSURANCE]", pd.HospitalName)
                            MailBody = Replace(MailBody, "[INSURANCEADDRESS]", pd.HospitalAddress1 & ", " & pd.HospitalAddress2 & pd.HospitalAddress3 & ", " & pd.HospitalAddress4)
                            MailBody = Replace(MailBody, "[Date]", Date.Today.Date.ToString("dd/MMM/yyyy"))
                            MailBody = Replace(MailBody, "[ClaimNo]", txtBatchNo.Value)
                            MailBody = MailBody.Replace("[Content1]", Str)
                            MailBody = MailBody.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                            MailBody1 = Replace(MailBody1, "[Head]", message.Subject)
                            MailBody1 = Replace(MailBody1, "[INSURANCE]", pd.HospitalName)
                            MailBody1 = Replace(MailBody1, "[INSURANCEADDRESS]", pd.HospitalAddress1 & ", " & pd.HospitalAddress2 & pd.HospitalAddress3 & ", " & pd.HospitalAddress4)
                            MailBody1 = Replace(MailBody1, "[Date]", Date.Today.Date.ToString("dd/MMM/yyyy"))
                            MailBody1 = Replace(MailBody1, "[ClaimNo]", txtBatchNo.Value)
                            MailBody1 = MailBody1.Replace("[Content1]", Str)
                            MailBody1 = MailBody1.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))

                            ' Only one recipient group is mailed, chosen in this order: a
                            ' non-blank TPA, else a non-blank insurer, else a non-blank customer.
                            ' Within a group, only contact rows whose TYPE is "T", "I" or "C"
                            ' respectively are used.
                            Dim dt As New DataTable
                            If Not txtTPA.Value.Trim = "" Then
                                dt = _insBll.GetInsurance(txtTPA.Value.Trim)
                                If dt.Rows.Count > 0 Then
                                    For j As Integer = 0 To dt.Rows.Count - 1
                                        If dt.Rows(j)("TYPE").ToString = "T" Then
                                            Dim address As String
                                            ' The address block joins the name and first address
                                            ' line with <br/>, then appends the second line and
                                            ' the phone only when they are non-empty.
                                            address = dt.Rows(j)("NAME").ToString + "<br/>" + dt.Rows(j)("ADD1").ToString
                                            If dt.Rows(j)("ADD2").ToString <> "" Then
                                                address = address + "<br/>" + dt.Rows(j)("ADD2").ToString
                                            End If
                                            If dt.Rows(j)("PHNO").ToString <> "" Then
                                                address = address + "<br/>" + dt.Rows(j)("PHNO").ToString
                                            End If
                                            ' A new message is created per matching row, so
                                            ' recipients and attachments from the previous row are
                                            ' not carried over.
                                            message1 = New System.Net.Mail.MailMessage With {.Subject = message1.Subject, .IsBodyHtml = True}

                                            message1.Body = Replace(MailBody1, "[Address]", address)
                                            message1.From = New System.Net.Mail.MailAddress(pd.flashmail)
                                            message1.To.Add(dt.Rows(j)("EMAILID").ToString())
                                            ' In the TPA path, EMAILREQ "N" disposes the message
                                            ' and leaves the loop, so later TPA rows get no mail
                                            ' either. The insurer path below skips only that row.
                                            If dt.Rows(j)("EMAILREQ").ToString = "N" Then
                                                message1.Dispose()
                                                Exit For
                                            End If

                                            'Attachment of logo
                                            Dim filpath As String
                                            filpath = Server.MapPath("~/img/HospitalLogo.png")
                                            Dim att As System.Net.Mail.Attachment
                                            att = New System.Net.Mail.Attachment(filpath)
                                            ' The ContentId lets the template reference the logo
                                            ' inline by that id.
                                            att.ContentId = "HospitalLogo.png"

                                            message1.Attachments.Add(att)
                                            ' imgpath1 is the local temp path. Uri turns it into a
                                            ' file URI, and LocalPath gives the plain path back
                                            ' for the attachment.
                                            If imgpath1 <> Nothing Then
                                                Dim location As New Uri(imgpath1)
                                                Dim filepath1 As String = location.LocalPath
                                                Dim att1 As System.Net.Mail.Attachment
                                                att1 = New System.Net.Mail.Attachment(filepath1)

                                                message1.Attachments.Add(att1)
                                            End If

                                            Dim mailclnt As New System.Net.Mail.SmtpClient(pd.mailserverip)

                                            ' Credentials are attached only when a password is
                                            ' configured; otherwise the client sends without them.
                                            If pd.mailidpwd <> "" Then
                                                Dim basicAuthenticationInfo As New System.Net.NetworkCredential(pd.flashmail, pd.mailidpwd)

                                                mailclnt.Credentials = basicAuthenticationInfo
                                            End If

                                            ' sslenable is trimmed and converted to a number, and
                                            ' only 1 enables SSL. A non-numeric value throws into
                                            ' the mail Catch.
                                            If CDbl(pd.sslenable.Trim) = 1 Then
                                                mailclnt.EnableSsl = True
                                            Else
                                                mailclnt.EnableSsl = False
                                            End If

                                            mailclnt.Port = pd.smtpport
                                            mailclnt.Send(message1)
                                            message1.Dispose()
                                            mailclnt.Dispose()
                                        Else
                                            message1.Dispose()
                                        End If
                                    Next
                                End If
                            ElseIf Not txtInsurance.Value.Trim = "" Then
                                dt = _insBll.GetInsurance(txtInsurance.Value.Trim)
                                If dt.Rows.Count > 0 Then

                                    For k As Integer = 0 To dt.Rows.Count - 1
                                        If dt.Rows(k)("TYPE").ToString = "I" Then
                                            Dim address As String
                                            address = dt.Rows(k)("NAME").ToString + "<br/>" + dt.Rows(k)("ADD1").ToString
                                            If dt.Rows(k)("ADD2").ToString <> "" Then
                                                address = address + "<br/>" + dt.Rows(k)("ADD2").ToString
                                            End If
                                            If dt.Rows(k)("PHNO").ToString <> "" Then
                                                address = address + "<br/>" + dt.Rows(k)("PHNO").ToString
                                            End If
                                            message = New System.Net.Mail.MailMessage With {.Subject = message.Subject, .IsBodyHtml = True}
                                            message.Body = Replace(MailBody, "[Address]", address)

                                            message.From = New System.Net.Mail.MailAddress(pd.flashmail)
                                            message.To.Add(dt.Rows(k)("EMAILID").ToString())
                                            ' An insurer row with EMAILREQ "N" is skipped, and the
                                            ' loop continues with the next row.
                                            If dt.Rows(k)("EMAILREQ").ToString = "N" Then
                                                message.Dispose()
                                            Else

                                                'Attachment of logo
                                                Dim filpath As String
                                                filpath = Server.MapPath("~/img/HospitalLogo.png")
                                                Dim att As System.Net.Mail.Attachment
                                                att = New System.Net.Mail.Attachment(filpath)
                                                att.ContentId = "HospitalLogo.png"

                                                message.Attachments.Add(att)
                                                If imgpath1 <> Nothing Then
                                                    Dim location As New Uri(imgpath1)
                                                    Dim filepath1 As String = location.LocalPath
                                                    Dim att1 As System.Net.Mail.Attachment
                                                    att1 = New System.Net.Mail.Attachment(filepath1)

                                                    message.Attachments.Add(att1)
                                                End If

                                                Dim mailclnt As New System.Net.Mail.SmtpClient(pd.mailserverip)

                                                If pd.mailidpwd <> "" Then
                                                    Dim basicAuthenticationInfo As New System.Net.NetworkCredential(pd.flashmail, pd.mailidpwd)

                                                    mailclnt.Credentials = basicAuthenticationInfo
                                                End If

                                                If CDbl(pd.sslenable.Trim) = 1 Then
                                                    mailclnt.EnableSsl = True
                                                Else
                                                    mailclnt.EnableSsl = False
                                                End If

                                                mailclnt.Port = pd.smtpport
                                                mailclnt.Send(message)
                                                message.Dispose()
                                                mailclnt.Dispose()
                                            End If

                                        Else
                                            message.Dispose()
                                        End If
                                    Next


                                End If
                            ElseIf Not txtCustomer.Value.Trim = "" Then
                                ' The customer path looks up contacts by hdn_customer and HoCode
                                ' with "N". Rows with an empty CUC_EMAIL are skipped.
                                dt = _insBll.Getcorperate_Customer(hdn_customer.Value.Trim, Session("HoCode"), "N")
                                If dt.Rows.Count > 0 Then

                                    For l As Integer = 0 To dt.Rows.Count - 1
                                        If dt.Rows(l)("TYPE").ToString = "C" Then
                                            Dim address As String
                                            address = dt.Rows(l)("CUC_NAME").ToString + "<br/>" + dt.Rows(l)("CUC_ADD1").ToString
                                            If dt.Rows(l)("CUC_ADD2").ToString <> "" Then
                                                address = address + "<br/>" + dt.Rows(l)("CUC_ADD2").ToString
                                            End If
                                            If dt.Rows(l)("CUC_PHONE").ToString <> "" Then
                                                address = address + "<br/>" + dt.Rows(l)("CUC_PHONE").ToString
                                            End If
                                            MailBody = Replace(MailBody, "[Address]", address)
                                            message.Body = MailBody

                                            message.From = New System.Net.Mail.MailAddress(pd.flashmail)
                                            If dt.Rows(l)("CUC_EMAIL").ToString = "" Then
                                                message.Dispose()
                                            Else
                                                message.To.Add(dt.Rows(l)("CUC_EMAIL").ToString())

                                                'Attachment of logo
                                                Dim filpath As String
                                                filpath = Server.MapPath("~/img/HospitalLogo.png")
                                                Dim att As System.Net.Mail.Attachment
                                                att = New System.Net.Mail.Attachment(filpath)
                                                att.ContentId = "HospitalLogo.png"

                                                message.Attachments.Add(att)
                                                If imgpath1 <> Nothing Then
                                                    Dim location As New Uri(imgpath1)
                                                    Dim filepath1 As String = location.LocalPath
                                                    Dim att1 As System.Net.Mail.Attachment
                                                    att1 = New System.Net.Mail.Attachment(filepath1)

                                                    message.Attachments.Add(att1)
                                                End If

                                                Dim mailclnt As New System.Net.Mail.SmtpClient(pd.mailserverip)

                                                If pd.mailidpwd <> "" Then
                                                    Dim basicAuthenticationInfo As New System.Net.NetworkCredential(pd.flashmail, pd.mailidpwd)

                                                    mailclnt.Credentials = basicAuthenticationInfo
                                                End If

                                                If CDbl(pd.sslenable.Trim) = 1 Then
                                                    mailclnt.EnableSsl = True
                                                Else
                                                    mailclnt.EnableSsl = False
                                                End If

                                                mailclnt.Port = pd.smtpport
                                                mailclnt.Send(message)
                                                message.Dispose()
                                                mailclnt.Dispose()
                                            End If

                                        Else
                                            message.Dispose()
                                        End If
                                    Next

                                End If
                            End If

                        Next
                    Catch ex As Exception
                        ' A mail failure is logged and shown with the exception text, and Exit Sub
                        ' skips the success script below.
                        objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                        ' JavaScriptStringEncode stops quotes in the message from breaking the
                        ' script's string literal.
                        RunScript("ShowError('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');")
                        Exit Sub
                    End Try
                End If
                ' On success the client shows a confirmation, clicks its own close button and
                ' clicks the parent window's Search element.
                RunScript("ShowSuccess();$('#btnDialogClose').click(); window.parent.$('.Search').click();")


            End If
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Save Batch Details.');")
        End Try

    End Sub
    ''' <summary>
    ''' This empty override removes the page's check that a rendered control sits inside a server
    ''' form. Without it, a RenderControl call made outside normal page rendering would fail that
    ''' check.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub
    ''' <summary>
    ''' Accepts one attached PDF and passes it to FileUpload. The remote folder is built from the
    ''' PatientFileFolder setting, a fixed patient segment and the DischargeBill folder, for example
    ''' "PatientDocs/0000000000/DischargeBill" when the setting is absent. Errors are only logged.
    ''' </summary>
    Protected Sub btn_upload_Click(sender As Object, e As EventArgs) Handles btn_upload.Click
        Dim fileoptype As String
        Me.ViewState("Ftypes") = ".pdf"

        Dim objphy As New PhyFileBLL
        Dim dt1 As New DataTable
        Dim folderRootPath As String = Server.MapPath(".") + "\..\Documents\Temp\"
        ' The fixed text is split on "/", and its first part, trimmed to 0000000000, names the
        ' patient folder.
        divLbl_pId.InnerText = "0000000000 / " & "IP"
        Dim patientcode As String = divLbl_pId.InnerText
        Dim dbPathvalueSplit() As String
        dbPathvalueSplit = patientcode.Split("/")
        Dim folderPath As String
        Dim PatDocFolder As String = Nothing
        hidFolderName.Value = "DischargeBill"
        PatDocFolder = ConfigurationManager.AppSettings("PatientFileFolder")

        ' A missing setting is Nothing, which VB also treats as equal to "", so it gives
        ' "PatientDocs/". An empty string gives "". Any other value gets a trailing "/", so "Docs"
        ' becomes "Docs/".
        If IsNothing(PatDocFolder) AndAlso PatDocFolder = "" Then
            PatDocFolder = "PatientDocs/"
        ElseIf String.IsNullOrEmpty(PatDocFolder) Then
            PatDocFolder = ""
        Else
            PatDocFolder = PatDocFolder & "/"
        End If

        folderPath = PatDocFolder & dbPathvalueSplit(0).Trim() & "/" & hidFolderName.Value.Trim()


        Dim dFunctions As New ClassDbFunctions
        Try
            Dim Src As String = ""
            If Not txt_fileupload.HasFile Then
                txt_fileupload.Focus()
                RunScript("ShowError('Warning','File cannot be blank')")
                Exit Sub
            End If
            If txt_fileupload.HasFile Then

                If txt_fileupload.HasFile Then

                    hdnCheckFileUploaded1.Value = "1"

                    Src = txt_fileupload.FileName
                    hdnClaimFile.Value = txt_fileupload.FileName
                    ' Only spaces are removed, so "claim form.pdf" becomes "claimform.pdf" and
                    ' underscores are kept. The cleaned name goes to ViewState and lblClaim, but
                    ' FileUpload is later given the original FileName.
                    If Src.Contains(" ") Or Src.Contains("_") Then
                        Src = Src.Replace(" ", "")
                    End If
                    ViewState("filename") = Src
                    lblClaim.Value = Src

                    'match uploaded file type with the configured document file types
                    Me.ViewState("sFileTypes") = ConfigurationManager.AppSettings("DocumentFileTypes")
                    ' The text after the last dot must equal one trimmed entry of the
                    ' comma-separated DocumentFileTypes setting. With no match, FirstOrDefault
                    ' returns Nothing, which equals "" in VB, and the file is rejected. If the
                    ' setting is absent, ToString throws and the error is only logged.
                    Dim sFileTypes As String() = Me.ViewState("sFileTypes").ToString().Split(",")
                    Dim sTempFileType = From type In sFileTypes
                                        Where type.Trim() = Src.Substring(Src.LastIndexOf(".") + 1).Trim() And Not type = ""
                                        Select type

                    If sTempFileType.FirstOrDefault = "" Then
                        RunScript("ShowError('Warning','Uploaded file type is not allowed');")
                        Exit Sub
                    End If
                    fileoptype = Src.Substring(Src.LastIndexOf("."), 3)
                    ' Whatever the setting allows, the four characters starting at the last dot
                    ' must read ".PDF" in any letter case. A name with fewer than three characters
                    ' after its last dot makes Substring throw, and that error is only logged.
                    If Src.Substring(Src.LastIndexOf("."), 4).ToUpper().Trim() <> ".PDF" Then
                        RunScript("ShowError('Warning','Uploaded file type is not allowed');")
                        Exit Sub
                    End If


                    ' The last argument is the patient folder with a trailing slash, for example
                    ' "PatientDocs/0000000000/". FolderCreate uses it to create missing parent
                    ' folders.
                    If FileUpload(txt_fileupload.FileName, folderRootPath, folderPath, PatDocFolder & dbPathvalueSplit(0).Trim() & "/") Then
                        RunScript("ShowError('Warning','File Uploaded.');")
                    ElseIf Not txt_fileupload.FileName = "" Then
                    End If
                End If

            End If
        Catch ex As Exception

            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")


        End Try
    End Sub
    ''' <summary>
    ''' Saves the posted file to the local Documents\Temp folder, uploads it over FTP to
    ''' FtpImagePath/folderName/name with the hospital settings' credentials, and shows a link to
    ''' its web copy. Returns True only when folder creation, the FTP transfer and the web-path
    ''' lookup all succeed; any failure is logged and returns False. The sFilePath argument is
    ''' replaced by the fixed Temp path.
    ''' </summary>
    Private Function FileUpload(ByVal FileName As String, ByVal sFilePath As String, folderName As String, patientfolder As String) As Boolean
        Dim OurInsBll As New InsuranceBLL

        Dim NewFileName As String
        Dim dto As New InsuranceDto
        Dim dFunctions As New ClassDbFunctions


        Try
            Dim settingBll As New SettingsBLL
            Dim settingDto As New HospitalSettingsDto
            settingDto = settingBll.GetHospitalSettings()

            'generate an absolute path in the temp folder to save the file before uploading.
            Dim fileArray(2) As String
            Dim filenames As String
            Dim intpos As Integer

            sFilePath = Server.MapPath(".") & "\..\Documents\Temp\"

            If (FolderCreate(folderName, settingDto.FtpUserName, settingDto.FtpPassword, settingDto.FtpImagePath, patientfolder)) Then
                intpos = FileName.LastIndexOf(".")
                If intpos > 0 Then
                    fileArray(0) = FileName.Substring(0, intpos)
                    fileArray(1) = FileName.Substring(intpos + 1)
                End If
                ' fileArray has an upper bound of 2, so it has three slots and the Length check
                ' always holds. The name is rebuilt as base, dot and extension: "claim.pdf" splits
                ' at index 5 into "claim" and "pdf" and becomes "claim.pdf" again.
                filenames = fileArray(0)
                If fileArray.Length > 1 Then
                    filenames = filenames & "." & fileArray(1)
                End If
                txt_fileupload.SaveAs(sFilePath & filenames)
                txt_fileupload.SaveAs(sFilePath & filenames)
                ' Set before the FTP transfer, so the save handler still sees this path if the
                ' transfer then fails.
                ViewState("Path") = sFilePath & filenames
                Dim wdt As DataTable
                wdt = OurInsBll.Getweblink()
                Try
                    ' The URL joins the FTP root, the folder path and the file name with "/". The
                    ' request uses passive, binary mode with no keep-alive.
                    Dim request As System.Net.FtpWebRequest = DirectCast(WebRequest.Create(settingDto.FtpImagePath.Trim() & "/" & folderName & "/" & filenames), FtpWebRequest)
                    request.Method = WebRequestMethods.Ftp.UploadFile

                    request.Credentials = New NetworkCredential(settingDto.FtpUserName, settingDto.FtpPassword)
                    request.UsePassive = True
                    request.UseBinary = True
                    request.KeepAlive = False

                    Dim bFile As String = sFilePath & filenames
                    Dim bFileData() As Byte
                    Using FileStream As New FileStream(bFile, FileMode.OpenOrCreate)

                        'read file into a byte array
                        ReDim bFileData((FileStream.Length) - 1)
                        FileStream.Read(bFileData, 0, FileStream.Length)
                        FileStream.Flush()
                        FileStream.Close()
                    End Using


                    request.ContentLength = bFileData.Length
                    Using Writer As System.IO.Stream = request.GetRequestStream()

                        'write file to FTP server
                        Writer.Write(bFileData, 0, bFileData.Length)
                        Writer.Close()
                    End Using


                    ' GetResponse completes the transfer and raises a WebException if the server
                    ' rejects it.
                    Dim response As System.Net.FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
                    response.Close()

                Catch webex As WebException
                    Dim response As System.Net.FtpWebResponse = DirectCast(webex.Response, FtpWebResponse)

                    Dim objGen As New GenFunction
                    objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & webex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, webex, "", "")
                    ' The FTP error is logged here and rethrown, so the outer Catch logs it again
                    ' and returns False.
                    Throw
                End Try


                ' The first cell of Getweblink's first row is the web base path. A DBNull there,
                ' or no row at all, ends the upload with False through the Catch.
                If IsDBNull(wdt.Rows(0)(0)) Then
                    Throw New Exception("Feild HOC_WEB_IMAGEPATH in hospital table is empty")
                End If
                Dim imgPath As String = wdt.Rows(0)(0).ToString
                ViewState("Weburl") = filenames

                If filenames <> "" Then
                    ViewState("Weburlreplcd") = lblClaim.Value
                    _a_claim.Visible = True
                    ImgClaim.Visible = True
                    ' The link and the hidden href both point at the web path, for example
                    ' base/PatientDocs/0000000000/DischargeBill/claim.pdf.
                    _a_claim.HRef = imgPath & "/" & folderName & "/" & filenames
                    hdnhref.Value = imgPath & "/" & folderName & "/" & filenames
                    _a_claim.InnerText = filenames
                End If

                NewFileName = filenames
            Else
                Return False
            End If
        Catch ex As Exception
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates folder_name under ftpPath with an FTP make-directory request and returns True on
    ''' success. If the reply is a 550 whose text says the path cannot be found, it first creates
    ''' patientfolder, recursing with that folder's own parent, and then retries folder_name. Any
    ''' other 550 reply counts as success. Other errors, or a failed retry, are logged and return
    ''' False.
    ''' </summary>
    Private Function FolderCreate(ByVal folder_name As String, ByVal userName As String, ByVal pass As String, ByVal ftpPath As String, ByVal patientfolder As String) As Boolean
        Try


            Dim request As Net.FtpWebRequest = WebRequest.Create(ftpPath & "/" & folder_name)


            request.Credentials = New NetworkCredential(userName, pass)
            request.Method = WebRequestMethods.Ftp.MakeDirectory

            request.KeepAlive = False

            Dim response As FtpWebResponse = request.GetResponse
            response.Close()


        Catch webex As WebException
            Dim response As FtpWebResponse = DirectCast(webex.Response, FtpWebResponse)

            response.Close()
            If response.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                If InStr(response.StatusDescription, "The system cannot find the path specified") > 0 Then

                    ' The parent passed on is patientfolder cut after its previous "/". So
                    ' "PatientDocs/0000000000/" gives "PatientDocs/", and "PatientDocs/" gives "".
                    ' If creating a folder whose parent is "" also fails with path-not-found, the
                    ' recursion stops and returns False.
                    If patientfolder <> "" AndAlso FolderCreate(patientfolder, userName, pass, ftpPath, patientfolder.Substring(0, patientfolder.TrimEnd("/"c).LastIndexOf("/") + 1)) Then
                        If FolderCreate(folder_name, userName, pass, ftpPath, patientfolder) Then
                            Return True
                        End If
                    Else
                        Return False
                    End If

                Else
                    Return True
                End If
            End If
            response.Close()
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & webex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, webex, "", "")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs for each bound row. Once the grid holds at least one row, the header is marked as a
    ''' table-header section so it renders inside &lt;thead&gt;. For data rows, cells 12 to 14 are
    ''' reformatted with the hdndecimal pattern. Val turns non-numeric text into 0, and these
    ''' positions must match the grid's column order.
    ''' </summary>
    Protected Sub grdBatch_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grdBatch.RowDataBound
        If grdBatch.Rows.Count > 0 Then
            grdBatch.HeaderRow.TableSection = TableRowSection.TableHeader
        End If

        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Cells(12).Text = Format(Val(e.Row.Cells(12).Text), hdndecimal.Value)
            e.Row.Cells(13).Text = Format(Val(e.Row.Cells(13).Text), hdndecimal.Value)
            e.Row.Cells(14).Text = Format(Val(e.Row.Cells(14).Text), hdndecimal.Value)

        End If
    End Sub
    Protected Sub Page_SaveStateComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SaveStateComplete

    End Sub

End Class
