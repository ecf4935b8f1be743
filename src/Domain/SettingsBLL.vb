Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Names not listed below are ignored, and if a name appears twice, the later row wins.
            Dim settings As New HospitalSettingsDto With {.ConsultReqToMRD = "N"}
            For Each row As DataRow In Db.Table("SELECT NAME, VALUE FROM SETTINGS").Rows
                Select Case row("NAME").ToString()
                    ' Only an exact "Y" counts as true; "y" or "Yes" give False.
                    Case "CENTRALHOSPITAL" : settings.CentralHospital = row("VALUE").ToString() = "Y"
                    Case "AUTOREQCONVERSION" : settings.AutoReqConversion = row("VALUE").ToString() = "Y"
                    Case "CONSULTREQTOMRD" : settings.ConsultReqToMRD = row("VALUE").ToString()
                End Select
            Next
            Return settings
        End Function

        Public Function GetDoctorSettings(ByVal doCode As String) As DoctorSettingsDto
            Dim dt As DataTable = Db.Table("SELECT AUTOREFVISIT FROM DOCTOR WHERE DO_CODE = @p0", doCode)
            ' A NULL AUTOREFVISIT gives "" here rather than "N", because DBNull.ToString returns
            ' an empty string.
            Return New DoctorSettingsDto With {.AutoRefVisit = If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "N")}
        End Function

    End Class

End Namespace
