Namespace Cylaza.Mediware.CAS.Domain

    Public Class IPConsultBLL

        Public Function Get_IPAdmissDetails(ByVal ipNo As String) As DataTable
            ' Returns an empty table when the IP number does not match; values come back as
            ' stored.
            Return Db.Table("SELECT IPNO, PT_NO, DO_CODE, ADMITDATE, ISDONOR FROM IPADMISSION WHERE IPNO = @p0", ipNo)
        End Function

    End Class

End Namespace
