Namespace Cylaza.Mediware.CAS.Domain
    Public Class DialysisBLL

        ''' <summary>
        ''' Returns only rows whose code and type both equal the arguments exactly; a Nothing
        ''' argument becomes NULL and matches none.
        ''' </summary>
        Public Function GetOutlets(ByVal OuCode As String, ByVal OutletType As String) As DataTable
            Return GetDataTable("SELECT ou_code, ouc_desc FROM outlets WHERE ou_code = @p0 AND ouc_type = @p1", OuCode, OutletType)
        End Function

    End Class
End Namespace
