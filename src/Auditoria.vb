Namespace Global.VelneLin

    ''' <summary>
    ''' Audit trail: one AUDITORIA row for each recorded movement.
    ''' </summary>
    Public Class Auditoria

        ''' <summary>
        ''' Writes the row through the caller's command, so it belongs to the caller's transaction.
        ''' The command's parameters are cleared before and after.
        ''' </summary>
        Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal comprobante As String, ByVal numero As String, _
                                      ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                                      ByVal fechaComprobante As String, ByVal fechaMovimiento As String, ByVal observacion As String, _
                                      ByVal importe As String, ByVal cantidadItems As Long, ByVal alta As Integer, ByVal baja As Integer, _
                                      ByVal modificacion As Integer, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal cmd As SqlCommand)
            ' The column list and the VALUES list pair by position. FECGRA comes from the server's
            ' GETDATE(), not from the client clock.
            cmd.CommandText = "INSERT INTO AUDITORIA(MODULO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, " & _
                              "FECHACOMPROBANTE, FECHAMOVIMIENTO, OBSERVACION, IMPORTE, CANTIDADITEMS, ALTA, BAJA, MODIFICACION, " & _
                              "CODUSUARIO, CODEMPRESA, FECGRA) VALUES (@MODULO, @SUCURSAL, @COMPROBANTE, @NUMERO, @MONEDA, " & _
                              "@COTIZACION1, @COTIZACION2, @FECHACOMPROBANTE, @FECHAMOVIMIENTO, @OBSERVACION, @IMPORTE, " & _
                              "@CANTIDADITEMS, @ALTA, @BAJA, @MODIFICACION, @CODUSUARIO, @CODEMPRESA, GETDATE())"
            ' Clearing first drops whatever the caller had bound. In insertar that is
            ' @COTIZACION1, @TOTALCOMPRA and the other purchase parameters, so only this
            ' statement's names remain.
            cmd.Parameters.Clear()
            ' AddWithValue infers the SQL type from the .NET type. The String arguments go as
            ' nvarchar and the server converts each one to its column's type, so importe must be
            ' text the server can convert.
            cmd.Parameters.AddWithValue("@MODULO", modulo)
            cmd.Parameters.AddWithValue("@SUCURSAL", sucursal)
            cmd.Parameters.AddWithValue("@COMPROBANTE", comprobante)
            cmd.Parameters.AddWithValue("@NUMERO", numero)
            cmd.Parameters.AddWithValue("@MONEDA", moneda)
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@FECHACOMPROBANTE", fechaComprobante)
            cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
            cmd.Parameters.AddWithValue("@OBSERVACION", observacion)
            cmd.Parameters.AddWithValue("@IMPORTE", importe)
            ' cantidadItems and the user and company codes are Long (bigint), and the three flags
            ' are Integer (int). insertar passes alta 1, baja 0 and modificacion 0.
            cmd.Parameters.AddWithValue("@CANTIDADITEMS", cantidadItems)
            cmd.Parameters.AddWithValue("@ALTA", alta)
            cmd.Parameters.AddWithValue("@BAJA", baja)
            cmd.Parameters.AddWithValue("@MODIFICACION", modificacion)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codigo_usuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa)
            ' This runs with the command's own connection and transaction. No exception is caught
            ' here, so in insertar a failure reaches its Catch and rolls the whole purchase back.
            cmd.ExecuteNonQuery()
            ' Clearing afterwards leaves the shared command empty for its next user.
            cmd.Parameters.Clear()
        End Sub
    End Class

End Namespace
