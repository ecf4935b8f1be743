Imports System.Globalization
Imports Cylaza.Mediware.CAS.Core
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain

    Public Class ReferenceBLL

        Public Function GetReferenceItems(ByVal ptNo As String, ByVal doCode As String, ByVal reqDate As Object, ByVal deptCode As String, ByVal moduleCode As String, ByVal reqSlNo As String) As DataTable
            ' The arguments bind as @p0 = ptNo, @p1 = doCode, @p2 = deptCode, @p3 = moduleCode and
            ' @p4 = reqSlNo. An empty moduleCode selects the requests made by doCode; any other
            ' moduleCode selects that module's requests whoever made them. Empty deptCode and
            ' reqSlNo apply no filter, and the newest request number comes first.
            Dim dt As DataTable = Db.Table("SELECT R.VREQSLNO, R.VISITTYPECODE, " &
                "CASE R.VISITTYPECODE WHEN 'V' THEN 'Consultation' WHEN 'A' THEN 'Admission' WHEN 'B' THEN 'Advance Booking' WHEN 'D' THEN 'Diet Counseling' WHEN 'I' THEN 'Reference to IP' WHEN 'O' THEN 'Reference to OP' END AS VISITTYPE, " &
                "R.VREQTODATE, R.VREQTODOCODE, D.DOC_NAME AS DOCTORTONAME, P.DEPT_DESC AS DocDeptDesc, R.VISITREMARKS, " &
                "CASE R.REQTYPE WHEN 'R' THEN 'Routine' WHEN 'U' THEN 'Urgent' WHEN 'E' THEN 'Emergency' ELSE '' END AS ReqType, " &
                "R.VRC_REQTOMHCODE, H.MHC_DESC, R.TKNAPPOINTMENTDATE AS TknApoinmentDate, R.TOKENNUMBER AS TokenNumber, R.REPLYREMARK AS ReplyRemark, " &
                "IFNULL(R.VISITSLNO, '') AS VISITSLNO, R.VREQCANCEL, IFNULL(R.VREQCLOSE, '') AS VREQCLOSE, R.VREQIPNO, R.VAPPROVALREQ, A.RSC_DESC AS AdmnReason, T.PTN_NAME " &
                "FROM VISITREQUEST R LEFT JOIN DOCTOR D ON D.DO_CODE = R.VREQTODOCODE LEFT JOIN DEPARTMENT P ON P.DEPT_CODE = D.DEPT_CODE " &
                "LEFT JOIN HOSPITAL H ON H.MH_CODE = R.VRC_REQTOMHCODE LEFT JOIN ADMITREASON A ON A.RS_CODE = R.RS_CODE LEFT JOIN PATIENT T ON T.PT_NO = R.PT_NO " &
                "WHERE R.PT_NO = @p0 AND CASE WHEN IFNULL(@p3, '') = '' THEN R.VREQBYDOCODE = @p1 ELSE R.MODULECODE = @p3 END " &
                "AND (IFNULL(@p2, '') = '' OR D.DEPT_CODE = @p2) AND (IFNULL(@p4, '') = '' OR R.VREQSLNO = @p4) ORDER BY R.VREQSLNO DESC",
                ptNo, doCode, deptCode, moduleCode, reqSlNo)
            For Each row As DataRow In dt.Rows
                ' Rewrites the stored date in place for display, keeping the time only for Advance
                ' Booking ('B'): "2026-12-20 15:30:00" becomes "20/12/2026 03:30 PM" for B and
                ' "20/12/2026" for other types. A NULL date, or a date in another layout, makes
                ' ParseExact throw.
                Dim toDate As Date = Date.ParseExact(row("VREQTODATE").ToString(), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                row("VREQTODATE") = toDate.ToString(If(row("VISITTYPECODE").ToString() = "B", "dd/MM/yyyy hh:mm tt", "dd/MM/yyyy"), CultureInfo.InvariantCulture)
            Next
            ' The AdmnReason column is dropped when no row is an admission, so callers must check
            ' that it exists before reading it.
            If dt.Select("VISITTYPECODE='A'").Length = 0 Then
                dt.Columns.Remove("AdmnReason")
            End If
            Return dt
        End Function

        ''' <summary>
        ''' Every item, plus the optional OPCONSULT row, goes through one transaction. Any exception
        ''' skips Commit, and disposing the uncommitted transaction undoes the earlier rows; the
        ''' error is logged and False is returned instead of thrown. On return, admitNo holds the
        ''' request number of the last item processed.
        ''' </summary>
        Public Function Save(ByVal list As List(Of ReferenceDto), ByRef admitNo As String, ByVal x As String, ByVal opConsult As OpConsultDto, ByVal moduleCode As String) As Boolean
            Try
                Using con As SqliteConnection = Db.Open(), tran As SqliteTransaction = con.BeginTransaction()
                    For Each item As ReferenceDto In list
                        If String.IsNullOrEmpty(item.sRefEditSlno) Then
                            ' Nothing approval and cancel flags are stored as "N", the Booleans as
                            ' "Y"/"N", and the dates in the Db.SqlDate layout.
                            Db.Command(con, "INSERT INTO VISITREQUEST (PT_NO, VISITTYPECODE, VREQBYDOCODE, VREQTODOCODE, VREQTODATE, VREQBYDATE, VISITREMARKS, REQTYPE, RS_CODE, VAPPROVALREQ, " &
                                "VRC_REQTOMHCODE, VRC_REQBYMHCODE, VREQVISITSLNO, VREQIPNO, VREQCANCEL, MODULECODE, USERCODE, ISDONOR, EMERGENCY, VSC_SLNO_UNIQ) " &
                                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19)",
                                item.PtNo, item.VisitType, item.ReqByDoctorCode, item.ReqToDoctorCode, Db.SqlDate(item.VisiReqToDate), Db.SqlDate(item.VisiReqByDate),
                                item.RemarksBy, item.RequestType, item.RsCode, If(item.VisitPresReqApprove, "N"), item.RequestToHospital, item.MultiHospitalCode,
                                item.VisitslNo, item.VisitRequestIpNo, If(item.VisitRequestCancel, "N"), item.ModuleCode, item.UserCode,
                                If(item.IsDonor, "Y", "N"), If(item.EmergencyPatient, "Y", "N"), item.VscSlnoUniq).ExecuteNonQuery()
                            ' last_insert_rowid is per connection, so this must run on con
                            ' straight after the insert. The code treats the rowid as the new
                            ' VREQSLNO, and the conversion step below uses it that way.
                            admitNo = Db.Command(con, "SELECT last_insert_rowid()").ExecuteScalar().ToString()
                        Else
                            ' An edit changes only type, target doctor, date, remarks, urgency,
                            ' reason, approval and target hospital. Patient, requester, module and
                            ' the flag columns keep their first values.
                            Db.Command(con, "UPDATE VISITREQUEST SET VISITTYPECODE = @p0, VREQTODOCODE = @p1, VREQTODATE = @p2, VISITREMARKS = @p3, REQTYPE = @p4, RS_CODE = @p5, " &
                                "VAPPROVALREQ = @p6, VRC_REQTOMHCODE = @p7 WHERE VREQSLNO = @p8",
                                item.VisitType, item.ReqToDoctorCode, Db.SqlDate(item.VisiReqToDate), item.RemarksBy, item.RequestType, item.RsCode,
                                If(item.VisitPresReqApprove, "N"), item.RequestToHospital, item.sRefEditSlno).ExecuteNonQuery()
                            admitNo = item.sRefEditSlno
                        End If
                        If item.AutoVisitConversion = "Y" Then
                            ' The new visit number is the largest numeric VISITSLNO plus one, or
                            ' 1001 on an empty table; if the highest visit is 1002, the new one is
                            ' 1003.
                            Db.Command(con, "INSERT INTO VISIT (VISITSLNO, PT_NO, DO_CODE, VISITDATE, MH_CODE) VALUES ((SELECT IFNULL(MAX(CAST(VISITSLNO AS INTEGER)), 1000) + 1 FROM VISIT), @p0, @p1, @p2, @p3)",
                                item.PtNo, item.ReqToDoctorCode, Db.SqlDate(item.VisiReqToDate), item.RequestToHospital).ExecuteNonQuery()
                            ' After the VISIT insert, last_insert_rowid() is that visit's rowid,
                            ' so the subquery finds the visit only where VSC_SLNO_UNIQ equals it;
                            ' otherwise the request's VISITSLNO becomes NULL. The request is also
                            ' closed with VREQCLOSE 'Y'.
                            Db.Command(con, "UPDATE VISITREQUEST SET VISITSLNO = (SELECT VISITSLNO FROM VISIT WHERE VSC_SLNO_UNIQ = last_insert_rowid()), VREQCLOSE = 'Y' WHERE VREQSLNO = @p0", admitNo).ExecuteNonQuery()
                        End If
                    Next
                    If moduleCode = "WE" Then
                        ' INSERT OR IGNORE leaves an existing row in place when a constraint
                        ' conflicts, so saving again for the same consultation does not fail.
                        ' opConsult must be set in this case; Nothing throws, and the whole save
                        ' rolls back.
                        Db.Command(con, "INSERT OR IGNORE INTO OPCONSULT (VISITSLNO, DO_CODE, PT_NO, VISITDATE, USERCODE, MH_CODE, DAYAGE, MONTHAGE, YEARAGE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                            opConsult.VisitSlNo, opConsult.DoctorCode, opConsult.PatientNo, Db.SqlDate(opConsult.VisitDate), opConsult.UserCode, opConsult.MultiHospitalCode,
                            opConsult.DayAge, opConsult.MonthAge, opConsult.YearAge).ExecuteNonQuery()
                    End If
                    tran.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim objGenFun As New GenFunction
                objGenFun.AddToLogFile("Method : ReferenceBLL.Save , Exception: " & ex.Message, ex, "", "")
                Return False
            End Try
        End Function

        Public Function CancelVisit(ByVal reqSlNo As String) As Boolean
            ' Only flags the request as cancelled; any visit made from it is left open, unlike
            ' ReferedPatientConsultedCancel.
            Return Db.Execute("UPDATE VISITREQUEST SET VREQCANCEL = 'Y' WHERE VREQSLNO = @p0", reqSlNo) > 0
        End Function

        ''' <summary>
        ''' Cancels a converted request and its visit together. It returns False, without writing
        ''' anything, when the request is not found for that patient and type, or when the visit's
        ''' VSC_STATUS is 'C'. Returning inside the Using disposes the uncommitted transaction.
        ''' </summary>
        Public Function ReferedPatientConsultedCancel(ByVal ptNo As String, ByVal reqSlNo As String, ByVal reqDate As Date, ByVal typeCode As String) As Boolean
            Using con As SqliteConnection = Db.Open(), tran As SqliteTransaction = con.BeginTransaction()
                Dim visitNo As Object = Db.Command(con, "SELECT VISITSLNO FROM VISITREQUEST WHERE VREQSLNO = @p0 AND PT_NO = @p1 AND VISITTYPECODE = @p2", reqSlNo, ptNo, typeCode).ExecuteScalar()
                If visitNo Is Nothing OrElse CLng(Db.Command(con, "SELECT COUNT(*) FROM VISIT WHERE VISITSLNO = @p0 AND PT_NO = @p1 AND VSC_STATUS = 'C'", visitNo, ptNo).ExecuteScalar()) > 0 Then
                    Return False
                End If
                ' The visit and the request are updated in the same transaction, so neither change
                ' is kept without the other.
                Db.Command(con, "UPDATE VISIT SET CANCEL = 'Y' WHERE VISITSLNO = @p0 AND PT_NO = @p1", visitNo, ptNo).ExecuteNonQuery()
                Db.Command(con, "UPDATE VISITREQUEST SET VREQCANCEL = 'Y' WHERE VREQSLNO = @p0", reqSlNo).ExecuteNonQuery()
                tran.Commit()
                Return True
            End Using
        End Function

        Public Function CheckEmergency(ByVal visitNo As String) As Boolean
            ' True if any row for the visit has EMERGENCY 'Y'; an unknown visit gives False.
            Return Db.Table("SELECT 1 FROM VISIT WHERE VISITSLNO = @p0 AND EMERGENCY = 'Y'", visitNo).Rows.Count > 0
        End Function

        ''' <summary>
        ''' An unknown patient gives the three columns with no row. A date of birth not stored as
        ''' "yyyy-MM-dd" makes ParseExact throw.
        ''' </summary>
        Public Function GetPatAge(ByVal ptNo As String) As DataTable
            Dim age As New DataTable
            age.Columns.Add("PTN_YEARAGE", GetType(Integer))
            age.Columns.Add("PTN_MONTHAGE", GetType(Integer))
            age.Columns.Add("PTN_DAYAGE", GetType(Integer))
            Dim dt As DataTable = Db.Table("SELECT PTN_DOB FROM PATIENT WHERE PT_NO = @p0", ptNo)
            If dt.Rows.Count > 0 Then
                Dim birth As Date = Date.ParseExact(dt.Rows(0)(0).ToString(), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                ' Counts whole months, dropping the current one if its day is not yet reached. For
                ' a birth on 1980-05-14 and today 2026-03-10: 46×12 + 3 − 5 = 550, minus 1 gives
                ' 549, so the age is 45 years and 9 months. The days run from 2026-02-14 to today,
                ' which is 24.
                Dim months As Integer = (Today.Year - birth.Year) * 12 + Today.Month - birth.Month
                If Today.Day < birth.Day Then months -= 1
                age.Rows.Add(months \ 12, months Mod 12, (Today - birth.AddMonths(months)).Days)
            End If
            Return age
        End Function

    End Class

End Namespace
