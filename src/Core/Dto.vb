Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Built by SettingsBLL.GetHospitalSettings from SETTINGS rows: the two Booleans stay False
    ''' unless their row holds exactly "Y", and ConsultReqToMRD starts at "N" when its row is
    ''' absent.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property CentralHospital As Boolean
        Public Property AutoReqConversion As Boolean
        Public Property ConsultReqToMRD As String
    End Class

    ''' <summary>
    ''' Built by SettingsBLL.GetDoctorSettings, where AutoRefVisit is "N" when the doctor code
    ''' matches no row.
    ''' </summary>
    Public Class DoctorSettingsDto
        Public Property AutoRefVisit As String
    End Class

    ''' <summary>
    ''' Built by VisitBLL.GetVisit; when no visit matches, it comes back with IsDonor False and
    ''' VisitSlNoUnique Nothing.
    ''' </summary>
    Public Class VisitDto
        Public Property IsDonor As Boolean
        Public Property VisitSlNoUnique As String
    End Class

    ''' <summary>
    ''' Read by ReferenceBLL.Save only when its moduleCode is "WE", and then written into OPCONSULT
    ''' in the same transaction as the requests.
    ''' </summary>
    Public Class OpConsultDto
        Public Property DoctorCode As String
        Public Property VisitSlNo As String
        Public Property PatientNo As String
        Public Property VisitDate As Date
        Public Property UserCode As String
        Public Property MultiHospitalCode As String
        Public Property DayAge As Integer
        Public Property MonthAge As Integer
        Public Property YearAge As Integer
    End Class

    ''' <summary>
    ''' One VISITREQUEST row for ReferenceBLL.Save: an empty or Nothing sRefEditSlno makes it an
    ''' insert, otherwise it updates the request with that number, and AutoVisitConversion "Y" also
    ''' opens a VISIT row.
    ''' </summary>
    Public Class ReferenceDto
        Public Property ReqByDoctorCode As String
        Public Property ReqToDoctorCode As String
        Public Property VisitRequestIpNo As String
        Public Property ModuleCode As String
        Public Property RsCode As String
        Public Property RemarksBy As String
        Public Property VisiReqToDate As Date
        Public Property VisiReqByDate As Date
        Public Property VisitslNo As String
        Public Property UserCode As String
        Public Property PtNo As String
        ''' <summary>
        ''' Save stores Nothing here as "N".
        ''' </summary>
        Public Property VisitPresReqApprove As String
        Public Property VisitType As String
        Public Property RequestType As String
        Public Property sRefEditSlno As String
        Public Property MultiHospitalCode As String
        Public Property IsDonor As Boolean
        Public Property VscSlnoUniq As String
        Public Property EmergencyPatient As Boolean
        Public Property RequestToHospital As String
        ''' <summary>
        ''' Save stores Nothing here as "N" on insert; the update path leaves this column unchanged.
        ''' </summary>
        Public Property VisitRequestCancel As String
        Public Property AutoVisitConversion As String
    End Class

End Namespace
