' Rewrites the payment side of an existing purchase inside one SQL transaction: it updates a few
' header fields, tears down every payment record tied to the purchase, then rebuilds them from the
' caller's DataTables. The teardown runs first. Cheque debits are reduced or deleted against the
' payment order, and credit notes, card payments, retentions, cash outflows and payment lines are
' removed. The rebuild treats detFormaPago as the master list, and detCheque, detFPTarjeta,
' detNotaCredito and detRetencion point back to its rows through their line number. All statements
' share the class-level cmd, sqlc, myTrans and sql, so each step clears the parameters before
' reuse. The result is True only after Commit; any exception rolls everything back and returns
' False.
Imports System.Data.SqlClient
Imports System.Management 'libreria para hacer el manejo de instrucciones wmi

Partial Public Class Compras
#Region " Forma de Pago "

    ''' <summary>
    ''' Amounts and exchange rates in the payment tables arrive as strings with dot thousands
    ''' separators and comma decimals, and are converted before use. The header amounts (totals,
    ''' cotizacion1/2, porcentajeRet, importeRetencion) are passed to SQL as received. Of the many
    ''' parameters, this method reads only those that appear in the statements below. From detalles
    ''' it uses only the row count, which goes into the audit record.
    ''' </summary>
    Public Function ModificarFormaPagoANTERIOR(ByVal codCompras As Long, ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, _
                                                    ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal codigo_proveedor As Long, _
                                                    ByVal codigo_comprobante As Long, _
                                                    ByVal numero_compra As String, _
                                                    ByVal fecha_compra As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, _
                                                    ByVal total_compra As String, ByVal total_descuento As String, ByVal baseImponible As String, _
                                                    ByVal numresponsable As String, ByVal detalles As DataTable, ByVal detpaganza As DataTable, _
                                                    ByVal codigo_ip As String, ByVal codigo_tipogastodet As Long, ByVal codigo_centrocosto As Long, ByVal modalidadPago As Integer, _
                                                    ByVal detOrdenCompra As DataTable, ByVal detGastoCompra As DataTable, ByVal detPorcentajePrecio As DataTable, _
                                                    ByVal detFormaPago As DataTable, ByVal detCheque As DataTable, ByVal detFPTarjeta As DataTable, _
                                                    ByVal detNotaCredito As DataTable, ByVal detRetencion As DataTable, ByVal desResponsable As String, ByVal desUsuario As String, _
                                                    ByVal porcentajeRet As String, ByVal importeRetencion As String, ByVal canDecimales As Integer, _
                                                    ByVal numeroTimbrado As String, ByVal FechaProceso As String, ByVal desProveedor As String, ByVal CodSucursalLogin As Long, _
                                                    ByVal IPmaquina As String, ByVal pda As String, ByVal modifica_sucursal As Boolean, _
                                                    ByVal detTarjeta As DataTable, ByVal detDsn As DataTable, ByVal detSimcard As DataTable, Optional ByVal nroordenpago As String = "") As Boolean
        Dim I, J As Integer
        ' Counts the debit codes read from COMPRASCHEQUESEMITIDOS and also serves as the next free
        ' index in ArrayDebitos. It starts at 0 because Long defaults to zero.
        Dim CantArray As Long
        Dim codigoNotaCredito As Long

        'PARA DEBITOS
        Dim codigoDebito As Long
        Dim codigoDebitoFinal As Long
        ' Holds the debit codes captured before their link rows are deleted, at indices 0 to 9999.
        Dim ArrayDebitos(9999) As Long

        ' Both tables keep keys read from link rows that are about to be deleted. Without them,
        ' the dependent CAJAEGRESOS, PAGORETENFACTURA and PAGORETENCION rows could no longer be
        ' found.
        Dim dtEgresos As New DataTable("EGRESOS")
        Dim dtRetenciones As New DataTable("RETENCIONES")

        dtEgresos.Clear()
        Dim codFormaEfectivo As Long
        Dim codRetencion As Long
        Dim FilaPago As DataRow
        Dim cotizacionPago1, cotizacionPago2, importe As String
        Dim LineaPago As Integer
        Dim codigoImprimeCheque As Byte
        Dim EstadoVencimiento As Byte
        Dim numeroEgreso As String
        Dim conceptoDesembolso As String

        ' An empty process date falls back to the purchase date. It is then written to COMPRAS,
        ' CAJAEGRESOS and DEBITOS.
        If FechaProceso = "" Then
            FechaProceso = fecha_compra
        End If

        ser.Abrir(sqlc)
        ' Every command below runs on cmd under this transaction, so a failure anywhere undoes the
        ' earlier deletes as well as the inserts. Rollback uses the same name.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarCompras")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            ' Only the process date, stamp number, NUMEROTOL (from pda), purchase number, voucher
            ' type and retention amount are changed. Totals, supplier and currency of the purchase
            ' stay as stored.
            sql = ""

            'EMPIEZO MODIFICANDO LA COMPRA
            sql = "UPDATE COMPRAS SET " & _
                  "FECHAPROCESO = @FECHAPROCESO, " & _
                  " NROTIMBRADO = @NROTIMBRADO, " & _
                  " NUMEROTOL = @NUMEROTOL, " & _
                  " NUMCOMPRA = @NUMCOMPRA, " & _
                  "CODCOMPROBANTE = " & codigo_comprobante & ", " & _
                  " IMPORTERETENCION = @IMPORTERETENCION  " & _
                  " WHERE CODCOMPRA = " & codCompras & " "

            ' cmd is reused for every statement, so leftover parameters are cleared. Adding a
            ' parameter name that is already present would make the next batch declare the same
            ' variable twice and fail.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECHAPROCESO", "" & FechaProceso)
            cmd.Parameters.AddWithValue("@NROTIMBRADO", "" & numeroTimbrado)
            cmd.Parameters.AddWithValue("@NUMEROTOL", "" & pda)
            cmd.Parameters.AddWithValue("@NUMCOMPRA", "" & numero_compra)
            cmd.Parameters.AddWithValue("@IMPORTERETENCION", importeRetencion)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            'OBTENGO LOS DEBITOS

            sql = ""
            ' The debit codes must be read before the DELETE that follows, because
            ' COMPRASCHEQUESEMITIDOS is the only place here that ties them to this purchase.
            sql = "SELECT CODDEBITO AS CODDEBITO FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & codCompras
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            While dr.Read()
                ArrayDebitos(CantArray) = CType(dr("CODDEBITO"), Long)
                CantArray = CantArray + 1
            End While
            dr.Close()


            'ELIMINO LOS REGISTROS DE CHEQUESDEBITOS

            sql = ""
            sql = "DELETE FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & codCompras
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The loop runs only when at least one cheque debit was linked. With none, no debit or
            ' payment-order cheque row is touched.
            If CantArray >= 1 Then

                'ELIMINO LA ORDEN DE PAGO CON LOS VALORES DE LA TABLA ORDENPAGOCHEQUE O TRASPASO AL DEBITO
                'Para esto debo comparar el importe del débito con el importe de la tabla ordenpagocheque y realizar las operaciones
                'de modificación

                For I = 0 To CantArray - 1

                    'Me fijo si la diferencia entre importe del débito y de la tabla ordenpagocheque es mayor que cero,
                    sql = ""
                    ' Each debit is compared with the share this purchase's payment order took
                    ' from it. For example, a debit of 1000 with 400 in ORDENPAGOCHEQUE leaves 600
                    ' > 0, so the debit becomes 600 and only the link row goes. With 400 against
                    ' 400 the difference is 0, so both the link and the debit are deleted. If no
                    ' ORDENPAGOCHEQUE row matches, the subtraction yields NULL, the test is not
                    ' true, and the ELSE branch deletes the debit.
                    sql = " DECLARE @DIFERENCIA NUMERIC(18,5) " & _
                    " IF ((SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & ArrayDebitos(I) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & ArrayDebitos(I) & " AND NROORDEN = (SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & codCompras & ")))  > 0 " & _
                    " BEGIN " & _
                    " SET @DIFERENCIA = (SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & ArrayDebitos(I) & ") - (SELECT IMPORTE FROM ORDENPAGOCHEQUE WHERE CODDEBITO = " & ArrayDebitos(I) & " AND NROORDEN = (SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & codCompras & ")) " & _
                    " UPDATE DEBITOS SET IMPORTE = @DIFERENCIA WHERE CODDEBITO = " & ArrayDebitos(I) & " " & _
                    " DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & ArrayDebitos(I) & " AND NROORDEN = (SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & codCompras & ") " & _
                    " END " & _
                    " ELSE " & _
                    " BEGIN " & _
                    " DELETE FROM ORDENPAGOCHEQUE WHERE CODDEBITO =  " & ArrayDebitos(I) & " AND NROORDEN = (SELECT NROORDEN FROM ORDENPAGO WHERE CODCOMPRA = " & codCompras & ") " & _
                    " DELETE FROM DEBITOS WHERE CODDEBITO = " & ArrayDebitos(I) & " " & _
                    " END "

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                Next

            End If


            'ELIMINO LAS NOTAS DE CREDITO DE PROVEEDOR
            sql = ""
            ' Credit notes and card payments are removed with no need to keep keys. They are
            ' recreated from detNotaCredito and detFPTarjeta further down.
            sql = "DELETE FROM COMPRASNOTACREDITO WHERE CODCOMPRA = " & codCompras
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            'ELIMINO EL PAGO DE TARJETA
            sql = ""
            sql = "DELETE FROM COMPRASTARJETAS WHERE CODCOMPRA = " & codCompras
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            dtRetenciones.Rows.Clear()

            sql = ""
            ' CODRETEN values are collected into dtRetenciones before COMPRASRETENCION is emptied,
            ' so the retention documents can still be deleted afterwards.
            sql = "SELECT CODRETEN FROM COMPRASRETENCION WHERE CODCOMPRA = " & codCompras & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtRetenciones)

            sql = ""
            sql = "DELETE FROM COMPRASRETENCION WHERE CODCOMPRA = " & codCompras
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'ALMACENO EN UN NUEVO DATATABLE LOS NUMEROS DE EGRESOS EXISTENTES EN EL DATATABLE COMPRASFORMAPAGO FILTRADOS POR COMPRA Y QUE CODEGRESO 
            'NO SEA NULO, PARA LUEGO HACER LOS RESPECTIVOS DELETE
            sql = ""
            ' Only non-null CODEGRESO values are kept, because non-cash payment lines are stored
            ' without a cash outflow. Those lines have nothing to delete in CAJAEGRESOS.
            sql = "SELECT CODEGRESO FROM COMPRASFORMAPAGO WHERE CODCOMPRA = " & codCompras & " AND CODEGRESO IS NOT NULL "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtEgresos)

            'ELIMINO LA FORMA DE PAGO
            sql = ""
            sql = "DELETE FROM COMPRASFORMAPAGO WHERE CODCOMPRA = " & codCompras
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            'ELIMINO LOS EGRESOS DE CAJA CORRESPONDIENTES A ESTA COMPRA CON SUS RESPECTIVAS FORMAS DE PAGO EN EFECTIVO

            For I = 0 To dtEgresos.Rows.Count - 1

                sql = ""
                ' Each cash outflow created for an earlier cash payment line is removed. A fresh
                ' one is inserted for every cash line in the rebuild below.
                sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO = " & dtEgresos.Rows(I)("CODEGRESO") & " "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next



            ' ELIMINO LAS RETENCIONES PARA LUEGO INSERTAR EN LA TABLA PAGORETENCION CON LOS MISMOS DATOS
            For J = 0 To dtRetenciones.Rows.Count - 1

                sql = ""
                ' PAGORETENFACTURA rows are deleted before their PAGORETENCION header in the same
                ' batch. New retention documents with new codes are generated later from
                ' detRetencion.
                sql = "DELETE FROM PAGORETENFACTURA WHERE CODRETEN = " & dtRetenciones.Rows(J)("CODRETEN") & " " & _
                    vbCrLf & " DELETE FROM PAGORETENCION WHERE CODRETEN = " & dtRetenciones.Rows(J)("CODRETEN") & " "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            'OBTENGO EL CODIGO QUE IDENTIFICA AL PARAMETRO "PAGOS CON EFECTIVO"
            codFormaEfectivo = funcion.Validar_Tabla("CODFORCOBRO", "TIPOFORMACOBRO", "NUMFORCOBRO", "EFE", codigo_empresa)

            'COMIENZO A GRABAR NUEVAMENTE LA FORMA DE PAGO
            sql = ""
            ' Rebuild of the payment lines. Every row of detFormaPago becomes one COMPRASFORMAPAGO
            ' row, and each cash row also gets a new CAJAEGRESOS row.
            For I = 0 To detFormaPago.Rows.Count - 1

                cotizacionPago1 = detFormaPago.Rows(I)("cotizacion1")
                cotizacionPago2 = detFormaPago.Rows(I)("cotizacion2")
                importe = detFormaPago.Rows(I)("importe")


                ' Converts the comma-decimal text to the dot form SQL expects. "1.234,50" becomes
                ' "1234,50" and then "1234.50". The order matters: swapping the two Replace calls
                ' would turn it into "1.234.50" and then "123450".
                cotizacionPago1 = cotizacionPago1.Replace(".", "")
                cotizacionPago1 = cotizacionPago1.Replace(",", ".")
                cotizacionPago2 = cotizacionPago2.Replace(".", "")
                cotizacionPago2 = cotizacionPago2.Replace(",", ".")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")


                ' Only cash lines get a CAJAEGRESOS row. Every other line is saved with CODEGRESO
                ' NULL, signalled by the string "NULL" in numeroEgreso.
                If detFormaPago.Rows(I)("NUMTIPOPAGO") = "EFE" Then

                    ' This text is stored as the OBSERVACION of the cash outflow. It joins the
                    ' purchase number and the supplier description exactly as given.
                    conceptoDesembolso = "PAGO DE FACTURA Nº: " & numero_compra & desProveedor

                    sql = ""
                    ' The new outflow code is the current maximum plus one, or 1 on an empty
                    ' table. The trailing SELECT returns it so it can be stored as CODEGRESO on
                    ' the payment line.
                    sql = "DECLARE @NUMERO AS NUMERIC(18) " & _
                     " SET @NUMERO = (SELECT ISNULL(MAX(CODEGRESO), 0) + 1 FROM CAJAEGRESOS ) " & _
                    "INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMCAJA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                           " FECHAMOVIMIENTO, FECHAPROCESO, OBSERVACION, CODFORCOBRO, FECGRA, CODUSUARIO, CODEMPRESA) " & _
                   "VALUES(@NUMERO, @CODCONCEPTO, @NUMCAJA, @IMPORTE, " & _
                       " @CODMONEDA, @COTIZACION1, @COTIZACION2, @FECHAPROCESO, " & _
                       "@FECHAPROCESO, " & " @OBSERVACION, " & codFormaEfectivo & ", GETDATE(), " & codigo_usuario & ", " & codigo_empresa & " " & _
                       " ) " & _
                       "SELECT @NUMERO AS NUMERO "

                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@FECHAPROCESO", "" & FechaProceso)
                    cmd.Parameters.AddWithValue("@OBSERVACION", "" & conceptoDesembolso)
                    cmd.Parameters.AddWithValue("@CODCONCEPTO", detFormaPago.Rows(I)("CODCONCEPTO"))
                    cmd.Parameters.AddWithValue("@NUMCAJA", detFormaPago.Rows(I)("NUMCAJA"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.Parameters.AddWithValue("@CODMONEDA", detFormaPago.Rows(I)("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                    cmd.CommandText = sql

                    dr = cmd.ExecuteReader()


                    ' An error while reading the returned number is shown but does not stop the
                    ' loop. The reader is closed in every case so cmd can run the next statement.
                    Try
                        dr.Read()
                        numeroEgreso = CType(dr("NUMERO"), String)
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    Finally
                        dr.Close()
                    End Try
                    cmd.Parameters.Clear()

                Else

                    numeroEgreso = "NULL"

                End If


                sql = ""
                sql = "INSERT INTO COMPRASFORMAPAGO(CODPAGO, CODCOMPRA, CODTIPOPAGO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, CODEGRESO) " & _
                      "VALUES(@CODPAGO, " & codCompras & ", @CODTIPOPAGO, " & _
                      "@CODMONEDA, @COTIZACION1, @COTIZACION2, " & _
                      "@IMPORTE, @CODEGRESO ) "

                cmd.Parameters.Clear()
                ' CODPAGO takes the row's LIN value. The cheque, card, credit-note and retention
                ' rows later use the same number (their "linea") to find this row with Rows.Find.
                cmd.Parameters.AddWithValue("@CODPAGO", detFormaPago.Rows(I)("LIN"))
                cmd.Parameters.AddWithValue("@CODTIPOPAGO", detFormaPago.Rows(I)("CODTIPOPAGO"))
                cmd.Parameters.AddWithValue("@CODMONEDA", detFormaPago.Rows(I)("CODMONEDA"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                If numeroEgreso = "NULL" Then
                    cmd.Parameters.AddWithValue("@CODEGRESO", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@CODEGRESO", numeroEgreso)
                End If
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()


            Next


            'GRABACION DE CHEQUES DE DEBITOS
            sql = ""
            ' Cheque rows take their amount, currency and rates from the payment line they point
            ' to, not from the cheque row itself.
            For I = 0 To detCheque.Rows.Count - 1

                LineaPago = detCheque.Rows(I)("linea")
                ' Rows.Find works only when detFormaPago has a primary key on the line column;
                ' otherwise it throws. A line number with no match returns Nothing, and reading
                ' FilaPago then throws, which rolls the whole change back.
                FilaPago = detFormaPago.Rows.Find(LineaPago)

                cotizacionPago1 = FilaPago("cotizacion1")
                cotizacionPago2 = FilaPago("cotizacion2")
                importe = FilaPago("importe")

                cotizacionPago1 = cotizacionPago1.Replace(".", "")
                cotizacionPago1 = cotizacionPago1.Replace(",", ".")
                cotizacionPago2 = cotizacionPago2.Replace(".", "")
                cotizacionPago2 = cotizacionPago2.Replace(",", ".")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                codigoDebito = detCheque.Rows(I)("CodDebito")


                ' The flag is stored in DEBITOS.DEBITADO. A cheque due five days after the
                ' purchase gets 1. One due on or before the purchase date gets 0.
                If CDate(detCheque.Rows(I)("VENCIMIENTO")) > CDate(fecha_compra) Then

                    EstadoVencimiento = 1

                Else

                    EstadoVencimiento = 0

                End If

                ' The debit type's IMPRIMECHEQUE value decides whether the chequebook's last
                ' number is advanced when a new debit is inserted.
                codigoImprimeCheque = funcion.Descripcion_Tabla("IMPRIMECHEQUE", "TIPODEBITO", "CODTIPODEBITO", detCheque.Rows(I)("CODTIPODEBITO"), codigo_empresa)

                sql = ""
                ' This checks whether the cheque's debit code still exists. A code of 0, or one
                ' deleted by the ELSE branch of the earlier loop, yields 0 here, so a new debit is
                ' inserted. A debit that was only reduced is found and has this amount added back
                ' to it.
                sql = "SELECT ISNULL(CODDEBITO,0) AS CODDEBITO FROM DEBITOS WHERE CODDEBITO = " & codigoDebito & " "
                cmd.CommandText = sql
                dr = cmd.ExecuteReader()
                If dr.HasRows Then
                    While dr.Read()
                        codigoDebito = CType(dr("CODDEBITO"), Long)
                    End While
                Else
                    codigoDebito = 0
                End If
                dr.Close()


                If codigoDebito = 0 Then

                    ' The loop starts at the requested cheque number and keeps adding 1 until no
                    ' DEBITOS row for the same cheque type, account, bank and company uses it. For
                    ' example, asking for 100 when 100 and 101 are taken stores 102. The new debit
                    ' code is the table maximum plus one.
                    sql = " DECLARE @CODIGODEBITO AS NUMERIC(25), @CONDICION INTEGER, @NUMEROCOMPROBANTE INTEGER, @NUMORDEN INTEGER, @EXISTE NUMERIC(18) " & _
                           "SET @CODIGODEBITO = (SELECT ISNULL(MAX(CODDEBITO), 0) + 1 FROM DEBITOS) " & _
                           "SET @CONDICION = 10 " & _
                           "SET @NUMORDEN = @NUMEROCHEQUE " & _
                           "WHILE @CONDICION = 10 " & _
                           "	BEGIN " & _
                           "		SELECT @EXISTE=ISNULL(MAX(CODDEBITO),0) FROM DEBITOS " & _
                           "       WHERE NUMBOLETA = @NUMORDEN " & _
                           "       AND CODTIPOCHEQUE = @CODTIPOCHEQUE  AND NUMCUENTA = @CUENTA " & _
                           "       AND CODBANCO = @CODBANCO  AND CODEMPRESA = " & codigo_empresa & " " & _
                           "		IF @EXISTE = 0 " & _
                           "			BEGIN " & _
                           "				SET @NUMEROCOMPROBANTE = @NUMORDEN " & _
                           "				SET @CONDICION=20 " & _
                           "			END " & _
                           "		ELSE " & _
                           "			BEGIN " & _
                           "				SET @NUMORDEN=@NUMORDEN + 1 " & _
                           "			END " & _
                           "		END " & _
                           "INSERT INTO DEBITOS (CODDEBITO, NUMCUENTA, CODBANCO, CODTIPODEBITO, NUMBOLETA, FECHA, IMPORTE, NUMCEDULA, NOMBRE, APELLIDO, AUTORIZADO, CIAUTORIZADO, " & _
                            " NOMBREBENE, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODTIPOCHEQUE, FECHAVENCIMIENTO, DEBITADO, ANULADO) " & _
                            " VALUES ( @CODIGODEBITO, @CUENTA, @CODBANCO , @CODTIPODEBITO , @NUMEROCOMPROBANTE, @FECHAPROCESO, @IMPORTE, '', " & _
                            "'', '', '', '', @BENEFICIARIO,  @COTIZACION1, @COTIZACION2, " & codigo_usuario & ", " & codigo_empresa & ", GETDATE (), @CODTIPOCHEQUE,   @VENCIMIENTO, " & EstadoVencimiento & ", 0)"

                    ' Only for debit types whose IMPRIMECHEQUE is 1, the chequera of that cheque
                    ' type, account and bank records the number actually used, which may be higher
                    ' than the one requested.
                    If codigoImprimeCheque = 1 Then

                        sql = sql & vbCrLf & " UPDATE CHEQUERA SET ULTIMONUMERO =  @NUMEROCOMPROBANTE " & _
                                               "WHERE CODTIPOCHEQUE = @CODTIPOCHEQUE AND CODEMPRESA = " & codigo_empresa & " " & _
                                               "AND NUMCUENTA = @CUENTA AND CODBANCO = @CODBANCO"

                    End If

                    sql = sql & " SELECT @CODIGODEBITO AS CODIGODEBITO "

                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CUENTA", "" & detCheque.Rows(I)("CUENTA"))
                    cmd.Parameters.AddWithValue("@FECHAPROCESO", "" & FechaProceso)
                    cmd.Parameters.AddWithValue("@BENEFICIARIO", "" & detCheque.Rows(I)("BENEFICIARIO"))
                    cmd.Parameters.AddWithValue("@VENCIMIENTO", "" & detCheque.Rows(I)("VENCIMIENTO"))
                    cmd.Parameters.AddWithValue("@NUMEROCHEQUE", detCheque.Rows(I)("NUMERO"))
                    cmd.Parameters.AddWithValue("@CODTIPOCHEQUE", detCheque.Rows(I)("CODTIPOCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO", detCheque.Rows(I)("CODBANCO"))
                    cmd.Parameters.AddWithValue("@CODTIPODEBITO", detCheque.Rows(I)("CODTIPODEBITO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                    cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader()

                    ' codigoDebitoFinal takes the code returned by the final SELECT. The code
                    ' links the cheque to the payment order and to the purchase below.
                    Do While dr.Read()
                        codigoDebitoFinal = CType(dr("CODIGODEBITO"), Long)
                    Loop
                    dr.Close()
                    cmd.Parameters.Clear()

                Else

                    'SI YA EXISTE HAGO EL UPDATE SUMANDO EL IMPORTE, YA QUE CABE LA POSIBILIDAD DE QUE
                    'SE HAYA AGREGADO UN NUEVO PAGO POR ESTE MISMO TICKET Y DEBERIAN SER UNIFICADOS
                    'SUMANDO LOS IMPORTES

                    sql = " UPDATE DEBITOS SET IMPORTE = IMPORTE + @IMPORTE WHERE CODDEBITO = " & codigoDebito & "  "
                    ' For example, a debit reduced earlier from 1000 to 600 gets 400 back here and
                    ' returns to 1000. The existing code is then reused as codigoDebitoFinal.
                    codigoDebitoFinal = codigoDebito

                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                End If

                sql = ""
                ' A new payment-order cheque row is numbered as the maximum plus one. IMPORTE and
                ' IMPORTEPAGO both receive the full converted amount of the payment line.
                sql = "DECLARE @CODAFECTADA NUMERIC(18) " & _
                  "SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) + 1 FROM ORDENPAGOCHEQUE) " & _
                  "INSERT INTO ORDENPAGOCHEQUE(CODAFECTADA, CODDEBITO, NROORDEN, CODEMPRESA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, IMPORTEPAGO) " & _
                  "VALUES (@CODAFECTADA, " & codigoDebitoFinal & ", @NROORDEN, " & codigo_empresa & ", " & _
                  "@CODMONEDA, @COTIZACION1, @COTIZACION2, " & _
                  "@IMPORTE, @IMPORTE)"

                cmd.Parameters.Clear()
                ' nroordenpago defaults to an empty string when the caller omits it, and that
                ' value is what gets stored in NROORDEN.
                cmd.Parameters.AddWithValue("@NROORDEN", nroordenpago)
                cmd.Parameters.AddWithValue("@CODMONEDA", FilaPago("CODMONEDA"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()


                sql = ""
                ' LineaPago links this cheque to its payment line through CODPAGO.
                sql = "INSERT INTO COMPRASCHEQUESEMITIDOS(CODPAGO, CODCOMPRA, CODDEBITO, CODMONEDA, IMPORTE, COTIZACION1, COTIZACION2) " & _
                      "VALUES(" & LineaPago & ", " & codCompras & ", " & codigoDebitoFinal & ", " & _
                      "@CODMONEDA, @IMPORTE, @COTIZACION1, @COTIZACION2) "

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODMONEDA", FilaPago("CODMONEDA"))
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()


            Next

            'GRABACION DE TARJETAS

            sql = ""
            ' Card payments are rebuilt one row per detFPTarjeta entry, with CODPAGO set to the
            ' linked payment line number.
            For I = 0 To detFPTarjeta.Rows.Count - 1

                LineaPago = detFPTarjeta.Rows(I)("linea")
                FilaPago = detFormaPago.Rows.Find(LineaPago)

                cotizacionPago1 = FilaPago("cotizacion1")
                cotizacionPago2 = FilaPago("cotizacion2")
                importe = FilaPago("importe")

                cotizacionPago1 = cotizacionPago1.Replace(".", "")
                cotizacionPago1 = cotizacionPago1.Replace(",", ".")
                cotizacionPago2 = cotizacionPago2.Replace(".", "")
                cotizacionPago2 = cotizacionPago2.Replace(",", ".")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                sql = " "
                ' NUMTARJETA comes from the card row's NUMERO column. Amount, currency and rates
                ' come from the matched payment line.
                sql = "INSERT COMPRASTARJETAS(CODPAGO, CODCOMPRA, CODTARJETA, NUMTARJETA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                      "VALUES(" & LineaPago & ", " & codCompras & ", @CODTARJETA, " & _
                      "@NUMTARJETA, @IMPORTE, " & _
                      "@CODMONEDA, @COTIZACION1, @COTIZACION2) "

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODTARJETA", detFPTarjeta.Rows(I)("CODTARJETA"))
                cmd.Parameters.AddWithValue("@NUMTARJETA", detFPTarjeta.Rows(I)("NUMERO"))
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@CODMONEDA", FilaPago("CODMONEDA"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next


            'GRABACION DE NOTAS DE CREDITO APLICADAS
            codigoNotaCredito = funcion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "PAGOS = 1 AND NCREDITO", 1, codigo_empresa)

            ' codigoNotaCredito is looked up once, before the loop, and written as CODCOMPROBANTE
            ' on every credit-note row.
            sql = ""
            For I = 0 To detNotaCredito.Rows.Count - 1

                LineaPago = detNotaCredito.Rows(I)("linea")
                FilaPago = detFormaPago.Rows.Find(LineaPago)

                cotizacionPago1 = FilaPago("cotizacion1")
                cotizacionPago2 = FilaPago("cotizacion2")
                importe = FilaPago("importe")

                cotizacionPago1 = cotizacionPago1.Replace(".", "")
                cotizacionPago1 = cotizacionPago1.Replace(",", ".")
                cotizacionPago2 = cotizacionPago2.Replace(".", "")
                cotizacionPago2 = cotizacionPago2.Replace(",", ".")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                sql = ""
                sql = "INSERT COMPRASNOTACREDITO(CODPAGO, CODCOMPRA, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                      "VALUES(" & LineaPago & ", " & codCompras & ", " & codigoNotaCredito & ", " & _
                      "@NUMNOTACREDITO, @IMPORTE, " & _
                      "@CODMONEDA, @COTIZACION1, @COTIZACION2) "

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMNOTACREDITO", detNotaCredito.Rows(I)("NUMERO"))
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@CODMONEDA", FilaPago("CODMONEDA"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next


            sql = ""
            ' Each retention line creates a PAGORETENCION document, its PAGORETENFACTURA detail
            ' and the COMPRASRETENCION link, in that order, because the later two need the new
            ' code.
            For I = 0 To detRetencion.Rows.Count - 1

                LineaPago = detRetencion.Rows(I)("LINEA")
                FilaPago = detFormaPago.Rows.Find(LineaPago)

                cotizacionPago1 = FilaPago("cotizacion1")
                cotizacionPago2 = FilaPago("cotizacion2")
                importe = FilaPago("importe")

                cotizacionPago1 = cotizacionPago1.Replace(".", "")
                cotizacionPago1 = cotizacionPago1.Replace(",", ".")
                cotizacionPago2 = cotizacionPago2.Replace(".", "")
                cotizacionPago2 = cotizacionPago2.Replace(",", ".")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")

                'AGREGO LA RETENCION
                sql = ""
                ' The new retention code is the maximum plus one. The same seven characters, taken
                ' from position 7 of @NUMERORET, go into NUMEROEMISION and into DETPC.ULTIMO. The
                ' DETPC row is matched by the caller's IP, the company, the login branch and the
                ' retention voucher type.
                sql = " DECLARE @CODIGO AS NUMERIC(25) " & vbCrLf & _
                      "SET @CODIGO = (SELECT ISNULL(MAX(CODRETEN), 0) + 1 FROM PAGORETENCION) " & vbCrLf & _
                      "INSERT INTO PAGORETENCION (CODRETEN, CODUSUARIO, CODEMPRESA, CODSUCURSAL, NUMRETEN, FECHA, " & vbCrLf & _
                      " CONCEPTO, VALORRENTA, VALORRENTA2, EXENTA, VALORIVA, MONTO, BASE, IMPORTE, RESPONSABLE, RUCCI, FECGRA, " & vbCrLf & _
                      " CODPROVEEDOR, CODMONEDA, COTIZACION1, COTIZACION2, FECHAEMISION, NUMEROEMISION, ESTADO, MONTORENTA, MONTOIVA, CODCOMPROBANTE, NROTIMBRADO) " & vbCrLf & _
                      " VALUES (@CODIGO, " & codigo_usuario & ", " & _
                      codigo_empresa & ", " & codigo_sucursal & ", @NUMERORET, @FECHARET, " & vbCrLf & _
                      " 'RETENCION GENERADA POR COMPRA STOCK', 0, 0, @EXENTA, @IVA, @TOTAL, @GRAVADA, @IMPORTE, " & _
                      " @RESPONSABLE, @USUARIO, GETDATE(), " & codigo_proveedor & " ," & _
                      codigo_moneda & ", @COTIZACION1, @COTIZACION2, " & vbCrLf & _
                      " @FECHARET, SUBSTRING(@NUMERORET, 7,7), 0, 0, @IMPORTE, @CODCOMPROBANTERET, @TIMBRADORET )" & vbCrLf & _
                      "UPDATE DETPC SET ULTIMO =  SUBSTRING(@NUMERORET, 7,7) " & vbCrLf & _
                      "WHERE IP = @IP AND CODEMPRESA = " & codigo_empresa & "  " & vbCrLf & _
                      "AND CODSUCURSAL = " & CodSucursalLogin & " AND CODCOMPROBANTE = @CODCOMPROBANTERET " & vbCrLf & _
                      "SELECT @CODIGO AS CODIGO "

                cmd.Parameters.Clear()
                ' Only IMPORTE and the two rates come from the converted payment line. The exempt,
                ' taxed, VAT and total amounts are the purchase header strings as received.
                cmd.Parameters.AddWithValue("@NUMERORET", "" & detRetencion.Rows(I)("NUMERORET"))
                cmd.Parameters.AddWithValue("@FECHARET", "" & detRetencion.Rows(I)("FECHARET"))
                cmd.Parameters.AddWithValue("@RESPONSABLE", "" & desResponsable)
                cmd.Parameters.AddWithValue("@USUARIO", "" & desUsuario)
                cmd.Parameters.AddWithValue("@IP", "" & IPmaquina)
                cmd.Parameters.AddWithValue("@EXENTA", total_exenta)
                cmd.Parameters.AddWithValue("@IVA", total_iva)
                cmd.Parameters.AddWithValue("@TOTAL", total_compra)
                cmd.Parameters.AddWithValue("@GRAVADA", total_gravada)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.Parameters.AddWithValue("@CODCOMPROBANTERET", detRetencion.Rows(I)("CODCOMPROBANTERET"))
                cmd.Parameters.AddWithValue("@TIMBRADORET", detRetencion.Rows(I)("TIMBRADORET"))
                cmd.CommandText = sql

                dr = cmd.ExecuteReader()

                ' codRetencion is set only when the batch returns a row. Otherwise it keeps the
                ' value from the previous iteration, or 0 on the first.
                If dr.HasRows Then
                    dr.Read()
                    codRetencion = CType(dr("CODIGO"), Long)
                    dr.Close()
                End If
                cmd.Parameters.Clear()

                sql = ""
                ' This detail row ties the retention to the purchase. It stores the purchase
                ' totals and the retention amount as IMPORTEIVA, with the rent percentage and
                ' amount fixed at 0.
                sql = " INSERT INTO PAGORETENFACTURA (CODRETEN, CODTIPORETEN, CODCOMPRA, IMPMONEDACOMPRA, " & vbCrLf & _
                      " CODMONEDA, COTIZACION1, COTIZACION2, PORCENTAJEIVA, IMPORTEIVA, PORCENTAJERENTA, IMPORTERENTA, " & vbCrLf & _
                      " GRAVADAMR, IVAMR, EXENTAMR, TOTALMR, CUOTA)  " & vbCrLf & _
                      " VALUES(" & codRetencion & ", NULL, " & codCompras & ", @TOTAL, " & vbCrLf & _
                      " " & codigo_moneda & ", @COTIZACIONCOMPRA1, @COTIZACIONCOMPRA2, " & vbCrLf & _
                      " @PORCENTAJE, @IMPORTE, 0, 0, " & vbCrLf & _
                      " @GRAVADA, @IVA, @EXENTA, @TOTAL, 0) "

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@TOTAL", total_compra)
                ' The detail uses the purchase's own exchange rates, while the PAGORETENCION
                ' header above used the payment line's rates.
                cmd.Parameters.AddWithValue("@COTIZACIONCOMPRA1", cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACIONCOMPRA2", cotizacion2)
                cmd.Parameters.AddWithValue("@PORCENTAJE", porcentajeRet)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@GRAVADA", total_gravada)
                cmd.Parameters.AddWithValue("@IVA", total_iva)
                cmd.Parameters.AddWithValue("@EXENTA", total_exenta)
                cmd.CommandText = sql

                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                sql = ""
                ' Links the retention to the purchase and to its payment line, so a later edit can
                ' find the CODRETEN again and delete it.
                sql = "INSERT COMPRASRETENCION(CODPAGO, CODCOMPRA, CODRETEN, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2) " & _
                      "VALUES(" & LineaPago & ", " & codCompras & ", " & codRetencion & ", " & _
                      "@IMPORTE, " & _
                      "@CODMONEDA, @COTIZACION1, @COTIZACION2) "

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@CODMONEDA", FilaPago("CODMONEDA"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacionPago1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacionPago2)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next

            'AUDITORIA
            auditoria.InsertarMovimiento("Compras", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), _
            funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " ", numero_compra & " ", funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_compra, Now.ToShortDateString, "", total_compra, detalles.Rows.Count, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)

            ' The audit call above receives cmd while it still carries myTrans. Commit comes only
            ' after it, so an exception there also lands in the rollback path.
            myTrans.Commit()
            ModificarFormaPagoANTERIOR = True

        Catch e As Exception
            ' If the rollback itself fails while the transaction still has a
            ' connection, the method returns False without showing the original error. Otherwise
            ' it falls through and shows it.
            Try
                ' Rolling back by the name given to BeginTransaction undoes every update, delete
                ' and insert made since the method started.
                myTrans.Rollback("ModificarCompras")


            Catch ex As Exception
                MsgBox(ex.ToString)

                If Not myTrans.Connection Is Nothing Then

                    ModificarFormaPagoANTERIOR = False
                    Exit Function

                End If
            End Try

            ' The original exception is shown after a successful rollback, or when the failed
            ' rollback left no connection on the transaction.
            MsgBox(e.ToString)
            ModificarFormaPagoANTERIOR = False
        Finally
            ' This runs on every exit, including the Exit Function inside the Catch, so sqlc is
            ' always handed to ser.Cerrar.
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region


End Class
