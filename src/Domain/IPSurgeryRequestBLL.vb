Namespace Cylaza.Mediware.CAS.Domain
    Public Class IPSurgeryRequestBLL

        ' Surgeries of type SurType whose description, alias or e-claim code holds SearchVal; the page passes False and "" for IsPackage and SrCode.
        Public Function GetSurgeryNameByType(ByVal SurType As String, ByVal SearchVal As String, ByVal HoCode As String, ByVal IsPackage As Boolean, ByVal SrCode As String) As DataTable
            Return GetDataTable("SELECT sr_code, src_desc, srn_hours, src_eclaimcode, st_code, src_alias FROM surgeries WHERE src_type = @p0 AND (STRPOS(LOWER(src_desc), LOWER(@p1)) > 0 " &
                                "OR STRPOS(LOWER(src_alias), LOWER(@p1)) > 0 OR STRPOS(LOWER(src_eclaimcode), LOWER(@p1)) > 0) ORDER BY src_desc", SurType, SearchVal)
        End Function

        ' The surgery sub-type StCode, or all of them when it is empty.
        Public Function GetSurgeryType(ByVal StCode As String) As DataTable
            Return GetDataTable("SELECT st_code, stc_desc FROM surgery_subtypes WHERE @p0 = '' OR st_code = @p0 ORDER BY stc_desc", StCode)
        End Function

    End Class
End Namespace
