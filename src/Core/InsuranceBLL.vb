Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Claim batches (INS_ECLAIMSUB), their bills (INS_ECLAIMBILL), insurers and TPAs
    ''' (INS_COMPANY) and corporate customers (CU_CUSTOMER).</summary>
    Public Class InsuranceBLL
        Private ReadOnly _db As New ClassDbFunctions

        ''' <summary>The bill rows of a batch. The page reads two columns by position, after it has put
        ''' SLNO in front: the bill no (3 here, 4 there) and the TPA's name (29 here, 30 there).</summary>
        Private Const BillsSql As String =
            "SELECT B.INC_IPNO AS IPNO, B.INC_PTNO AS PTNO, B.INC_PATIENTNAME AS PATIENTNAME, B.INC_BILLNO AS OPNO," &
            " TO_CHAR(B.IND_BILLDATE, 'DD/MM/YYYY') AS OPDATE, B.INC_POCODE AS POCODE, C.CUC_NAME AS Customer," &
            " B.INN_NETAMOUNT AS NETAMOUNT, B.INN_PTPAYABLE AS RPN_PTPAYABLE, B.INN_CREDITAMOUNT AS CREDITAMOUNT," &
            " S.INN_SUBNO, TO_CHAR(S.IND_SUBFROM, 'DD/MM/YYYY') AS IND_SUBFROM, TO_CHAR(S.IND_SUBTO, 'DD/MM/YYYY') AS IND_SUBTO," &
            " S.INC_HOCODE, I.INC_CODE, I.INC_DESC, C.CUC_CODE, S.INC_TPACODE," &
            " TO_CHAR(B.IND_ADMITDATE, 'DD/MM/YYYY') AS ADMITDATE, TO_CHAR(B.IND_DISCHARGEDATE, 'DD/MM/YYYY') AS DISCHARGEDATE," &
            " B.INC_DOCTOR AS DOCTOR, B.INC_DEPARTMENT AS DEPARTMENT, B.INC_POLICYNO AS POLICYNO," &
            " S.INC_DESPSTATUS, S.INC_SENDMODE, TO_CHAR(S.IND_SENDDATE, 'DD/MM/YYYY') AS IND_SENDDATE, S.INC_COURIER, S.INC_CONSIGNNO," &
            " S.INC_FILENAME, T.INC_DESC AS TPANAME" &
            " FROM INS_ECLAIMBILL B JOIN INS_ECLAIMSUB S ON S.INN_SUBNO = B.INN_SUBNO" &
            " LEFT JOIN INS_COMPANY I ON I.INC_CODE = S.INC_INSCODE LEFT JOIN INS_COMPANY T ON T.INC_CODE = S.INC_TPACODE" &
            " LEFT JOIN CU_CUSTOMER C ON C.CUC_CODE = S.INC_CUSTCODE" &
            " WHERE S.INC_HOCODE = @ho AND S.INN_SUBNO = @batch"

        ''' <summary>The .NET number format of amounts, with the signed-in hospital's decimals.</summary>
        Public Function FormatDecimal() As String
            Dim dt As DataTable = _db.GetDataTable("SELECT HOC_DECIMAL FROM HOSPITAL WHERE HOC_CODE = @ho", New NpgsqlParameter("ho", New Criteria().GetCriteria().HoCode))
            Dim decimals As Integer = dt.Rows(0)(0)
            Return If(decimals > 0, "0." & New String("0"c, decimals), "0")
        End Function

        ''' <summary>Batches with their insurer, customer and number of bills. Unless dateFilter is
        ''' "NoFilter" only those submitted from fromDate to toDate; condition is SQL the caller adds.</summary>
        Public Function GetBatchDetails(ByVal fromDate As Date, ByVal toDate As Date, ByVal insuranceCode As String, ByVal tpaCode As String,
                                        ByVal customerCode As String, ByVal dateFilter As String, ByVal condition As String, ByVal orderBy As String) As DataTable
            Dim sql As String = "SELECT INS_ECLAIMSUB.INN_SUBNO, TO_CHAR(IND_SUBFROM, 'DD/MM/YYYY') AS IND_SUBFROM, TO_CHAR(IND_SUBTO, 'DD/MM/YYYY') AS IND_SUBTO," &
                " INC_DESC, (SELECT COUNT(*) FROM INS_ECLAIMBILL B WHERE B.INN_SUBNO = INS_ECLAIMSUB.INN_SUBNO) AS count," &
                " CUC_NAME AS CUC_CUST, CUC_CODE AS cu_code" &
                " FROM INS_ECLAIMSUB LEFT JOIN INS_COMPANY ON INC_CODE = INC_INSCODE LEFT JOIN CU_CUSTOMER ON CUC_CODE = INC_CUSTCODE WHERE 1 = 1"
            If dateFilter <> "NoFilter" Then
                sql &= " AND IND_SUBFROM BETWEEN @from AND @to"
            End If
            Return _db.GetDataTable(sql & condition, New NpgsqlParameter("from", fromDate.Date), New NpgsqlParameter("to", toDate.Date))
        End Function

        ''' <summary>The bills of a batch of the hospital; the page passes no other filter.</summary>
        Public Function GetPendingClaims(ByVal hoCode As String, ByVal insuranceCode As String, ByVal tpaCode As String, ByVal fromDate As Object, ByVal toDate As Object,
                                         ByVal ipNo As String, ByVal ptNo As String, ByVal billNo As String, ByVal ip As Boolean, ByVal op As Boolean,
                                         ByVal credit As Boolean, ByVal cash As Boolean, ByVal status As String, ByVal billType As String,
                                         ByVal batchNo As String, ByVal orderBy As String, ByVal condition As String) As DataTable
            Return _db.GetDataTable(BillsSql, New NpgsqlParameter("ho", hoCode), New NpgsqlParameter("batch", CLng(batchNo)))
        End Function

        ''' <summary>The bills of a corporate customer's batch of the hospital.</summary>
        Public Function GetCust_PendingClaims(ByVal hoCode As String, ByVal customerCode As String, ByVal fromDate As Object, ByVal toDate As Object,
                                              ByVal ipNo As String, ByVal ptNo As String, ByVal billNo As String, ByVal ip As Boolean, ByVal op As Boolean,
                                              ByVal credit As Boolean, ByVal cash As Boolean, ByVal status As String, ByVal billType As String,
                                              ByVal batchNo As String, ByVal orderBy As String) As DataTable
            Return _db.GetDataTable(BillsSql & " AND C.CUC_CODE = @cust", New NpgsqlParameter("ho", hoCode), New NpgsqlParameter("batch", CLng(batchNo)),
                                    New NpgsqlParameter("cust", customerCode))
        End Function

        ''' <summary>One cell: how many batches hold the bill.</summary>
        Public Function GetResubmissionCount(ByVal billNo As String) As DataTable
            Return _db.GetDataTable("SELECT COUNT(*) FROM INS_ECLAIMBILL WHERE INC_BILLNO = @bill", New NpgsqlParameter("bill", billNo))
        End Function

        ''' <summary>Writes how the batch was sent into its INS_ECLAIMSUB row; True when the row was written.</summary>
        Public Function UpdateBatchDetails(ByVal dto As InsuranceClaimBatchDto, ByVal action As String) As Boolean
            Return _db.ExecuteNonQuery("UPDATE INS_ECLAIMSUB SET INC_SENDMODE = @mode, INC_CONSIGNNO = @consignment, INC_COURIER = @courier," &
                                       " INC_DESPSTATUS = @status, IND_SENDDATE = @date, INC_SENDREMARKS = @remarks, INC_SENDUSER = @user," &
                                       " INC_FILENAME = @file WHERE INN_SUBNO = @batch",
                                       New NpgsqlParameter("mode", dto.SendMode), New NpgsqlParameter("consignment", dto.CositementNo),
                                       New NpgsqlParameter("courier", dto.CourierName), New NpgsqlParameter("status", dto.DespStatus),
                                       New NpgsqlParameter("date", dto.SendDate.Date), New NpgsqlParameter("remarks", dto.SendRemarks),
                                       New NpgsqlParameter("user", dto.SendUser), New NpgsqlParameter("file", dto.Filename),
                                       New NpgsqlParameter("batch", dto.BatchNo)) > 0
        End Function

        ''' <summary>The insurers and TPAs of that name, with where and whether to mail them.</summary>
        Public Function GetInsurance(ByVal name As String) As DataTable
            Return _db.GetDataTable("SELECT INC_TYPE AS TYPE, INC_DESC AS NAME, INC_ADD1 AS ADD1, INC_ADD2 AS ADD2, INC_PHONE AS PHNO," &
                                    " INC_EMAIL AS EMAILID, INC_EMAILREQ AS EMAILREQ FROM INS_COMPANY WHERE INC_DESC = @name", New NpgsqlParameter("name", name))
        End Function

        ''' <summary>The hospital's corporate customer of that code, when its deleted flag is as given.</summary>
        Public Function Getcorperate_Customer(ByVal customerCode As String, ByVal hoCode As String, ByVal deleted As String) As DataTable
            Return _db.GetDataTable("SELECT 'C' AS TYPE, CUC_NAME, CUC_ADD1, CUC_ADD2, CUC_PHONE, CUC_EMAIL FROM CU_CUSTOMER" &
                                    " WHERE CUC_CODE = @code AND CUC_HOCODE = @ho AND CUC_DELETED = @deleted",
                                    New NpgsqlParameter("code", customerCode), New NpgsqlParameter("ho", hoCode), New NpgsqlParameter("deleted", deleted))
        End Function

        ''' <summary>One cell: the web path (HOC_WEB_IMAGEPATH) that the signed-in hospital's FTP store is seen under.</summary>
        Public Function Getweblink() As DataTable
            Return _db.GetDataTable("SELECT HOC_WEB_IMAGEPATH FROM HOSPITAL WHERE HOC_CODE = @ho", New NpgsqlParameter("ho", New Criteria().GetCriteria().HoCode))
        End Function
    End Class
End Namespace
