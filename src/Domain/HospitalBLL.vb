Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalBLL

        Public Function GetMultiHospital(ByVal userCode As String, ByVal x As String) As DataTable
            ' Lists only hospitals linked to the user through USERHOSPITAL, so a user with no
            ' links gets an empty table.
            Return Db.Table("SELECT H.MH_CODE, H.MHC_DESC FROM HOSPITAL H JOIN USERHOSPITAL U ON U.MH_CODE = H.MH_CODE WHERE U.USERCODE = @p0 ORDER BY H.MHC_DESC", userCode)
        End Function

    End Class

End Namespace
