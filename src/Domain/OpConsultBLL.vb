Namespace Cylaza.Mediware.CAS.Domain

    Public Class OpConsultBLL

        Public Function IsEditable(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String) As Boolean
            ' True whenever no closed row matches all three keys, so a visit that does not exist
            ' at all also counts as editable.
            Return Db.Table("SELECT 1 FROM VISIT WHERE VISITSLNO = @p0 AND PT_NO = @p1 AND DO_CODE = @p2 AND CLOSED = 'Y'", visitNo, ptNo, doCode).Rows.Count = 0
        End Function

        Public Function GetReconsultstatus(ByVal visitNo As String, ByVal doCode As String) As DataTable
            ' Returns an empty table when the visit and doctor pair does not match.
            Return Db.Table("SELECT VSC_STATUS, RECONSULT FROM VISIT WHERE VISITSLNO = @p0 AND DO_CODE = @p1", visitNo, doCode)
        End Function

        Public Function ChangeReconsultStatus(ByVal visitNo As String, ByVal doCode As String) As Boolean
            ' False when no row matches the visit and doctor pair; no exception is raised for that
            ' case.
            Return Db.Execute("UPDATE VISIT SET RECONSULT = 'N' WHERE VISITSLNO = @p0 AND DO_CODE = @p1", visitNo, doCode) > 0
        End Function

        Public Function UpdateRsltReadyStatus(ByVal visitNo As String, ByVal doCode As String) As Boolean
            ' Follows the same rule as ChangeReconsultStatus: the result is True only if at least
            ' one row changed.
            Return Db.Execute("UPDATE VISIT SET RSLTREADY = 'N' WHERE VISITSLNO = @p0 AND DO_CODE = @p1", visitNo, doCode) > 0
        End Function

    End Class

End Namespace
