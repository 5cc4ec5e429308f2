Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Declares three empty business classes and HospitalBLL, which reads the hospital's name, four
    ''' address lines, phone and email into a DataTable from the Hospital table through the
    ''' connection string named Hospital.
    ''' </summary>
    Public Class CrmBLL
    End Class

    Public Class OpConsultBLL
    End Class

    Public Class PatientBLL
    End Class

    Public Class HospitalBLL
        ' The hospital's row from the Hospital table; NULL columns stay DBNull.
        Public Function RetrieveAsDt() As DataTable
            Dim dt As New DataTable
            ' The adapter opens and closes its own connection inside Fill, so no explicit Open is
            ' needed.
            Using da As New MySqlConnector.MySqlDataAdapter("SELECT HospitalName, HospitalAddress1, HospitalAddress2, HospitalAddress3, HospitalAddress4, HospitalPhone, HospitalEmail FROM Hospital", System.Configuration.ConfigurationManager.ConnectionStrings("Hospital").ConnectionString)
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace
