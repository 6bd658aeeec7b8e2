' Stores and reads cheques received as payment: each cheque is a CHEQUERECIBIDO row tied to a
' COBRANZAS payment row by payment code, currency and payment form. Modificar and Eliminar change
' or remove both rows together inside one transaction. DsRecorrerCodigo lists a company's cheques
' by number and bank, and DsRecorrerDescripcion loads one of them in detail. Every method opens
' its own connection from ser.Abrir and closes it in a Finally block. The connection, SQL text,
' adapter and dataset live in shared instance fields, so calls on one instance must not overlap.
Imports System.Data.SqlClient

Public Class IngresoCheque

    ''' <summary>
    ''' Each method overwrites sql, cnn, da and ds. A query method assigns a new DataSet to ds, so a
    ''' DataSet already returned to a caller is not touched by the next call.
    ''' </summary>
    Private sql As String
    Private ser As New BD.ABD
    Private max As New Funcion.Funcion
    Private cmd As SqlCommand
    Private ds As DataSet

    Private sentFuncion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria

    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private cnn As SqlConnection

    ''' <summary>
    ''' Asks WMI for adapter configurations with IPEnabled true and returns the MacAddress of the
    ''' first adapter that has one. Adapters whose MacAddress is null are skipped, and an empty
    ''' string comes back when no adapter has one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim mc As System.Management.ManagementClass
        Dim strMacAddress As String
        Dim colMO As System.Management.ManagementObjectCollection
        Dim enumerador As System.Management.ManagementObjectCollection.ManagementObjectEnumerator

        '//obtain adapter configuration from WMI object
        mc = New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
        colMO = mc.GetInstances
        enumerador = colMO.GetEnumerator()

        '//find an instance where IP address is enabled and MAC address is not null
        Dim query As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Dim searcher As New System.Management.ManagementObjectSearcher(query)
        Dim queryCollection As System.Management.ManagementObjectCollection = searcher.Get()
        Dim m As System.Management.ManagementObject
        For Each m In queryCollection
            strMacAddress = m("MacAddress")
            If strMacAddress IsNot Nothing Then
                Return strMacAddress
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Rewrites one cheque and its payment in a single ReadCommitted transaction. It returns True
    ''' only when both UPDATE statements ran and the commit succeeded. The payment row is found by
    ''' codCobranza, codMoneda and codForCobro, and the cheque row by numCheque, codBanco and
    ''' codEmpresa, so those values are never changed. An UPDATE matching no row raises no error, so
    ''' True does not prove that a row changed.
    ''' </summary>
    Public Function Modificar(ByVal codCobranza As Long, ByVal codBanco As Long, ByVal numCheque As String, ByVal codSucursal As Long, ByVal codCliente As Long, _
                              ByVal codCobrador As Long, ByVal fechaIngreso As String, ByVal fechaProceso As String, ByVal fechaVencimiento As String, ByVal codEstado As Long, _
                              ByVal codForCobro As Long, ByVal librador As String, ByVal importe As Decimal, ByVal codMoneda As Long, ByVal cotizacion1 As Decimal, ByVal cotizacion2 As Decimal, _
                              ByVal codUsuario As Integer, ByVal codEmpresa As String) As Boolean
        cnn = ser.Abrir
        cmd = New SqlCommand

        Dim transacion As SqlTransaction
        transacion = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarCheque")

        cmd.Connection = cnn
        cmd.Transaction = transacion
        Try
            ' The two cotizacion values go into both the plain and the MR columns, so after an
            ' edit the two pairs are equal. FECGRA takes the database server's clock.
            sql = "UPDATE COBRANZAS SET CODSUCURSAL = @codSucursal, " & _
                  "CODCOBRADOR = @codCobrador, " & _
                  " CODCLIENTE = @codCliente, " & _
                  "IMPORTECOBRO = @importe, " & _
                  "FECHACOBRO = @fechaIngreso, " & _
                  "FECHAPROCESO = @fechaProceso, " & _
                  "COTIZACION1 = @cotizacion1, " & _
                  "COTIZACION2 = @cotizacion2, " & _
                  "COTIZACION1MR = @cotizacion1, " & _
                  "COTIZACION2MR = @cotizacion2, " & _
                  "FECGRA = GETDATE(), " & _
                  "CODUSUARIO = @codUsuario " & _
                  "WHERE CODCOBRANZA = @codCobranza " & _
                  "AND MON_CODMONEDA = @codMoneda " & _
                  "AND CODFORCOBRO = @codForCobro"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codSucursal", codSucursal)
            cmd.Parameters.AddWithValue("@codCobrador", codCobrador)
            cmd.Parameters.AddWithValue("@codCliente", codCliente)
            cmd.Parameters.AddWithValue("@importe", importe)
            ' A Nothing string becomes an empty string because a parameter added with a Nothing
            ' value counts as not supplied and the command would fail. Every If(x, "") below does
            ' the same.
            cmd.Parameters.AddWithValue("@fechaIngreso", If(fechaIngreso, ""))
            cmd.Parameters.AddWithValue("@fechaProceso", If(fechaProceso, ""))
            cmd.Parameters.AddWithValue("@cotizacion1", cotizacion1)
            cmd.Parameters.AddWithValue("@cotizacion2", cotizacion2)
            cmd.Parameters.AddWithValue("@codUsuario", codUsuario)
            cmd.Parameters.AddWithValue("@codCobranza", codCobranza)
            cmd.Parameters.AddWithValue("@codMoneda", codMoneda)
            cmd.Parameters.AddWithValue("@codForCobro", codForCobro)
            cmd.ExecuteNonQuery()

            sql = "UPDATE CHEQUERECIBIDO SET CODSUCURSAL = @codSucursal, " & _
                  "CODESTADO = @codEstado , " & _
                  "FECHAVCTO = @fechaVencimiento, " & _
                  "IMPORTE = @importe, " & _
                  "COTIZACION1 = @cotizacion1, " & _
                  "COTIZACION2 = @cotizacion2, " & _
                  "FECGRA = GETDATE(), " & _
                  "LIBRADOR = @librador, " & _
                  "CODUSUARIO = @codUsuario " & _
                  "WHERE NUMCHEQUE = @numCheque " & _
                  "AND CODBANCO = @codBanco " & _
                  "AND CODEMPRESA = @codEmpresa "
            cmd.CommandText = sql
            ' The command object is reused, so it must be cleared here. Otherwise names repeated
            ' from the first statement, such as @codSucursal and @importe, would be added a second
            ' time and the command would fail.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codSucursal", codSucursal)
            cmd.Parameters.AddWithValue("@codEstado", codEstado)
            cmd.Parameters.AddWithValue("@fechaVencimiento", If(fechaVencimiento, ""))
            cmd.Parameters.AddWithValue("@importe", importe)
            cmd.Parameters.AddWithValue("@cotizacion1", cotizacion1)
            cmd.Parameters.AddWithValue("@cotizacion2", cotizacion2)
            cmd.Parameters.AddWithValue("@librador", If(librador, ""))
            cmd.Parameters.AddWithValue("@codUsuario", codUsuario)
            cmd.Parameters.AddWithValue("@numCheque", If(numCheque, ""))
            cmd.Parameters.AddWithValue("@codBanco", codBanco)
            cmd.Parameters.AddWithValue("@codEmpresa", If(codEmpresa, ""))
            cmd.ExecuteNonQuery()
            transacion.Commit()
        Catch ex As Exception
            Try
                ' Rolling back by the name given to BeginTransaction undoes both updates. A
                ' failure of the rollback itself is shown first, then the original error, and
                ' False is returned either way.
                transacion.Rollback("ModificarCheque")
            Catch ex2 As Exception
                MsgBox(ex2.ToString)
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ' Runs on success and failure alike, including before the Return False in the Catch,
            ' so the connection never stays open.
            cnn.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes one cheque and its payment row in one transaction and returns True only after the
    ''' commit. Unlike Modificar, it shows no message when something fails.
    ''' </summary>
    Public Function Eliminar(ByVal codBanco As Long, ByVal numCheque As String, ByVal codCobranza As Long, ByVal mon_CodMoneda As Long, ByVal codForCobro As Long) As Boolean
        cnn = ser.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim transaccion As SqlTransaction
        transaccion = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ChequeEliminar")

        cmd.Connection = cnn
        cmd.Transaction = transaccion
        Try
            ' This matches on bank, cheque number and payment code, so another company's cheque with
            ' the same bank and number stays.
            sql = "DELETE FROM CHEQUERECIBIDO WHERE CODBANCO = @codBanco AND NUMCHEQUE = @numCheque AND CODCOBRANZA = @codCobranza"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codBanco", codBanco)
            cmd.Parameters.AddWithValue("@numCheque", If(numCheque, ""))
            cmd.Parameters.AddWithValue("@codCobranza", codCobranza)
            cmd.ExecuteNonQuery()

            ' The payment row goes second, after the cheque rows that point to it through
            ' CODCOBRANZA. If either DELETE throws, the rollback keeps both rows.
            sql = "DELETE FROM COBRANZAS WHERE CODCOBRANZA = @codCobranza AND MON_CODMONEDA = @mon_CodMoneda AND CODFORCOBRO = @codForCobro"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@codCobranza", codCobranza)
            cmd.Parameters.AddWithValue("@mon_CodMoneda", mon_CodMoneda)
            cmd.Parameters.AddWithValue("@codForCobro", codForCobro)
            cmd.ExecuteNonQuery()

            transaccion.Commit()
        Catch ex As Exception
            ' Only a SqlException from Rollback is caught, and both of its paths end in False. Any
            ' other exception from Rollback leaves Eliminar, after the Finally has closed the
            ' connection.
            Try
                transaccion.Rollback("ChequeEliminar")
            Catch ex2 As SqlException
                If transaccion.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns NUMCHEQUE and CODBANCO for each cheque of the company. Each pair, together with the
    ''' same company code, is the key that DsRecorrerDescripcion takes. codempresa is a Long, so it
    ''' is written into the text as digits. A company with no cheques gives a table with no rows.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codempresa As Long) As DataSet
        cnn = ser.Abrir
        sql = "SELECT NUMCHEQUE, CODBANCO " & _
              "FROM CHEQUERECIBIDO " & _
              "WHERE CODEMPRESA = " & codempresa
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            ' Fill leaves an already open connection open, so the Finally closes it whether or not
            ' the query succeeds.
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Loads one cheque as a single row joined across nine tables. The joins are plain WHERE
    ''' conditions, which act as inner joins. If the cheque lacks a matching bank, client, branch,
    ''' currency, state, payment form or collector, the table comes back empty instead of partly
    ''' filled.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal numcheque As String, ByVal codbanco As Long, ByVal codempresa As Long) As DataSet
        cnn = ser.Abrir
        ' Text columns have their trailing spaces removed, and CLIENTE is APELLIDO, a comma and a
        ' space, then NOMBRE. CONVERT style 103 turns the three dates into dd/mm/yyyy text, so
        ' callers get strings, not dates. The payment is matched on code, currency and payment
        ' form, the same three keys that Modificar and Eliminar use.
        sql = "SELECT" & _
                " CR.CODCOBRANZA AS CODCOBRANZA," & _
                " B.CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO) AS DESBANCO," & _
                " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, CL.CODCLIENTE AS CODCLIENTE, (RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE)) AS CLIENTE," & _
                " S.CODSUCURSAL AS CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," & _
                " RTRIM(CR.NUMCHEQUE) AS NUMCHEQUE, CR.IMPORTE AS IMPORTE," & _
                " M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA," & _
                " CR.COTIZACION1 AS COTIZACION1, CR.COTIZACION2 AS COTIZACION2," & _
                " CR.CODFORCOBRO AS CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(DESFORCOBRO) AS DESFORCOBRO," & _
                " CO.CODCOBRADOR AS CODCOBRADOR, RTRIM(CO.NUMCOBRADOR) AS NUMCOBRADOR, RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR," & _
                " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHAINGRESO, CONVERT(VARCHAR(10), C.FECHAPROCESO, 103) AS FECHAPROCESO," & _
                " CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS FECHAVENCIMIENTO," & _
                " CR.CODESTADO AS CODESTADO, RTRIM(E.NUMESTADO) AS NUMESTADO, RTRIM(E.DESESTADO) AS DESESTADO," & _
                " RTRIM(CR.LIBRADOR) AS LIBRADOR " & _
              "FROM COBRANZAS C, BANCO B, CLIENTES CL, CHEQUERECIBIDO CR, MONEDA M," & _
                " ESTADOCHEQUE E, TIPOFORMACOBRO TF, COBRADOR CO, SUCURSAL S " & _
              "WHERE(CR.CODBANCO = B.CODBANCO) AND CR.CODCOBRANZA = C.CODCOBRANZA AND CR.CODMONEDA = C.MON_CODMONEDA AND CR.CODFORCOBRO = C.CODFORCOBRO AND CR.CODMONEDA = M.CODMONEDA AND CR.CODESTADO = E.CODESTADO" & _
                " AND C.CODCLIENTE = CL.CODCLIENTE AND CR.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOBRADOR = CO.CODCOBRADOR AND CR.CODFORCOBRO = TF.CODFORCOBRO" & _
                " AND CR.CODEMPRESA = @codempresa AND CR.CODBANCO = @codbanco AND CR.NUMCHEQUE = @numcheque "
        da = New SqlDataAdapter(sql, cnn)
        ' The three parameter names must match the @codempresa, @codbanco and @numcheque markers
        ' at the end of the query text.
        da.SelectCommand.Parameters.AddWithValue("@codempresa", codempresa)
        da.SelectCommand.Parameters.AddWithValue("@codbanco", codbanco)
        da.SelectCommand.Parameters.AddWithValue("@numcheque", If(numcheque, ""))
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function

End Class
