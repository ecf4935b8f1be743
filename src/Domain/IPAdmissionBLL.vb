Namespace Cylaza.Mediware.CAS.Domain

    Public Class IPAdmissionBLL

        Public Function GetReasonForAdmissionType(ByVal type As String) As DataTable
            ' An empty type matches every reason; a Nothing type binds NULL, so both tests fail
            ' and no rows come back.
            Return Db.Table("SELECT RS_CODE, RSC_DESC FROM ADMITREASON WHERE @p0 = '' OR RS_TYPE = @p0 ORDER BY RSC_DESC", type)
        End Function

    End Class

End Namespace
