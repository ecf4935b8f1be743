Namespace Cylaza.Mediware.CAS.Domain

    Public Class DoctorBLL

        Public Function GetDoctorDepartment() As DataTable
            ' The LEFT JOIN keeps doctors who have no DEPARTMENT row; their DeptDesc is then NULL.
            Return Db.Table("SELECT D.DO_CODE AS DocCode, D.DOC_NAME AS DocName, D.DEPT_CODE AS DEPARTMENTCODE, P.DEPT_DESC AS DeptDesc FROM DOCTOR D LEFT JOIN DEPARTMENT P ON P.DEPT_CODE = D.DEPT_CODE ORDER BY D.DOC_NAME")
        End Function

        Public Function GetDoctorInfo(ByVal doCode As String) As DataTable
            ' An unknown code gives an empty table, not an error.
            Return Db.Table("SELECT DO_CODE, DOC_NAME AS Doc_Name FROM DOCTOR WHERE DO_CODE = @p0", doCode)
        End Function

    End Class

End Namespace
