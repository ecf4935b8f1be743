Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class VisitBLL

        Public Function GetVisit(ByVal visitNo As String, ByVal ptNo As String, ByVal doCode As String, ByVal x As String) As VisitDto
            Dim visit As New VisitDto
            ' All three keys must match; with several matches, the first row returned is used.
            Dim dt As DataTable = Db.Table("SELECT ISDONOR, VSC_SLNO_UNIQ FROM VISIT WHERE VISITSLNO = @p0 AND PT_NO = @p1 AND DO_CODE = @p2", visitNo, ptNo, doCode)
            If dt.Rows.Count > 0 Then
                ' Only "Y" marks a donor; any other value, including NULL, gives False.
                visit.IsDonor = dt.Rows(0)("ISDONOR").ToString() = "Y"
                visit.VisitSlNoUnique = dt.Rows(0)("VSC_SLNO_UNIQ").ToString()
            End If
            Return visit
        End Function

    End Class

End Namespace
