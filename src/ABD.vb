Namespace BD
    ''' <summary>
    ''' Opens connections to the cheque database with the connection string named "BD" in the
    ''' calling program's configuration file.
    ''' </summary>
    Public Class ABD
        Public Function Abrir() As SqlClient.SqlConnection
            Abrir = New SqlClient.SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            Abrir.Open()
        End Function
    End Class
End Namespace
