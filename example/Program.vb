' Lists the cheques of the company given on the command line, each with its description.
Module Program
    Sub Main(args As String())
        Dim empresa = CLng(args(0)), cheques As New sentIngresoCheques.IngresoCheque
        For Each c As DataRow In cheques.DsRecorrerCodigo(empresa).Tables(0).Rows
            For Each d As DataRow In cheques.DsRecorrerDescripcion(c("NUMCHEQUE"), c("CODBANCO"), empresa).Tables(0).Rows
                Console.WriteLine("Cheque {0}, {1}, {2}: {3} {4}; ingreso {5}, vence {6}; {7}; librador {8}", d("NUMCHEQUE"), d("DESBANCO"),
                                  d("CLIENTE"), d("IMPORTE"), d("DESMONEDA"), d("FECHAINGRESO"), d("FECHAVENCIMIENTO"), d("DESESTADO"), d("LIBRADOR"))
            Next
        Next
    End Sub
End Module
