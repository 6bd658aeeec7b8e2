' One class, so that xunit runs these one at a time on the sample rows: each changes rows the others don't read.
Public Class IngresoChequeTests
    ''' <summary>
    ''' xunit builds a new instance for each test, so each test gets its own IngresoCheque.
    ''' </summary>
    ReadOnly cheques As New sentIngresoCheques.IngresoCheque

    Function Numeros(empresa As Long) As String()
        ' Keys are number/bank text such as "1001/1", so the same cheque number under another bank
        ' stays distinct.
        Return cheques.DsRecorrerCodigo(empresa).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) $"{r("NUMCHEQUE")}/{r("CODBANCO")}").ToArray()
    End Function

    Function Descripcion(numero As String, banco As Long, empresa As Long) As DataRow
        ' Takes the first row only; a cheque that is not found has no row, and Rows(0) then throws
        ' instead of failing an assertion.
        Return cheques.DsRecorrerDescripcion(numero, banco, empresa).Tables(0).Rows(0)
    End Function

    <Fact> Sub DsRecorrerCodigoListsOnlyThatCompanysCheques()
        ' Sorted before comparing, so the order of the query's rows doesn't matter.
        Assert.Equal({"1001/1", "2001/1"}, Numeros(2).OrderBy(Function(n) n))
    End Sub

    <Fact> Sub DsRecorrerDescripcionJoinsTheChequeTrimmedWithDayMonthYearDates()
        Dim d = Descripcion("2001", 1, 2)
        Assert.Equal(New Object() {"Banco Nacion", "Perez, Juan", "Casa Central", 250D, "Dolares", 1050.25D, "Cheque", "Diaz", "20/05/2026", "21/05/2026", "20/06/2026", "En cartera", "Perez SA"},
                     {d("DESBANCO"), d("CLIENTE"), d("DESSUCURSAL"), d("IMPORTE"), d("DESMONEDA"), d("COTIZACION1"), d("DESFORCOBRO"), d("DESCOBRADOR"), d("FECHAINGRESO"), d("FECHAPROCESO"), d("FECHAVENCIMIENTO"), d("DESESTADO"), d("LIBRADOR")})
    End Sub

    <Fact> Sub ModificarUpdatesTheChequeAndItsPaymentEntry()
        Assert.True(cheques.Modificar(2, 2, "1002", 1, 1, 2, "05/06/2026", "06/06/2026", "30/06/2026", 2, 1, "Nuevo", 450.75D, 1, 1D, 1D, 7, "1"))
        Dim d = Descripcion("1002", 2, 1)
        Assert.Equal(New Object() {"Perez, Juan", "Diaz", "05/06/2026", "06/06/2026", 450.75D, "30/06/2026", "Depositado", "Nuevo"},
                     {d("CLIENTE"), d("DESCOBRADOR"), d("FECHAINGRESO"), d("FECHAPROCESO"), d("IMPORTE"), d("FECHAVENCIMIENTO"), d("DESESTADO"), d("LIBRADOR")})
    End Sub

    <Fact> Sub ModificarStoresNothingAsAnEmptyString()
        ' Same call shape as the test above, but with Nothing where that test passed "Nuevo" for
        ' LIBRADOR; the stored value must read back as an empty string rather than DBNull.
        Assert.True(cheques.Modificar(2, 1, "1003", 1, 2, 1, "10/04/2026", "10/04/2026", "15/05/2026", 2, 1, Nothing, 500D, 1, 1D, 1D, 7, "1"))
        Assert.Equal("", Descripcion("1003", 1, 1)("LIBRADOR"))
    End Sub

    <Fact> Sub EliminarDeletesTheChequeAndItsPaymentEntry()
        Assert.True(cheques.Eliminar(1, "1001", 1, 1, 1))
        Assert.DoesNotContain("1001/1", Numeros(1))
        Assert.Contains("1001/1", Numeros(2))
        ' Counts COBRANZAS directly over ABD's connection, so removal of the payment entry is
        ' checked apart from the cheque listing.
        Using cnn = New sentIngresoCheques.BD.ABD().Abrir(), cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM COBRANZAS WHERE CODCOBRANZA = 1", cnn)
            Assert.Equal(0L, cmd.ExecuteScalar())
        End Using
    End Sub

    <Fact> Sub EliminarRollsBackTheChequeWhenItsPaymentEntryIsStillUsed()
        ' False, together with the cheque still being listed, shows that the cheque's delete was
        ' undone rather than left half done.
        Assert.False(cheques.Eliminar(1, "1003", 2, 1, 1))
        Assert.Contains("1003/1", Numeros(1))
    End Sub
End Class
