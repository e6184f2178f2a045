Imports System.Data.SqlClient
Partial Public Class Compras

    ''' <summary>
    ''' Records one purchase and everything that hangs from it in a single transaction on the shared
    ''' connection. It returns the purchase's CODCOMPRA, or 0 when any step throws and the work is
    ''' rolled back. The steps run in this order: header, detail lines with cost and stock updates,
    ''' installments, payment order, order links, expenses, price percentages and suggested prices,
    ''' card ranges, DSN and SIM items, payment forms, cheques, cards, credit notes, retentions,
    ''' audit, commit. Numbers in the detail tables arrive as text with "." for thousands and ","
    ''' for decimals. Most new codes are MAX + 1, computed in the same batch as their insert.
    ''' </summary>
    Function insertar(ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal codigo_proveedor As Long, _
                      ByVal codigo_comprobante As Long, ByVal numero_compra As String, ByVal timbrado As String, ByVal fecha_compra As String, _
                      ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal total_exenta As String, ByVal total_gravada As String, ByVal total_iva As String, _
                      ByVal total_compra As String, ByVal total_descuento As String, ByVal baseImponible As String, ByVal numresponsable As String, _
                      ByVal detalles As DataTable, ByVal detpaganza As DataTable, ByVal codigo_ip As String, ByVal codigo_tipogastodet As Long, _
                      ByVal codigo_centrocosto As Long, ByVal modalidadPago As Integer, ByVal detOrdenCompra As DataTable, ByVal detGastoCompra As DataTable, _
                      ByVal detPorcentajePrecio As DataTable, _
                      ByVal canDecimales As Integer, ByVal detTarjeta As DataTable, ByVal detDsn As DataTable, ByVal detSimcard As DataTable, _
                      ByVal detFormaPago As DataTable, ByVal detFPTarjeta As DataTable, _
                      ByVal detNotaCredito As DataTable, _
                      ByVal detCheque As DataTable, ByVal detRetencion As DataTable, _
                      ByVal desResponsable As String, ByVal desUsuario As String, ByVal porcentajeRet As String, _
                      ByVal importeRetencion As String, _
                      ByVal numeroTimbrado As String, ByVal numeroPDA As String, ByVal FechaProceso As String, ByVal CodSucursalLogin As Long, ByVal IPmaquina As String, ByVal NumTipoComprobante As String, ByVal CELGIRO As String, Optional ByVal nroordenpago As String = "") As Long

        ' Abrir closes sqlc first when it is still open and reopens it on the main database. cmd,
        ' dr, sql and myTrans are class fields shared with the other Compras methods.
        ser.Abrir(sqlc)

        ' The name given here is the one Rollback uses in the Catch below.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarCompra")
        cmd.Connection = sqlc
        ' Every statement below, the audit row included, runs through cmd on this transaction, so
        ' nothing becomes permanent before Commit.
        cmd.Transaction = myTrans
        ' The amounts, rates, stamp and payment order arrive as text; every statement below takes
        ' them as parameters of the shared command, which the audit clears at the end.
        cmd.Parameters.Clear()
        ' These are added once and reused by every later batch that names them. AddWithValue sends
        ' the strings as nvarchar unchanged and the server converts them. Unlike the detail values
        ' they are not de-formatted: "11000" goes exactly as given.
        cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
        cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
        cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
        cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
        cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
        cmd.Parameters.AddWithValue("@TOTALCOMPRA", total_compra)
        cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
        cmd.Parameters.AddWithValue("@BASEIMPONIBLE", baseImponible)
        cmd.Parameters.AddWithValue("@IMPORTERETENCION", importeRetencion)
        cmd.Parameters.AddWithValue("@PORCENTAJERET", porcentajeRet)
        cmd.Parameters.AddWithValue("@TIMBRADO", timbrado)
        ' This is bound even when empty, because the only statement that names it runs only for a
        ' non-blank nroordenpago.
        cmd.Parameters.AddWithValue("@NROORDENPAGO", nroordenpago)

        ' This value is provisional. The header batch computes its own MAX + 1 inside the
        ' transaction, and the code it selects back replaces this one.
        Dim num_codigo As Long = max.Maximo("CODCOMPRA", "COMPRAS")
        ' costo_promedio is a class field that each detail row overwrites with its FactorPromedio.
        costo_promedio = 0
        ' Both branches give Maximo + 1; a Maximo of 0 gives 1.
        If num_codigo = 0 Then
            num_codigo = 1
        Else
            num_codigo = num_codigo + 1
        End If

        ' Unlike num_codigo, this counter is used as is. With a Maximo of 7, the order links below
        ' get CODDETORDEN 8, 9 and so on.
        Dim num_CODDETORDEN As Long = max.Maximo("CODDETORDEN", "COMPRASORDENCOMPRA")
        If num_CODDETORDEN = 0 Then
            num_CODDETORDEN = 1
        Else
            num_CODDETORDEN = num_CODDETORDEN + 1
        End If

        ' Any exception from here to the commit lands in the Catch, which rolls back every
        ' statement already run.
        Try

            sql = ""
            ' @CODCOMPRA is MAX + 1, computed in the same batch as the insert. Text values are
            ' embedded with their quotes doubled, and numeric codes are embedded raw. FECHACOMPRA
            ' and FECHAPROCESO are strings the server parses under its own date format.
            ' NROTIMBRADO takes numeroTimbrado and NUMEROTOL takes numeroPDA; the @TIMBRADO
            ' parameter is used only by the retention insert.
            sql &= "DECLARE @CODCOMPRA NUMERIC(18,5) " & _
                   "SET @CODCOMPRA = (SELECT ISNULL(MAX(CODCOMPRA),0) + 1 FROM COMPRAS )" & _
                   "INSERT INTO COMPRAS(CODCOMPRA, CODMONEDA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODPROVEEDOR, CODCOMPROBANTE, NUMCOMPRA, FECHACOMPRA, NUMRESPONSABLE, RES_CODEMPRESA, COTIZACION1, COTIZACION2, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALCOMPRA," & _
                   "TOTALDESCUENTO, BASEIMPONIBLE, FECGRA, CODTIPOGASTODET, CODCENTRO, MODALIDADPAGO, FECHAPROCESO, IMPORTACION, IMPORTERETENCION, NROTIMBRADO, NUMEROTOL, CELGIRO) " & _
                   " VALUES (@CODCOMPRA," & codigo_moneda & ", " & codigo_usuario & ", " & codigo_empresa & ", " & codigo_sucursal & ", " & codigo_proveedor & ", " & codigo_comprobante & ", '" & Replace(numero_compra, "'", "''") & "', '" & Replace(fecha_compra, "'", "''") & "', '" & Replace(numresponsable, "'", "''") & "', " & codigo_empresa & ", @COTIZACION1, @COTIZACION2, @TOTALEXENTA, @TOTALGRAVADA, @TOTALIVA, @TOTALCOMPRA, @TOTALDESCUENTO, " & _
                   "@BASEIMPONIBLE, GETDATE(), " & codigo_tipogastodet & ", " & codigo_centrocosto & ", " & modalidadPago & ", '" & Replace(FechaProceso, "'", "''") & "', 0, @IMPORTERETENCION,  '" & Replace(numeroTimbrado, "'", "''") & "', '" & Replace(numeroPDA, "'", "''") & "', '" & Replace(CELGIRO, "'", "''") & "' ) " & vbCrLf

            ' For an EX comprobante, the invoice number also becomes ULTIMO in DETPC for this
            ' machine IP, company, branch and comprobante type. CLng needs numero_compra to be
            ' plain digits: "0000123" gives 123, while a value with dashes throws and the purchase
            ' is rolled back.
            If NumTipoComprobante = "EX" Then
                sql += "UPDATE DETPC SET ULTIMO =  " & CLng(numero_compra) & _
                       " WHERE IP = '" & Replace(IPmaquina, "'", "''") & "' AND CODEMPRESA = " & codigo_empresa & _
                       " AND CODSUCURSAL = " & codigo_sucursal & _
                       " AND CODCOMPROBANTE = " & codigo_comprobante & " " & vbCrLf
            End If

            ' Returns the generated code as a one-row result.
            sql += "SELECT @CODCOMPRA AS CODCOMPRA"

            cmd.CommandText = sql
            ' CommandTimeout is in seconds and stays on cmd for the later statements until it is
            ' reassigned.
            cmd.CommandTimeout = 150000
            ' An open reader holds the connection, so dr has to be closed before cmd runs anything
            ' else.
            dr = cmd.ExecuteReader
            While dr.Read
                ' From here num_codigo holds the real code. Every child row below stores it, and
                ' it is the function's return value.
                num_codigo = CLng(dr("CODCOMPRA"))
            End While
            dr.Close()

            sql = ""
            ' All detail lines are built into one batch. The T-SQL variables are declared once at
            ' its start, because a batch cannot declare the same name twice; each line only SETs
            ' them.
            sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & _
                  "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                  "DECLARE @FECHA VARCHAR(10) " & _
                  "DECLARE @CANTIDAD NUMERIC(18,5), @ACTUALIZASTOCK INT " & vbCrLf

            'DETALLE DE LA COMPRA
            For i = 0 To detalles.Rows.Count - 1
                ' De-formatting removes every "." and then turns "," into ".". So "1.234,5"
                ' becomes 1234.5 and "1.000" becomes 1000, while a value already using "." as its
                ' decimal point, such as "2.5", becomes 25.
                cantidad = detalles.Rows(i).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                costo = detalles.Rows(i).Item("costo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")
                costoBruto = detalles.Rows(i).Item("costoBruto")
                costoBruto = costoBruto.Replace(".", "")
                costoBruto = costoBruto.Replace(",", ".")
                ' UltimoCosto becomes the product's new ULTIMOCOSTO and the branch row's
                ' ULTIMOCOSTOSUC.
                ultimocosto = detalles.Rows(i).Item("UltimoCosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")
                ' poriva is stored in the detail's IVA column.
                poriva = detalles.Rows(i).Item("poriva")
                poriva = poriva.Replace(".", "")
                poriva = poriva.Replace(",", ".")

                ' FactorPromedio fills the COSTOPROMEDIO column.
                costo_promedio = detalles.Rows(i).Item("FactorPromedio")
                costo_promedio = costo_promedio.Replace(".", "")
                costo_promedio = costo_promedio.Replace(",", ".")

                ' CostoPPMaestro fills COSTOPROMEDIOMAESTRO. Costopp becomes COSTOPP of the
                ' product and COSTOPPSUC of the branch rows.
                costoppmaestro = detalles.Rows(i).Item("CostoPPMaestro")
                costoppmaestro = costoppmaestro.Replace(".", "")
                costoppmaestro = costoppmaestro.Replace(",", ".")

                costopp1 = detalles.Rows(i).Item("Costopp")
                costopp1 = costopp1.Replace(".", "")
                costopp1 = costopp1.Replace(",", ".")

                ' porcendes goes into the [DESC] column; the brackets are needed because DESC is a
                ' reserved word.
                porcendes = detalles.Rows(i).Item("porcendes")
                porcendes = porcendes.Replace(".", "")
                porcendes = porcendes.Replace(",", ".")

                ' The converted strings are spliced in unquoted, so they must read as numeric
                ' literals; Codproducto and CodSucursal are spliced raw. COSTOUNITARIO takes costo
                ' and COSTOBRUTO takes costoBruto.
                sql = sql & " " & _
                             "INSERT INTO COMPRASDETALLE(CODPRODUCTO, CODCOMPRA, COSTOBRUTO, COSTOPROMEDIO, " & _
                             "COSTOPROMEDIOMAESTRO, CANTIDADCOMPRA, IVA, COSTOUNITARIO,FECGRA, [DESC], CODSUCURSAL) " & _
                             " VALUES (" & detalles.Rows(i).Item("Codproducto") & ", " & num_codigo & ", " & costoBruto & ", " & costo_promedio & ", " & costoppmaestro & "," & cantidad & ", " & poriva & _
                             ", " & costo & ",GETDATE(), " & porcendes & ", " & detalles.Rows(i).Item("CodSucursal") & ") " & vbCrLf

                ' SQL Server evaluates every right-hand side from the row as it was before the
                ' UPDATE, so COSTOANTERIOR receives the old ULTIMOCOSTO whatever the SET order.
                sql = sql & " " & _
                            "UPDATE PRODUCTOS SET COSTOANTERIOR = ULTIMOCOSTO, " & _
                            "ULTIMOCOSTO = " & ultimocosto & ", " & "COSTOPP = " & costopp1 & " " & _
                            "WHERE CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " " & vbCrLf

                'VERIFICACION SI DEBE ACTUALIZAR STOCK POR SUCURSALES
                'COMPRA STOCK X SUCURSAL
                sql = sql & " " & _
                                    "SET @CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " " & _
                                    "SET @CODSUCURSAL = " & detalles.Rows(i).Item("CodSucursal") & " " & _
                                    "SET @FECHA = '" & Replace(fecha_compra, "'", "''") & "'" & _
                                    "SET @CANTIDAD  = " & cantidad & " " & _
                                    "SET @ACTUALIZASTOCK = ISNULL((SELECT ACTUALIZARSTOCK FROM PRODUCTOS WHERE CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " ),0) " & _
                                    "IF @ACTUALIZASTOCK = 1 " & vbCrLf & _
                                    "BEGIN " & vbCrLf & _
                                    "IF EXISTS(SELECT CODPRODUCTO " & _
                                                "         FROM PRODUCTOSUCURSAL " & _
                                                "         WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & _
                                    "BEGIN " & _
                                    "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD, ULTIMOCOSTOSUC = " & ultimocosto & ", COSTOPPSUC = " & costopp1 & " " & _
                                    "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                                    "END " & _
                                    "ELSE " & _
                                    "BEGIN " & _
                                    "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " & _
                                    "                                        ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE,ULTIMOCOSTOSUC,COSTOPPSUC) " & _
                                    "	        VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,0,'01/01/1900',NULL,GETDATE(),0,NULL," & ultimocosto & "," & costopp1 & ")  " & _
                                    "END " & vbCrLf & _
                                    " END " & vbCrLf

                ' The pass before this one works on the line's own CodSucursal, gated by
                ' ACTUALIZARSTOCK, and adds the quantity to an existing row. This second pass
                ' works on the header branch, gated by CONTROLASTOCK: an existing row only gets
                ' the new costs, and a missing one is created with the line quantity. Suppose both
                ' flags are set, the line branch equals the header branch and no row exists yet.
                ' The first pass inserts 10 units, then this pass finds that row and only rewrites
                ' its costs. For an unknown product ISNULL gives 0, and neither pass runs.
                sql = sql & " " & _
                                "SET @CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " " & _
                                "SET @CODSUCURSAL = " & codigo_sucursal & " " & _
                                "SET @FECHA = '" & Replace(fecha_compra, "'", "''") & "'" & _
                                "SET @CANTIDAD  = " & cantidad & " " & _
                                "SET @ACTUALIZASTOCK = ISNULL((SELECT CONTROLASTOCK FROM PRODUCTOS WHERE CODPRODUCTO = " & detalles.Rows(i).Item("Codproducto") & " ),0) " & _
                                "IF @ACTUALIZASTOCK = 1 " & vbCrLf & _
                                "BEGIN " & vbCrLf & _
                                "IF EXISTS(SELECT CODPRODUCTO " & _
                                            "         FROM PRODUCTOSUCURSAL " & _
                                            "         WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & _
                                "BEGIN " & _
                                "	        UPDATE PRODUCTOSUCURSAL SET ULTIMOCOSTOSUC = " & ultimocosto & ", COSTOPPSUC = " & costopp1 & " " & _
                                "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                                "END " & _
                                "ELSE " & _
                                "BEGIN " & _
                                "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " & _
                                "                                        ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE,ULTIMOCOSTOSUC,COSTOPPSUC) " & _
                                "	        VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,0,'01/01/1900',NULL,GETDATE(),0,NULL," & ultimocosto & "," & costopp1 & ")  " & _
                                "END " & vbCrLf & _
                                " END " & vbCrLf

            Next
            ' The whole detail batch runs as one command, so a failing line fails the batch and
            ' rolls the purchase back.
            cmd.CommandText = sql
            cmd.CommandTimeout = 1500000
            cmd.ExecuteNonQuery()

            'GUARDAR LAS CTAS por pagar (FACTURA A PAGAR)
            Dim importe As String
            ' Each installment gets one FACTURAPAGAR row, with SALDOCUOTA starting equal to
            ' IMPORTECUOTA. cuota is spliced raw and vencimiento as quoted text, and each
            ' installment runs as its own command.
            For i = 0 To detpaganza.Rows.Count - 1
                importe = detpaganza.Rows(i).Item("importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                sql = ""
                sql = "INSERT INTO FACTURAPAGAR(CODCOMPRA, NUMEROCUOTA, CODUSUARIO, CODEMPRESA, FECHAVCTO, " & _
                               "IMPORTECUOTA, SALDOCUOTA, FECGRA) VALUES " & _
                                "(" & num_codigo & ", " & detpaganza.Rows(i).Item("cuota") & ", " & codigo_usuario & ", " & codigo_empresa & ", '" & detpaganza.Rows(i).Item("vencimiento").ToString.Replace("'", "''") & "', " & importe & ", " & importe & ",GETDATE())"

                cmd.CommandText = sql
                cmd.CommandTimeout = 150000
                cmd.ExecuteNonQuery()

            Next

            '********************** CONCEPTO PARA LA ORDEN DE PAGO ******************

            Dim conceptodebito As String = "FACTURA Nº: " & numero_compra & " del " & fecha_compra

            ' Written as ESTADO of a newly inserted payment order.
            Dim estado_anulado As Long = 0

            ' Both get their values from the payment-form lookups further down.
            Dim codigo_forefectivo As Long
            Dim codigo_fortarjeta As Long

            '******************************* FORMAS PAGO ***********************************
            Dim num_codegreso As String

            '************ NUMERO DE ORDEN DE PAGO **************

            Dim num_ordenpago As Long

            ' Holds the CodDebito of each cheque line; 0 asks for a new DEBITOS row.
            Dim codigodebitootro As Long

            '**************  DEBITO - CHEQUE ****************

            Dim num_coddebito As Long

            ' Filled once, before the credit-note loop, and used for all of its rows.
            Dim codigo_notacredito As Long

            'calculando el concepto para el pago de la ORDEN DE   PAGO

            sql = "SELECT MAX(NROORDEN) AS MAXORDEN FROM ORDENPAGO WHERE CODEMPRESA = " & codigo_empresa

            cmd.CommandText = sql
            cmd.CommandTimeout = 150000
            ' Reads MAX(NROORDEN) for the company inside the transaction. With no orders the MAX
            ' is NULL, so DBNull + 1 throws; the empty Catch swallows it and the Finally turns the
            ' untouched 0 into 1. With a MAX of 41 the new number is 42.
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                num_ordenpago = dr("MAXORDEN") + 1
            Catch

            Finally
                dr.Close()
                If num_ordenpago = 0 Then
                    num_ordenpago = 1
                End If
            End Try

            sql = ""

            ' When the caller gives a payment order number, the purchase is linked to that order
            ' and its SALDO drops by the purchase total. An order with SALDO 20000 and a total of
            ' 12100 is left with 7900. Otherwise a new order is inserted for this purchase.
            If Not nroordenpago.Trim = "" Then
                sql = "UPDATE COMPRAS SET NROORDEN = @NROORDENPAGO WHERE CODCOMPRA = " & num_codigo & " AND CODEMPRESA = " & codigo_empresa & " " & vbCrLf & _
                            "UPDATE ORDENPAGO SET SALDO = SALDO - @TOTALCOMPRA " & _
                            " WHERE NROORDEN = @NROORDENPAGO AND CODEMPRESA = " & codigo_empresa & " "
                ' The text is converted to Long here, so nroordenpago must be numeric; the cheque
                ' rows below link to this number.
                num_ordenpago = nroordenpago
            Else

                ' For a new order, IMPORTE is the purchase total and SALDO starts at 0. CONCEPTO
                ' reads "FACTURA Nº: number del date", CODCOMPRA points back to the purchase, and
                ' the purchase in turn gets the order number.
                sql = "INSERT INTO ORDENPAGO (NROORDEN, CODMONEDA, CODPROVEEDOR, CODSUCURSAL, FECORDEN, CONCEPTO, " & _
                    " IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA, COTIZACION1, COTIZACION2, ESTADO, CODCOMPRA, SALDO) " & _
                    " VALUES (" & num_ordenpago & ", " & codigo_moneda & ", " & codigo_proveedor & ", " & codigo_sucursal & ", " & _
                    " '" & Replace(fecha_compra, "'", "''") & "', '" & Replace(conceptodebito, "'", "''") & "', @TOTALCOMPRA, " & codigo_usuario & "," & codigo_empresa & ", GETDATE(), @COTIZACION1, @COTIZACION2, " & estado_anulado & ", " & num_codigo & ", 0) " & vbCrLf & _
                    " UPDATE COMPRAS SET NROORDEN = " & num_ordenpago & " WHERE CODCOMPRA = " & num_codigo & "  AND CODEMPRESA = " & codigo_empresa & " "
            End If

            ' Runs either the link or the new order, with the header parameters still bound.
            cmd.CommandText = sql
            cmd.CommandTimeout = 150000
            cmd.ExecuteNonQuery()

            'guardando el detalle de la orden de compra en COMPRAS ORDEN DE COMPRA
            For i = 0 To detOrdenCompra.Rows.Count - 1

                sql = ""

                ' Each linked purchase order gets the next CODDETORDEN from the counter computed
                ' before the transaction began.
                sql = "INSERT INTO COMPRASORDENCOMPRA(CODDETORDEN, CODORDENCOMPRA, CODCOMPRA)" & _
                     " VALUES(" & num_CODDETORDEN & ", " & detOrdenCompra.Rows(i).Item("CODORDENCOMPRA") & ", " & num_codigo & ")"

                cmd.CommandText = sql
                cmd.CommandTimeout = 150000
                cmd.ExecuteNonQuery()

                num_CODDETORDEN = num_CODDETORDEN + 1

            Next

            'INSERTAR EL DETALLE DE LOS GASTOS DE LA COMPRA
            Dim cotizacion1g, cotizacion2g, importeg As String
            ' Purchase expenses: the rates and the amount are de-formatted like the detail values,
            ' while CODGASTO and CODMONEDA are spliced raw.
            For i = 0 To detGastoCompra.Rows.Count - 1
                cotizacion1g = detGastoCompra.Rows(i).Item("COTIZACION1")
                cotizacion1g = cotizacion1g.Replace(".", "")
                cotizacion1g = cotizacion1g.Replace(",", ".")

                cotizacion2g = detGastoCompra.Rows(i).Item("COTIZACION2")
                cotizacion2g = cotizacion2g.Replace(".", "")
                cotizacion2g = cotizacion2g.Replace(",", ".")

                importeg = detGastoCompra.Rows(i).Item("IMPORTE")
                importeg = importeg.Replace(".", "")
                importeg = importeg.Replace(",", ".")

                sql = ""

                sql = "INSERT INTO COMPRASGASTOS(CODCOMPRA, CODGASTO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE)" & _
                      " VALUES(" & num_codigo & ", " & detGastoCompra.Rows(i).Item("CODGASTO") & ", " & detGastoCompra.Rows(i).Item("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ", " & importeg & ")"

                cmd.CommandText = sql
                cmd.CommandTimeout = 150000
                cmd.ExecuteNonQuery()
            Next

            'porcentajes de recargo por tipo de cliente (precio de venta)

            For i = 0 To detPorcentajePrecio.Rows.Count - 1

                ' porcentaje is a class field, overwritten on each row.
                porcentaje = detPorcentajePrecio.Rows(i).Item("PORCENTAJE")
                porcentaje = porcentaje.Replace(".", "")
                porcentaje = porcentaje.Replace(",", ".")

                sql = ""

                ' Inserts one row per customer type with its surcharge percentage.
                sql = "INSERT INTO COMPRASPORCENPRECIO(CODCOMPRA, CODTIPOCLIENTE, PORCENTAJERECARGO, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                      "VALUES(" & num_codigo & ", " & detPorcentajePrecio.Rows(i).Item("CODTIPOCLIENTE") & ", " & porcentaje & ", " & codigo_usuario & ", " & codigo_empresa & ", GETDATE())"

                cmd.CommandText = sql
                cmd.CommandTimeout = 150000
                cmd.ExecuteNonQuery()
            Next

            'GUARDAR LA SUGERIDA DE VENTA DE LOS PRODUCTOS COMPRADOS
            Dim precio_sugerido As String

            ' Every product is paired with every customer type in detPorcentajePrecio. Type 1
            ' takes sugemayo and type 2 takes sugedeta; any other type keeps "0" and is skipped.
            ' The skip matches only the exact text "0", so "0,00" becomes "0.00" and is written as
            ' a price of 0. With detPorcentajePrecio empty, no price is touched.
            For i = 0 To detalles.Rows.Count - 1
                For j = 0 To detPorcentajePrecio.Rows.Count - 1
                    precio_sugerido = "0"

                    If detPorcentajePrecio.Rows(j).Item("CODTIPOCLIENTE") = 1 Then
                        precio_sugerido = detalles.Rows(i).Item("sugemayo")
                        precio_sugerido = precio_sugerido.Replace(".", "")
                        precio_sugerido = precio_sugerido.Replace(",", ".")
                    End If

                    If detPorcentajePrecio.Rows(j).Item("CODTIPOCLIENTE") = 2 Then
                        precio_sugerido = detalles.Rows(i).Item("sugedeta")
                        precio_sugerido = precio_sugerido.Replace(".", "")
                        precio_sugerido = precio_sugerido.Replace(",", ".")
                    End If

                    If Not precio_sugerido = "0" Then

                        sql = ""

                        ' Upserts PRECIO by customer type, header branch, product, currency and
                        ' company. A new row takes the CODPRIORIDAD whose ORDEN is '1' for the
                        ' company, or NULL when there is none. The @ names are T-SQL locals of
                        ' this batch, distinct from the bound parameters.
                        sql = "DECLARE @CODTIPOCLIENTE AS NUMERIC(9), " & _
                                "	@CODSUCURSAL AS NUMERIC(9), " & _
                                "	@CODPRODUCTO AS NUMERIC(9), " & _
                                "	@CODMONEDA AS NUMERIC(9), " & _
                                "	@CODUSUARIO AS NUMERIC(9), " & _
                                "	@CODEMPRESA AS NUMERIC(9), " & _
                                "	@PRECIOVENTA AS NUMERIC(18,5) " & _
                                "SET	@CODTIPOCLIENTE = " & detPorcentajePrecio.Rows(j).Item("CODTIPOCLIENTE") & " " & _
                                "SET	@CODSUCURSAL	= " & codigo_sucursal & " " & _
                                "SET	@CODPRODUCTO	= " & detalles.Rows(i).Item("CODPRODUCTO") & " " & _
                                "SET	@CODMONEDA	= " & codigo_moneda & "  " & _
                                "SET	@CODUSUARIO	= " & codigo_usuario & " " & _
                                "SET	@CODEMPRESA	= " & codigo_empresa & " " & _
                                "SET	@PRECIOVENTA	= " & precio_sugerido & " " & _
                                "IF EXISTS(SELECT PRECIOVENTA FROM PRECIO  " & _
                                "		WHERE CODTIPOCLIENTE = @CODTIPOCLIENTE " & _
                                "		AND CODSUCURSAL = @CODSUCURSAL " & _
                                "		AND CODPRODUCTO = @CODPRODUCTO " & _
                                "		AND CODMONEDA = @CODMONEDA " & _
                                "		AND CODEMPRESA = @CODEMPRESA) " & _
                                "	BEGIN " & _
                                "		UPDATE PRECIO SET PRECIOVENTA = @PRECIOVENTA " & _
                                "		WHERE CODTIPOCLIENTE = @CODTIPOCLIENTE " & _
                                "		AND CODSUCURSAL = @CODSUCURSAL " & _
                                "		AND CODPRODUCTO = @CODPRODUCTO " & _
                                "		AND CODMONEDA = @CODMONEDA " & _
                                "		AND CODEMPRESA = @CODEMPRESA " & _
                                "	END " & _
                                "ELSE " & _
                                "	BEGIN " & _
                                "		DECLARE @CODPRIORIDAD AS NUMERIC(9) " & _
                                "		SET @CODPRIORIDAD = (SELECT CODPRIORIDAD FROM PRECIOPRIORIDAD  " & _
                                "		WHERE ORDEN = '1' AND CODEMPRESA = @CODEMPRESA) " & _
                                " " & _
                                "		INSERT INTO PRECIO(CODTIPOCLIENTE, CODSUCURSAL, CODPRIORIDAD,  " & _
                                "		CODPRODUCTO, CODMONEDA, CODUSUARIO, CODEMPRESA, PRECIOVENTA, FECGRA) " & _
                                "		VALUES(@CODTIPOCLIENTE, @CODSUCURSAL, @CODPRIORIDAD, " & _
                                "		@CODPRODUCTO, @CODMONEDA, @CODUSUARIO, @CODEMPRESA, @PRECIOVENTA, GETDATE()) " & _
                                "	END"

                        ' Each product and customer-type pair runs as its own command.
                        cmd.CommandText = sql
                        cmd.CommandTimeout = 150000
                        cmd.ExecuteNonQuery()

                    End If

                Next j
            Next i

            sql = ""
            'TARJETAS

            For i = 0 To detTarjeta.Rows.Count - 1
                sql = ""

                ' Card numbers: a T-SQL loop makes one TPY row and one TPYSTOCK row for every
                ' number from DesdeCodigo through HastaCodigo. Each code is MAX + 1, re-read on
                ' every pass, so the previous insert is counted. Numbers are zero-padded to the
                ' length of NumTpy: with NumTpy "000100" and 98 through 100, LEN 6 minus 2 gives
                ' four zeros, producing "000098", "000099" and "000100". Desde and Hasta are
                ' spliced raw, so they must be integers.
                sql = " DECLARE @UNO NUMERIC(25) " & _
                            " DECLARE @DOS NUMERIC(25) " & _
                            " DECLARE @CODIGO VARCHAR(50) " & _
                            " DECLARE @COD NUMERIC(25) " & _
                            " DECLARE @AUX VARCHAR(25) " & _
                            " DECLARE @CODTPY NUMERIC(25) " & _
                            " SET @AUX = '" & CStr(detTarjeta.Rows(i).Item("NumTpy")).Trim.Replace("'", "''") & "' " & _
                            " SET @UNO = " & detTarjeta.Rows(i).Item("DesdeCodigo") & _
                            " SET @DOS = " & detTarjeta.Rows(i).Item("HastaCodigo") & _
                            " WHILE @UNO <= @DOS " & _
                            " BEGIN " & _
                            " SET @CODIGO = CAST(@UNO AS VARCHAR(25)) " & _
                            " SET @COD = (SELECT ISNULL(MAX(CODTPY),0) + 1 FROM TPY) " & _
                            " SET @CODTPY = (SELECT ISNULL(MAX(CODTPY),0) + 1 FROM TPYSTOCK) " & _
                            " IF LEN(@CODIGO) <> LEN(@AUX) " & _
                            " BEGIN " & _
                            " SET @CODIGO = REPLICATE('0',LEN(@AUX)-LEN(@CODIGO))+LTRIM(RTRIM(@CODIGO)) " & _
                            " END " & _
                            " INSERT INTO TPY(CODTPY,CODCOMPRA,CODSUCURSAL,CODPRODUCTO,NUMTPY,CANTIDAD,FECGRA, " & _
                            " CODUSUARIO,CODEMPRESA,ESTADO,FECHACOMPRA) " & _
                            " VALUES(@COD," & num_codigo & "," & codigo_sucursal & "," & detTarjeta.Rows(i).Item("CodProducto") & ",@CODIGO,1,GETDATE()," & codigo_usuario & "," & codigo_empresa & ",0,'" & Replace(fecha_compra, "'", "''") & "') " & _
                            "INSERT INTO TPYSTOCK(CODTPY,CODPRODUCTO,NUMPTY,CODSUCURSAL,CODCOMPRA, " & _
                            "CODVENTA,CODDEVOLUCION,CODAJUSTE,CODTRANSFERENCIA,ESTADO,FECHAULTIMOMOV) " & _
                            "VALUES(@CODTPY," & detTarjeta.Rows(i).Item("CodProducto") & ",@CODIGO," & codigo_sucursal & "," & num_codigo & ",NULL,NULL,NULL,NULL,0,'" & Replace(fecha_compra, "'", "''") & "') " & _
                            " SET @UNO = @UNO + 1 " & _
                            " END " & vbCrLf

                ' One range row per card line keeps the original bounds as text along with the
                ' given Cantidad; @COD is reused from the loop above.
                sql &= "SET @COD = (SELECT ISNULL(MAX(CODRANGO),0) + 1 FROM COMPRASDETALLERANGOS) " & _
                      " INSERT INTO COMPRASDETALLERANGOS(CODRANGO,CODCOMPRA,CODPRODUCTO,RANGO1,RANGO2,CANTIDAD)" & _
                      " VALUES(@COD," & num_codigo & "," & detTarjeta.Rows(i).Item("CodProducto") & ",'" & detTarjeta.Rows(i).Item("DesdeCodigo").ToString.Replace("'", "''") & "','" & detTarjeta.Rows(i).Item("HastaCodigo").ToString.Replace("'", "''") & "'," & detTarjeta.Rows(i).Item("Cantidad") & ")"

                ' Each card line, range loop included, runs as one command.
                cmd.CommandText = sql
                cmd.CommandTimeout = 1500000
                cmd.ExecuteNonQuery()

            Next


            'CARGANDO DETALLE DSN

            For i = 0 To detDsn.Rows.Count - 1
                ' Each ESN line gets one EQUIPOS row and one EQUIPOSSTOCK row. Each code is MAX +
                ' 1 of its own table, so the two codes differ whenever the tables are out of step.
                cantidad = detDsn.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                sql = ""

                sql = "DECLARE @CODIGO NUMERIC(18,5) " & _
                      "DECLARE @CODIGOS NUMERIC(25) " & _
                      "SET @CODIGO = (SELECT ISNULL(MAX(CODEQUIPO),0) + 1 FROM EQUIPOS )" & _
                      "SET @CODIGOS = (SELECT ISNULL(MAX(CODEQUIPO),0) + 1 FROM EQUIPOSSTOCK )" & _
                      "INSERT INTO EQUIPOS(CODEQUIPO,CODCOMPRA,CODSUCURSAL,CODPRODUCTO,ESN,CANTIDAD,ESTADO,FECGRA,CODUSUARIO,CODEMPRESA,FECHACOMPRA)" & _
                      "VALUES(@CODIGO," & num_codigo & "," & codigo_sucursal & "," & detDsn.Rows(i).Item("CodProducto") & ",'" & detDsn.Rows(i).Item("ESN").ToString.Replace("'", "''") & "'," & cantidad & ",0,GETDATE()," & codigo_usuario & "," & codigo_empresa & ",'" & Replace(fecha_compra, "'", "''") & "') " & vbCrLf

                sql &= "INSERT INTO EQUIPOSSTOCK(CODEQUIPO,CODPRODUCTO,ESN,CODSUCURSAL,CODCOMPRA,CODVENTA,CODDEVOLUCION,CODAJUSTE,CODTRANSFERENCIA,ESTADO,FECHAULTIMOMOV)" & _
                       "VALUES(@CODIGOS," & detDsn.Rows(i).Item("CodProducto") & ",'" & detDsn.Rows(i).Item("ESN").ToString.Replace("'", "''") & "'," & codigo_sucursal & "," & num_codigo & ",NULL,NULL,NULL,NULL,0,'" & Replace(fecha_compra, "'", "''") & "')"

                cmd.CommandText = sql
                cmd.CommandTimeout = 1500000
                cmd.ExecuteNonQuery()

            Next

            'CARGANDO DETALLE SIMCARD
            For i = 0 To detSimcard.Rows.Count - 1

                ' SIM lines follow the same pattern with SIMCARD and SIMCCARDSTOCK, whose number
                ' column is NUMSINCARD.
                cantidad = detSimcard.Rows(i).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                sql = ""

                sql = "DECLARE @CODIGO NUMERIC(18,5) " & _
                      "DECLARE @CODIGOS NUMERIC(18,5) " & _
                      "SET @CODIGO = (SELECT ISNULL(MAX(CODSIMCARD),0) + 1 FROM SIMCARD )" & _
                      "SET @CODIGOS = (SELECT ISNULL(MAX(CODSIMCARD),0) + 1 FROM SIMCCARDSTOCK )" & _
                      "INSERT INTO SIMCARD(CODSIMCARD,CODCOMPRA,CODSUCURSAL,CODPRODUCTO,NUMSIMCARD,CANTIDAD,FECHACOMPRA,FECGRA,ESTADO,CODUSUARIO,CODEMPRESA)" & _
                      "VALUES(@CODIGO," & num_codigo & "," & codigo_sucursal & "," & detSimcard.Rows(i).Item("CodProducto") & ",'" & detSimcard.Rows(i).Item("NUMSIMCARD").ToString.Replace("'", "''") & "'," & cantidad & ",'" & Replace(fecha_compra, "'", "''") & "',GETDATE(),0," & codigo_usuario & "," & codigo_empresa & ")" & vbCrLf

                sql &= "INSERT INTO SIMCCARDSTOCK(CODSIMCARD,CODPRODUCTO,NUMSINCARD,CODSUCURSAL,CODCOMPRA,CODVENTA,CODDEVOLUCION,CODAJUSTE,CODTRANSFERENCIA,ESTADO,FECHAULTIMOMOV) " & _
                        "VALUES(@CODIGOS," & detSimcard.Rows(i).Item("CodProducto") & ",'" & detSimcard.Rows(i).Item("NUMSIMCARD").ToString.Replace("'", "''") & "'," & codigo_sucursal & "," & num_codigo & ",NULL,NULL,NULL,NULL,0,'" & Replace(fecha_compra, "'", "''") & "')"

                cmd.CommandText = sql
                cmd.CommandTimeout = 1500000
                cmd.ExecuteNonQuery()

            Next

            'PARA EFECTIVO Y TARJETA DE CREDITO EN COMPRA STOCK
            codigo_forefectivo = sentFuncion.Validar_Tabla("CODFORCOBRO", "TIPOFORMACOBRO", "NUMFORCOBRO", "EFE", codigo_empresa)
            codigo_fortarjeta = sentFuncion.Validar_Tabla("CODFORCOBRO", "TIPOFORMACOBRO", "NUMFORCOBRO", "AV", codigo_empresa)

            'INSERTAR MOVIMIENTO DE DESEMBOLSO EN CAJA PARA EFECT Y CREDITO
            Dim conceptoDesembolso As String

            sql = ""
            ' Payment forms: rows of the two types tested below create a CAJAEGRESOS movement and
            ' keep its code, while any other type stores CODEGRESO NULL. Every row then becomes
            ' one COMPRASFORMAPAGO line.
            For i = 0 To detFormaPago.Rows.Count - 1

                cotizacion1g = detFormaPago.Rows(i).Item("cotizacion1")
                cotizacion2g = detFormaPago.Rows(i).Item("cotizacion2")
                importeg = detFormaPago.Rows(i).Item("importe")
                cotizacion1g = cotizacion1g.Replace(".", "")
                cotizacion1g = cotizacion1g.Replace(",", ".")
                cotizacion2g = cotizacion2g.Replace(".", "")
                cotizacion2g = cotizacion2g.Replace(",", ".")
                importeg = importeg.Replace(".", "")
                importeg = importeg.Replace(",", ".")

                ' Only the exact codes "EFE" and "AVxxx" create egress rows; "AV" itself falls to
                ' the NULL branch.
                If detFormaPago.Rows(i).Item("NUMTIPOPAGO") = "EFE" Then

                    conceptoDesembolso = "PAGO DE FACTURA Nº: " & numero_compra & " del " & fecha_compra

                    sql = ""
                    ' FechaProceso fills both FECHAMOVIMIENTO and FECHAPROCESO, and CODCONCEPTO
                    ' becomes CODTIPOEGRESO.
                    sql = "DECLARE @NUMERO AS NUMERIC(18) " & _
                          " SET @NUMERO = (SELECT ISNULL(MAX(CODEGRESO), 0) + 1 FROM CAJAEGRESOS ) " & _
                          " INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMCAJA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                          " FECHAMOVIMIENTO, FECHAPROCESO, OBSERVACION, CODFORCOBRO, FECGRA, CODUSUARIO, CODEMPRESA) VALUES(@NUMERO, " & _
                          detFormaPago.Rows(i).Item("CODCONCEPTO") & ", " & detFormaPago.Rows(i).Item("NUMCAJA") & ", " & importeg & ", " & " " & detFormaPago.Rows(i).Item("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ", '" & Replace(FechaProceso, "'", "''") & "', '" & Replace(FechaProceso, "'", "''") & "', " & " '" & Replace(conceptoDesembolso, "'", "''") & "', " & codigo_forefectivo & ", GETDATE(), " & codigo_usuario & ", " & codigo_empresa & "  ) " & _
                          "SELECT @NUMERO AS NUMERO "
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    ' A failed read is shown but not rethrown, so the purchase continues and
                    ' num_codegreso keeps its previous value.
                    Try
                        dr.Read()
                        num_codegreso = dr("NUMERO")

                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    Finally
                        dr.Close()
                    End Try

                ElseIf detFormaPago.Rows(i).Item("NUMTIPOPAGO") = "AVxxx" Then

                    conceptoDesembolso = "PAGO DE FACTURA Nº: " & numero_compra & " del " & fecha_compra

                    sql = ""
                    sql = "DECLARE @NUMERO AS NUMERIC(18) " & _
                          " SET @NUMERO = (SELECT ISNULL(MAX(CODEGRESO), 0) + 1 FROM CAJAEGRESOS ) " & _
                          " INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMCAJA, IMPORTE, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                          " FECHAMOVIMIENTO, FECHAPROCESO, OBSERVACION, CODFORCOBRO, FECGRA, CODUSUARIO, CODEMPRESA) VALUES(@NUMERO, " & _
                          detFormaPago.Rows(i).Item("CODCONCEPTO") & ", " & detFormaPago.Rows(i).Item("NUMCAJA") & ", " & importeg & ", " & " " & detFormaPago.Rows(i).Item("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ", '" & Replace(FechaProceso, "'", "''") & "', '" & Replace(FechaProceso, "'", "''") & "', " & " '" & Replace(conceptoDesembolso, "'", "''") & "', " & codigo_fortarjeta & ", GETDATE(), " & codigo_usuario & ", " & codigo_empresa & "  ) " & _
                          "SELECT @NUMERO AS NUMERO "
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    Try
                        dr.Read()
                        num_codegreso = dr("NUMERO")

                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    Finally
                        dr.Close()
                    End Try
                Else
                    ' The literal text NULL is spliced unquoted into the VALUES list below.
                    num_codegreso = "NULL"
                End If

                sql = ""
                ' CODPAGO is the payment line's LIN, and the cheque, card, credit-note and
                ' retention rows store the same number as their CODPAGO.
                sql = "INSERT INTO COMPRASFORMAPAGO(CODPAGO, CODCOMPRA, CODTIPOPAGO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, CODEGRESO)" & _
                      " VALUES(" & detFormaPago.Rows(i).Item("LIN") & ", " & num_codigo & ", " & detFormaPago.Rows(i).Item("CODTIPOPAGO") & ", " & detFormaPago.Rows(i).Item("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ", " & importeg & ", " & num_codegreso & ") "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            'INSERTAR Cheque
            sql = ""
            Dim indexFp As Integer
            Dim estado_vencimiento_cheque As Integer

            ' Cheques: each row's linea finds its payment line through Rows.Find on detFormaPago's
            ' primary key, and the amount, rates and currency come from that line. A linea with no
            ' match leaves row as Nothing; the next access throws and the purchase is rolled back.
            For i = 0 To detCheque.Rows.Count - 1

                indexFp = detCheque.Rows(i).Item("linea")
                row = detFormaPago.Rows.Find(indexFp)
                cotizacion1g = row("cotizacion1")
                cotizacion2g = row("cotizacion2")
                importeg = row("importe")

                cotizacion1g = cotizacion1g.Replace(".", "")
                cotizacion1g = cotizacion1g.Replace(",", ".")
                cotizacion2g = cotizacion2g.Replace(".", "")
                cotizacion2g = cotizacion2g.Replace(",", ".")
                importeg = importeg.Replace(".", "")
                importeg = importeg.Replace(",", ".")

                ' CodDebito is read as a number, so the column must hold 0 or an existing DEBITOS
                ' code.
                codigodebitootro = detCheque.Rows(i).Item("CodDebito")

                ' Both dates go through CDate under the current culture. A cheque due after the
                ' purchase date gets 1 in DEBITADO, for example due 15/06 for a purchase of 10/06
                ' (day first). One due that day or earlier gets 0.
                If (CDate(detCheque.Rows(i).Item("VENCIMIENTO")) > CDate(fecha_compra)) Then
                    estado_vencimiento_cheque = 1
                Else
                    estado_vencimiento_cheque = 0
                End If

                ' Reads IMPRIMECHEQUE of the cheque's debit type; only a value of 1 moves the
                ' chequebook's ULTIMONUMERO.
                Dim codigo_tipocheque As Integer = sentFuncion.Descripcion_Tabla("IMPRIMECHEQUE", "TIPODEBITO", "CODTIPODEBITO", detCheque.Rows(i).Item("CODTIPODEBITO"), codigo_empresa)

                ' CodDebito 0 creates a new debit. Any other value adds this line's amount to that
                ' existing debit, so several payment lines can share one cheque.
                If codigodebitootro = 0 Then

                    ' Starting at NUMERO, the loop steps up until no DEBITOS row has that number
                    ' for the same cheque type, account, bank and company. That first free number
                    ' becomes NUMBOLETA: with 500 and 501 taken, 502 is used. @EXISTE is 0 when no
                    ' row matches. CODDEBITO is MAX + 1.
                    sql = " DECLARE @CODIGODEBITO AS NUMERIC(25), @CONDICION INTEGER, @NUMEROCOMPROBANTE INTEGER, @NUMORDEN INTEGER, @EXISTE NUMERIC(18) " & _
                            "SET @CODIGODEBITO = (SELECT ISNULL(MAX(CODDEBITO), 0) + 1 FROM DEBITOS) " & _
                            "SET @CONDICION = 10 " & _
                            "SET @NUMORDEN = " & detCheque.Rows(i).Item("NUMERO") & " " & _
                            "WHILE @CONDICION = 10 " & _
                            "	BEGIN " & _
                             "		SELECT @EXISTE=ISNULL(MAX(CODDEBITO),0) FROM DEBITOS " & _
                             "       WHERE NUMBOLETA = @NUMORDEN " & _
                             "       AND CODTIPOCHEQUE = " & detCheque.Rows(i).Item("CODTIPOCHEQUE") & "  AND NUMCUENTA = '" & detCheque.Rows(i).Item("CUENTA").ToString.Replace("'", "''") & "' " & _
                             "       AND CODBANCO = " & detCheque.Rows(i).Item("CODBANCO") & "  AND CODEMPRESA = " & codigo_empresa & " " & _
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
                            " VALUES ( @CODIGODEBITO, '" & detCheque.Rows(i).Item("CUENTA").ToString.Replace("'", "''") & "', " & detCheque.Rows(i).Item("CODBANCO") & " , " & detCheque.Rows(i).Item("CODTIPODEBITO") & " , @NUMEROCOMPROBANTE, '" & Replace(FechaProceso, "'", "''") & "', " & importeg & ", '', '', '', '', '', '" & detCheque.Rows(i).Item("BENEFICIARIO").ToString.Replace("'", "''") & "', " & " " & cotizacion1g & ", " & cotizacion2g & ", " & codigo_usuario & ", " & codigo_empresa & ", GETDATE (), " & detCheque.Rows(i).Item("CODTIPOCHEQUE") & ",  " & " '" & detCheque.Rows(i).Item("VENCIMIENTO").ToString.Replace("'", "''") & "', " & estado_vencimiento_cheque & ", 0)"

                    ' For a printed cheque type, the chequebook of that account and bank records
                    ' the number just used.
                    If codigo_tipocheque = 1 Then

                        sql = sql & "UPDATE CHEQUERA SET ULTIMONUMERO =  @NUMEROCOMPROBANTE " & _
                                     "WHERE CODTIPOCHEQUE = " & detCheque.Rows(i).Item("CODTIPOCHEQUE") & " AND CODEMPRESA = " & codigo_empresa & " " & _
                                      "AND NUMCUENTA = '" & detCheque.Rows(i).Item("CUENTA").ToString.Replace("'", "''") & "' AND CODBANCO = " & detCheque.Rows(i).Item("CODBANCO")

                    End If

                    sql = sql & " SELECT @CODIGODEBITO AS CODIGODEBITO "


                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader

                    ' num_coddebito keeps the new debit's code for the two link rows below.
                    While dr.Read
                        num_coddebito = CLng(dr("CODIGODEBITO"))
                    End While
                    dr.Close()

                Else

                    ' For an existing debit, its IMPORTE grows by the line amount and its code is
                    ' reused for the link rows.
                    sql = " UPDATE DEBITOS SET IMPORTE = IMPORTE + " & importeg & " WHERE CODDEBITO = " & codigodebitootro & "  "

                    num_coddebito = codigodebitootro

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                End If

                sql = ""
                ' Links the debit to the payment order chosen above, whether new or given; IMPORTE
                ' and IMPORTEPAGO both take the line amount.
                sql = "DECLARE @CODAFECTADA NUMERIC(18) SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) + 1 FROM ORDENPAGOCHEQUE) " & _
                      "INSERT INTO ORDENPAGOCHEQUE(CODAFECTADA, CODDEBITO, NROORDEN, CODEMPRESA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, IMPORTEPAGO) " & _
                      "VALUES (@CODAFECTADA, " & num_coddebito & ", " & num_ordenpago & ", " & codigo_empresa & ", " & row("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ", " & importeg & ", " & importeg & ")"

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Records the cheque against the purchase under the payment line number.
                sql = "INSERT INTO COMPRASCHEQUESEMITIDOS(CODPAGO, CODCOMPRA, CODDEBITO, CODMONEDA, IMPORTE, COTIZACION1, COTIZACION2) " & _
                       "VALUES(" & indexFp & ", " & num_codigo & ", " & num_coddebito & ", " & row("CODMONEDA") & ", " & importeg & ", " & cotizacion1g & ", " & cotizacion2g & ") "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            'GUARDANDO LAS TARJETAS
            sql = ""
            ' Card payments use the same payment-line lookup. CODTARJETA and NUMERO are spliced
            ' raw, so NUMERO must be numeric.
            For i = 0 To detFPTarjeta.Rows.Count - 1

                indexFp = detFPTarjeta.Rows(i).Item("linea")
                row = detFormaPago.Rows.Find(indexFp)
                cotizacion1g = row("cotizacion1")
                cotizacion2g = row("cotizacion2")
                importeg = row("importe")

                cotizacion1g = cotizacion1g.Replace(".", "")
                cotizacion1g = cotizacion1g.Replace(",", ".")
                cotizacion2g = cotizacion2g.Replace(".", "")
                cotizacion2g = cotizacion2g.Replace(",", ".")
                importeg = importeg.Replace(".", "")
                importeg = importeg.Replace(",", ".")

                sql = " "

                sql = "INSERT COMPRASTARJETAS(CODPAGO, CODCOMPRA, CODTARJETA, NUMTARJETA, IMPORTE, " & _
                         "CODMONEDA, COTIZACION1, COTIZACION2) " & _
                         "VALUES(" & indexFp & ", " & num_codigo & ", " & detFPTarjeta.Rows(i).Item("CODTARJETA") & ", " & detFPTarjeta.Rows(i).Item("NUMERO") & ", " & importeg & _
                         ", " & row("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ") "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()


            Next

            ' Looked up once; the same code becomes CODCOMPROBANTE of every credit-note row.
            codigo_notacredito = sentFuncion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "PAGOS = 1 AND NCREDITO", 1, codigo_empresa)

            'GUARDANDO LAS NOTAS DE CREDITO
            sql = ""
            ' Credit notes use the payment-line lookup as cheques do, with NUMERO spliced raw.
            For i = 0 To detNotaCredito.Rows.Count - 1

                indexFp = detNotaCredito.Rows(i).Item("linea")
                row = detFormaPago.Rows.Find(indexFp)
                cotizacion1g = row("cotizacion1")
                cotizacion2g = row("cotizacion2")
                importeg = row("importe")

                cotizacion1g = cotizacion1g.Replace(".", "")
                cotizacion1g = cotizacion1g.Replace(",", ".")
                cotizacion2g = cotizacion2g.Replace(".", "")
                cotizacion2g = cotizacion2g.Replace(",", ".")
                importeg = importeg.Replace(".", "")
                importeg = importeg.Replace(",", ".")

                sql = ""

                sql = "INSERT COMPRASNOTACREDITO(CODPAGO, CODCOMPRA, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, " & _
                         "CODMONEDA, COTIZACION1, COTIZACION2) " & _
                         "VALUES(" & indexFp & ", " & num_codigo & ", " & codigo_notacredito & ", " & detNotaCredito.Rows(i).Item("NUMERO") & ", " & importeg & _
                         ", " & row("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ") "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            'GUARDANDO LAS RETENCION
            Dim codigoretencion As Long
            sql = ""
            ' Retentions: each row inserts a PAGORETENCION with a MAX + 1 code and selects that
            ' code back. It also sets DETPC's ULTIMO for this IP, the login branch
            ' (CodSucursalLogin, not the purchase branch) and the retention comprobante.
            ' NUMEROEMISION and ULTIMO are characters 7 to 13 of NUMERORET, so "0010010000123"
            ' gives "0000123". The purchase totals come from the bound parameters, and IMPORTE and
            ' MONTOIVA take the line amount.
            For i = 0 To detRetencion.Rows.Count - 1

                indexFp = detRetencion.Rows(i).Item("LINEA")
                row = detFormaPago.Rows.Find(indexFp)
                cotizacion1g = row("cotizacion1")
                cotizacion2g = row("cotizacion2")
                importeg = row("importe")

                cotizacion1g = cotizacion1g.Replace(".", "")
                cotizacion1g = cotizacion1g.Replace(",", ".")
                cotizacion2g = cotizacion2g.Replace(".", "")
                cotizacion2g = cotizacion2g.Replace(",", ".")
                importeg = importeg.Replace(".", "")
                importeg = importeg.Replace(",", ".")

                sql = ""

                ' @CODIGO is a local of this batch; the @TOTAL names and @TIMBRADO are the
                ' parameters bound at the start.
                sql = " DECLARE @CODIGO AS NUMERIC(25) " & vbCrLf &
                "SET @CODIGO = (SELECT ISNULL(MAX(CODRETEN), 0) + 1 FROM PAGORETENCION) " & vbCrLf &
                "INSERT INTO PAGORETENCION (CODRETEN, CODUSUARIO, CODEMPRESA, CODSUCURSAL, NUMRETEN, FECHA, " & vbCrLf &
                " CONCEPTO, VALORRENTA, VALORRENTA2, EXENTA, VALORIVA, MONTO, BASE, IMPORTE, RESPONSABLE, RUCCI, FECGRA, " & vbCrLf &
                " CODPROVEEDOR, CODMONEDA, COTIZACION1, COTIZACION2, NROTIMBRADO, FECHAEMISION, NUMEROEMISION, ESTADO, MONTORENTA, MONTOIVA, CODCOMPROBANTE) " & vbCrLf &
                " VALUES (@CODIGO, " & codigo_usuario & ", " & codigo_empresa & ", " & codigo_sucursal & ", " & "'" & detRetencion.Rows(i).Item("NUMERORET").ToString.Replace("'", "''") & "', " & "'" & detRetencion.Rows(i).Item("FECHARET").ToString.Replace("'", "''") & "', " & vbCrLf &
                " 'RETENCION GENERADA POR COMPRA STOCK', " & 0 & ", " & 0 & ", @TOTALEXENTA, @TOTALIVA, @TOTALCOMPRA, @TOTALGRAVADA, " & importeg & ", " & " '" & Replace(desResponsable, "'", "''") & "', '" & Replace(desUsuario, "'", "''") & "', GETDATE(), " & codigo_proveedor & " ," & codigo_moneda & ", " & cotizacion1g & ", " & cotizacion2g & ", @TIMBRADO, " & vbCrLf &
                " '" & detRetencion.Rows(i).Item("FECHARET").ToString.Replace("'", "''") & "', " & "SUBSTRING('" & detRetencion.Rows(i).Item("NUMERORET").ToString.Replace("'", "''") & "', 7,7), " & 0 & ", " & 0 & ", " & importeg & ", " & detRetencion.Rows(i).Item("CODCOMPROBANTERET") & " )" & vbCrLf &
                "UPDATE DETPC SET ULTIMO =  SUBSTRING('" & detRetencion.Rows(i).Item("NUMERORET").ToString.Replace("'", "''") & "', 7,7) " & vbCrLf &
                "WHERE IP = '" & Replace(IPmaquina, "'", "''") & "' AND CODEMPRESA = " & codigo_empresa & "  " & vbCrLf & _
                "AND CODSUCURSAL = " & CodSucursalLogin & " AND CODCOMPROBANTE = " & detRetencion.Rows(i).Item("CODCOMPROBANTERET") & "  " & vbCrLf & _
                "SELECT @CODIGO AS CODIGO "

                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                ' The batch ends in a SELECT of @CODIGO, so a row comes back and the reader is
                ' closed before the next command.
                If dr.HasRows Then
                    dr.Read()
                    codigoretencion = dr("CODIGO")
                    dr.Close()
                End If

                sql = ""

                ' Ties the retention to the purchase. IMPMONEDACOMPRA and TOTALMR take the
                ' purchase total, PORCENTAJEIVA the retention percentage and IMPORTEIVA the line
                ' amount.
                sql = " INSERT INTO PAGORETENFACTURA (CODRETEN, CODTIPORETEN, CODCOMPRA, IMPMONEDACOMPRA, " & vbCrLf & _
                      " CODMONEDA, COTIZACION1, COTIZACION2, PORCENTAJEIVA, IMPORTEIVA, PORCENTAJERENTA, IMPORTERENTA, " & vbCrLf & _
                      " GRAVADAMR, IVAMR, EXENTAMR, TOTALMR, CUOTA)  " & vbCrLf & _
                      " VALUES(" & codigoretencion & ", NULL, " & num_codigo & ", @TOTALCOMPRA, " & vbCrLf & _
                      " " & codigo_moneda & ", @COTIZACION1, @COTIZACION2, " & vbCrLf & _
                      " @PORCENTAJERET, " & importeg & ", 0, 0, " & vbCrLf & _
                      " @TOTALGRAVADA, @TOTALIVA, @TOTALEXENTA, @TOTALCOMPRA, 0) "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()


                sql = ""
                ' Records the retention as a payment of the purchase under the payment line
                ' number.
                sql = "INSERT COMPRASRETENCION(CODPAGO, CODCOMPRA, CODRETEN, IMPORTE, " & _
                         "CODMONEDA, COTIZACION1, COTIZACION2) " & _
                         "VALUES(" & indexFp & ", " & num_codigo & ", " & codigoretencion & ", " & importeg & _
                         ", " & row("CODMONEDA") & ", " & cotizacion1g & ", " & cotizacion2g & ") "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            ' The audit row's values come from the DESSUCURSAL, DESCOMPROBANTE and DESMONEDA
            ' columns; the comprobante text and the number each get a trailing space.
            Dim desSucursal As String = funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa)
            Dim desComprobante As String = funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & " "
            Dim nroComprobante As String = numero_compra & " "
            Dim desMoneda As String = funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa)
            ' Passing cmd puts the audit row in this transaction. InsertarMovimiento clears the
            ' parameters before and after, so they are gone once it returns. The movement date is
            ' the client's short date, the item count is the number of detail lines, and alta is
            ' 1.
            auditoria.InsertarMovimiento("Compras", desSucursal, desComprobante, nroComprobante, desMoneda, cotizacion1, cotizacion2, fecha_compra, Now.ToShortDateString, "", total_compra, detalles.Rows.Count, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)

            ' Commit comes only after the audit row, so the purchase and its audit are kept or
            ' dropped together.
            myTrans.Commit()

            ' This is the code read back from the header batch, not the provisional MAX.
            insertar = num_codigo


        Catch ex As Exception
            ' The error is shown, then everything since BeginTransaction is undone.
            MsgBox(ex.ToString)

            Try
                myTrans.Rollback("InsertarCompra")
            Catch ex1 As Exception
                MsgBox(ex1.ToString)
                ' When Rollback itself fails and the transaction still has its connection, the
                ' function returns 0 at once; the Finally still closes the connection.
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            ' Reached when Rollback succeeds, or when it fails after the transaction has lost its
            ' connection; either way the caller gets 0.
            insertar = 0
        Finally
            ' Runs on success and on failure, closing the shared connection.
            ser.Cerrar(sqlc)
        End Try

    End Function

End Class
