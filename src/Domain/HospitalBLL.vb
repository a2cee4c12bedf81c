Namespace Cylaza.Mediware.CAS.Domain
    Public Class HospitalBLL

        Public Function GetTaxes(ByVal SearchVal As String) As DataTable
            ' This is a case-insensitive substring search on the description. An empty SearchVal
            ' lists every tax, because STRPOS finds an empty string at position 1.
            Return GetDataTable("SELECT tx_code, txc_desc, txn_purper, txn_mrpper, txc_freeqtytax, txn_salper FROM taxes WHERE STRPOS(LOWER(txc_desc), LOWER(@p0)) > 0 ORDER BY txc_desc", SearchVal)
        End Function

    End Class
End Namespace
