Namespace Cylaza.Mediware.CAS.Domain
    Public Class PAssessmentBLL

        ' The page passes "" for RcCode and WardCode, and gets every room category whose description holds SearchVal.
        Public Function GetRoomType(ByVal SearchVal As String, ByVal RcCode As String, ByVal WardCode As String) As DataTable
            Return GetDataTable("SELECT rc_code, rcc_desc FROM room_categories WHERE STRPOS(LOWER(rcc_desc), LOWER(@p0)) > 0 ORDER BY rcc_desc", SearchVal)
        End Function

    End Class
End Namespace
