' Saves changes to an existing purchase in SQL Server, inside one named transaction that runs on
' the partial class's shared connection, command and transaction fields. The COMPRAS header row is
' updated in place. Its card rows (TPY), detail lines, installments, order links, expenses and
' price percentages are each deleted and then inserted again from the DataTables the caller passes
' in. After that it records each product's last cost and upserts a sale price for every pair of
' detail line and customer type. Success commits and returns True; an error rolls everything back
' and returns False, and the connection is closed in both cases.
Imports System.Data.SqlClient
Imports System

Partial Public Class Compras

    ''' <summary>
    ''' Returns True only after the commit succeeds. The header totals and rates are sent as given,
    ''' while cells from the DataTables are first rewritten from "1.234,56" form to "1234.56" form.
    ''' Every column read below must exist in the caller's tables, or the lookup throws and the
    ''' whole change is rolled back.
    ''' </summary>
    Public Function Modificar(ByVal cod_compra As Long, ByVal codigo_moneda As Long, _
                              ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, _
                              ByVal codigo_sucursal As Integer, ByVal codigo_proveedor As Long, _
                              ByVal codigo_comprobante As Integer, ByVal numero_compra As String, _
                              ByVal fecha_compra As Date, ByVal cotizacion1 As String, _
                              ByVal cotizacion2 As String, ByVal total_exenta As String, _
                              ByVal total_gravada As String, ByVal total_iva As String, _
                              ByVal total_compra As String, ByVal total_descuento As String, _
                              ByVal baseImponible As String, ByVal numresponsable As String, _
                              ByVal detalles As DataTable, ByVal detpaganza As DataTable, _
                              ByVal tipofactura As Boolean, ByVal codigo_tipogastodet As Long, _
                              ByVal codigo_centrocosto As Long, ByVal modalidadPago As Integer, _
                              ByVal detOrdenCompra As DataTable, ByVal detGastoCompra As DataTable, _
                              ByVal detPorcentajePrecio As DataTable, ByVal canDecimales As Integer, _
                              ByVal detTarjeta As DataTable) As Boolean
        ' Opening the connection and starting the transaction happen before the Try. A failure
        ' here reaches the caller as an exception instead of a False result, and no rollback or
        ' close is attempted.
        ser.Abrir(sqlc)
        ' The transaction gets a name so the Rollback below can use the same one. Every later
        ' command goes through cmd, which carries this transaction, because SqlClient rejects
        ' commands on a connection with a pending local transaction unless they are enlisted in
        ' it.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarCompras")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        ' The starting link code is taken before this purchase's old links are deleted, so new
        ' codes continue above the returned value. A returned 0 gives 1 and 41 gives 42, and the
        ' loop further down adds 1 per inserted link.
        Dim codigo As Long = max.Maximo("CODDETORDEN", "COMPRASORDENCOMPRA")
        If codigo = 0 Then codigo = 1 Else codigo += 1

        Dim I As Integer
        Dim resultado As Boolean
        Dim Columna, Columna2, Columna3 As DataColumn
        Dim tDatos As DataTable
        Dim linea As Integer
        Try
            sql = ""
            ' The old detail lines are read before they are deleted, and each line's product and
            ' purchased quantity are kept in tDatos with a running line number.
            sql = "SELECT * FROM COMPRASDETALLE " & _
            "WHERE CODCOMPRA = " & cod_compra
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            tDatos = New DataTable("detanterior")
            Columna2 = New DataColumn("Lin", GetType(Long))
            Columna3 = New DataColumn("CodProducto", GetType(Long))
            Columna = New DataColumn("Cantidad", GetType(String))
            tDatos.Columns.Add(Columna2)
            tDatos.Columns.Add(Columna)
            tDatos.Columns.Add(Columna3)
            ' A read error is only shown in a message box and does not stop the modification. The
            ' Finally closes the reader in every case, because an open SqlDataReader blocks the
            ' later commands on the same connection.
            Try
                Do While dr.Read
                    ' Lin is 1-based, so the row just added sits at index linea - 1.
                    linea = tDatos.Rows.Count + 1
                    Dim Fila As DataRow
                    Fila = tDatos.NewRow
                    Fila.Item("Lin") = linea
                    tDatos.Rows.Add(Fila)
                    tDatos.Rows(linea - 1).Item("Codproducto") = dr.Item("Codproducto")
                    tDatos.Rows(linea - 1).Item("Cantidad") = dr.Item("Cantidadcompra")
                Loop
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dr.Close()
            End Try

            'elimino las tarjetas
            sql = ""
            ' Card rows and detail lines are cleared first and rebuilt later from detTarjeta and
            ' detalles. Rows the caller removed disappear, and kept rows are written again with a
            ' fresh FECGRA.
            sql = "DELETE FROM TPY " & _
                    "WHERE CODCOMPRA =" & cod_compra & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "DELETE FROM COMPRASDETALLE " & _
            "WHERE CODCOMPRA = " & cod_compra
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' Numeric codes are concatenated into the statement text, while the text amounts and
            ' the date travel as parameters. FECGRA is reset to the server time on every
            ' modification.
            sql = "UPDATE COMPRAS SET CODMONEDA = " & codigo_moneda & ", " & _
                        "CODUSUARIO = " & codigo_usuario & ", CODSUCURSAL = " & codigo_sucursal & ", " & _
                        "CODPROVEEDOR = " & codigo_proveedor & ", CODCOMPROBANTE = " & codigo_comprobante & ", " & _
                        "NUMCOMPRA = @NUMCOMPRA, " & _
                        "FECHACOMPRA = @FECHACOMPRA, " & _
                        "COTIZACION1 = @COTIZACION1, " & _
                        "COTIZACION2 = @COTIZACION2, " & _
                        "TOTALEXENTA = @TOTALEXENTA, " & _
                        "TOTALGRAVADA = @TOTALGRAVADA, " & _
                        "TOTALIVA = @TOTALIVA, " & _
                        "TOTALCOMPRA = @TOTALCOMPRA, " & _
                        "TOTALDESCUENTO = @TOTALDESCUENTO, " & _
                        "BASEIMPONIBLE = @BASEIMPONIBLE, " & _
                        "FECGRA = GETDATE(), " & _
                        "CODTIPOGASTODET = " & codigo_tipogastodet & ", " & _
                        "CODCENTRO = " & codigo_centrocosto & ", " & _
                        "MODALIDADPAGO = " & modalidadPago & " " & _
                        "WHERE CODCOMPRA = " & cod_compra & " "
            cmd.CommandText = sql
            ' cmd is shared by every statement, so parameters are cleared before and after each
            ' one; a leftover parameter would otherwise be sent with the next statement.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCOMPRA", If(numero_compra, ""))
            cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@TOTALEXENTA", total_exenta)
            cmd.Parameters.AddWithValue("@TOTALGRAVADA", total_gravada)
            cmd.Parameters.AddWithValue("@TOTALIVA", total_iva)
            cmd.Parameters.AddWithValue("@TOTALCOMPRA", total_compra)
            cmd.Parameters.AddWithValue("@TOTALDESCUENTO", total_descuento)
            cmd.Parameters.AddWithValue("@BASEIMPONIBLE", baseImponible)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Each detail cell is normalised from grouped comma-decimal text. "1.234,50" loses its
            ' dots and becomes "1234,50", then its comma becomes a dot, giving "1234.50".
            For I = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows(I).Item("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                costo = detalles.Rows(I).Item("costo")
                costo = costo.Replace(".", "")
                costo = costo.Replace(",", ".")

                costoBruto = detalles.Rows(I).Item("costoBruto")
                costoBruto = costoBruto.Replace(".", "")
                costoBruto = costoBruto.Replace(",", ".")

                poriva = detalles.Rows(I).Item("poriva")
                poriva = poriva.Replace(".", "")
                poriva = poriva.Replace(",", ".")

                porcendes = detalles.Rows(I).Item("porcendes")
                porcendes = porcendes.Replace(".", "")
                porcendes = porcendes.Replace(",", ".")

                costo_promedio = detalles.Rows(I).Item("FactorPromedio")
                costo_promedio = costo_promedio.Replace(".", "")
                costo_promedio = costo_promedio.Replace(",", ".")

                sql = ""
                ' Each line takes its branch from its own CodSucursal cell rather than from
                ' codigo_sucursal. DESC is bracketed because it is a reserved word in SQL.
                sql = "INSERT INTO COMPRASDETALLE(CODPRODUCTO, CODCOMPRA, COSTOBRUTO, COSTOPROMEDIO, " & _
                        "CANTIDADCOMPRA, IVA, COSTOUNITARIO, FECGRA, [DESC], CODSUCURSAL) " & _
                        " VALUES (@CODPRODUCTO, " & cod_compra & ", " & _
                        "@COSTOBRUTO, @COSTOPROMEDIO, " & _
                        "@CANTIDADCOMPRA, " & _
                        "@IVA, " & _
                        "@COSTOUNITARIO, GETDATE(), @DESC, @CODSUCURSAL)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(I).Item("Codproducto"))
                cmd.Parameters.AddWithValue("@COSTOBRUTO", costoBruto)
                cmd.Parameters.AddWithValue("@COSTOPROMEDIO", costo_promedio)
                cmd.Parameters.AddWithValue("@CANTIDADCOMPRA", cantidad)
                cmd.Parameters.AddWithValue("@IVA", poriva)
                cmd.Parameters.AddWithValue("@COSTOUNITARIO", costo)
                cmd.Parameters.AddWithValue("@DESC", porcendes)
                cmd.Parameters.AddWithValue("@CODSUCURSAL", detalles.Rows(I).Item("CodSucursal"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            sql = ""

            ' Each card row gets its CODTPY inside the same batch, as one more than the current
            ' highest in TPY, or 1 when the table is empty. Consecutive rows in this loop
            ' therefore get consecutive codes, and ESTADO is always written as 0.
            For I = 0 To detTarjeta.Rows.Count - 1
                cantidad = detTarjeta.Rows(I).Item("Cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")

                sql = "DECLARE @CODIGO NUMERIC(25) " & vbCrLf
                sql = sql & "SET @CODIGO = (SELECT ISNULL(MAX(CODTPY),0) + 1 FROM TPY ) " & _
                    "INSERT INTO TPY(CODTPY, CODCOMPRA, CODSUCURSAL," & _
                    "CODPRODUCTO,NUMTPY, " & _
                    "CANTIDAD,FECGRA,CODUSUARIO,CODEMPRESA,ESTADO,FECHACOMPRA) " & _
                "VALUES(@CODIGO," & cod_compra & ", " & codigo_sucursal & ", " & _
                "@CODPRODUCTO, @NUMTPY," & _
                "@CANTIDAD,GETDATE()," & codigo_usuario & ", " & _
                codigo_empresa & ",0,@FECHACOMPRA)"

                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detTarjeta.Rows(I).Item("CodProducto"))
                ' Appending "" turns a DBNull or Nothing NumTpy cell into an empty string, because
                ' VB's & operator treats both as empty text.
                cmd.Parameters.AddWithValue("@NUMTPY", detTarjeta.Rows(I).Item("NumTpy") & "")
                cmd.Parameters.AddWithValue("@CANTIDAD", cantidad)
                cmd.Parameters.AddWithValue("@FECHACOMPRA", fecha_compra)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Each product's current ULTIMOCOSTO moves into COSTOANTERIOR, and the line's
            ' UltimoCosto becomes the new value. Saving the same purchase twice leaves both
            ' columns holding the same value. If a product appears on two lines, the second line's
            ' cost wins and COSTOANTERIOR gets the first line's cost.
            For I = 0 To detalles.Rows.Count - 1
                ultimocosto = detalles.Rows(I).Item("UltimoCosto")
                ultimocosto = ultimocosto.Replace(".", "")
                ultimocosto = ultimocosto.Replace(",", ".")
                sql = ""
                sql = "UPDATE PRODUCTOS SET COSTOANTERIOR = ULTIMOCOSTO, ULTIMOCOSTO = @ULTIMOCOSTO " & _
                    "WHERE CODPRODUCTO = @CODPRODUCTO"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ULTIMOCOSTO", ultimocosto)
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(I).Item("Codproducto"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            sql = ""
            ' Installments are replaced wholesale, and @IMPORTE fills both IMPORTECUOTA and
            ' SALDOCUOTA. A balance held on a deleted installment is therefore not carried over.
            sql = "DELETE FROM FACTURAPAGAR WHERE CODCOMPRA = " & cod_compra
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            For I = 0 To detpaganza.Rows.Count - 1
                Dim importe As String
                importe = detpaganza.Rows(I).Item("importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                sql = ""
                sql = "INSERT INTO FACTURAPAGAR(CODCOMPRA, NUMEROCUOTA, CODUSUARIO, CODEMPRESA, " & _
                    "FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, FECGRA) " & _
                    "VALUES (" & cod_compra & ", @NUMEROCUOTA, " & codigo_usuario & ", " & codigo_empresa & ", " & _
                    "@FECHAVCTO, " & _
                    "@IMPORTE, @IMPORTE,GETDATE())"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMEROCUOTA", detpaganza.Rows(I).Item("cuota"))
                cmd.Parameters.AddWithValue("@FECHAVCTO", detpaganza.Rows(I).Item("vencimiento"))
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            Next

            sql = ""
            ' Order links get their codes from codigo, which is embedded in the statement text and
            ' increased by 1 after each insert. Two orders with a starting code of 42 get 42 and
            ' 43.
            sql = "DELETE FROM COMPRASORDENCOMPRA WHERE CODCOMPRA = " & cod_compra
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            For I = 0 To detOrdenCompra.Rows.Count - 1
                sql = ""
                sql = "INSERT INTO COMPRASORDENCOMPRA(CODDETORDEN, CODORDENCOMPRA, CODCOMPRA) " & _
                        "VALUES(" & codigo & ", @CODORDENCOMPRA, " & cod_compra & ")"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODORDENCOMPRA", detOrdenCompra.Rows(I).Item("CODORDENCOMPRA"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                codigo = codigo + 1
            Next

            sql = ""
            ' Expenses keep their own currency and two rates per row. Their rate and amount cells
            ' go through the same dot-and-comma rewrite as the detail lines.
            sql = "DELETE FROM COMPRASGASTOS WHERE CODCOMPRA = " & cod_compra
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            For I = 0 To detGastoCompra.Rows.Count - 1
                Dim coti1, coti2, impor As String
                coti1 = detGastoCompra.Rows(I).Item("COTIZACION1")
                coti1 = coti1.Replace(".", "")
                coti1 = coti1.Replace(",", ".")

                coti2 = detGastoCompra.Rows(I).Item("COTIZACION2")
                coti2 = coti2.Replace(".", "")
                coti2 = coti2.Replace(",", ".")

                impor = detGastoCompra.Rows(I).Item("IMPORTE")
                impor = impor.Replace(".", "")
                impor = impor.Replace(",", ".")
                sql = ""
                sql = "INSERT INTO COMPRASGASTOS(CODCOMPRA, CODGASTO, CODMONEDA, COTIZACION1, " & _
                    "COTIZACION2, IMPORTE) " & _
                    "VALUES(" & cod_compra & ", @CODGASTO, " & _
                    "@CODMONEDA, " & _
                    "@COTIZACION1, @COTIZACION2, @IMPORTE)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODGASTO", detGastoCompra.Rows(I).Item("CODGASTO"))
                cmd.Parameters.AddWithValue("@CODMONEDA", detGastoCompra.Rows(I).Item("CODMONEDA"))
                cmd.Parameters.AddWithValue("@COTIZACION1", coti1)
                cmd.Parameters.AddWithValue("@COTIZACION2", coti2)
                cmd.Parameters.AddWithValue("@IMPORTE", impor)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            sql = ""
            sql = "DELETE FROM COMPRASPORCENPRECIO WHERE CODCOMPRA = " & cod_compra
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            For I = 0 To detPorcentajePrecio.Rows.Count - 1
                porcentaje = detPorcentajePrecio.Rows(I).Item("PORCENTAJE")
                porcentaje = porcentaje.Replace(".", "")
                porcentaje = porcentaje.Replace(",", ".")
                sql = ""
                sql = "INSERT INTO COMPRASPORCENPRECIO(CODCOMPRA, CODTIPOCLIENTE, PORCENTAJERECARGO, " & _
                        "CODUSUARIO, CODEMPRESA, FECGRA) " & _
                        "VALUES(" & cod_compra & ", @CODTIPOCLIENTE, " & _
                        "@PORCENTAJERECARGO, " & codigo_usuario & ", " & codigo_empresa & ", GETDATE())"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODTIPOCLIENTE", detPorcentajePrecio.Rows(I).Item("CODTIPOCLIENTE"))
                cmd.Parameters.AddWithValue("@PORCENTAJERECARGO", porcentaje)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Every pair of detail line and percentage row gets a sale price of cost plus the
            ' percentage, rounded to five decimals. For example, cost 1000 with 12,5 percent gives
            ' 1000 + 125 = 1125. COSTO and PORCENTAJE are converted to Decimal straight from the
            ' cells, so they rely on the current culture's format. With no percentage rows, no
            ' prices change.
            For I = 0 To detalles.Rows.Count - 1
                Dim X As Integer
                For X = 0 To detPorcentajePrecio.Rows.Count - 1
                    Dim costoUnitario As Decimal
                    Dim porcIncre As Decimal
                    Dim precioVenta As String
                    costoUnitario = detalles.Rows(I).Item("COSTO")
                    porcIncre = detPorcentajePrecio.Rows(X).Item("PORCENTAJE")
                    ' precioVenta is a String, so the Decimal is formatted by the current culture
                    ' and then rewritten to dot-decimal text, for example "1125,5" becomes
                    ' "1125.5". This is needed because the price is spliced into the SQL as a
                    ' numeric literal.
                    precioVenta = costoUnitario + Math.Round((costoUnitario * porcIncre) / 100, 5)
                    precioVenta = precioVenta.Replace(".", "")
                    precioVenta = precioVenta.Replace(",", ".")
                    sql = ""
                    ' Upserts one PRECIO row keyed by customer type, branch, product, currency and
                    ' company. An existing price is overwritten; otherwise a row is inserted with
                    ' the company's priority whose ORDEN is '1'. With no such priority,
                    ' CODPRIORIDAD is NULL. With several matches, the SET fails and the
                    ' transaction rolls back.
                    sql = "DECLARE @CODTIPOCLIENTE AS NUMERIC(9), " & _
                                vbTab & "@CODSUCURSAL AS NUMERIC(9), " & _
                                vbTab & "@CODPRODUCTO AS NUMERIC(9), " & _
                                vbTab & "@CODMONEDA AS NUMERIC(9), " & _
                                vbTab & "@CODUSUARIO AS NUMERIC(9), " & _
                                vbTab & "@CODEMPRESA AS NUMERIC(9), " & _
                                vbTab & "@PRECIOVENTA AS NUMERIC(18,5) " & _
                        "SET" & vbTab & "@CODTIPOCLIENTE = @P_CODTIPOCLIENTE " & _
                        "SET" & vbTab & "@CODSUCURSAL" & vbTab & "= @P_CODSUCURSAL " & _
                        "SET" & vbTab & "@CODPRODUCTO" & vbTab & "= @P_CODPRODUCTO " & _
                        "SET" & vbTab & "@CODMONEDA" & vbTab & "= " & codigo_moneda & "  " & _
                        "SET" & vbTab & "@CODUSUARIO" & vbTab & "= " & codigo_usuario & " " & _
                        "SET" & vbTab & "@CODEMPRESA" & vbTab & "= " & codigo_empresa & " " & _
                        "SET" & vbTab & "@PRECIOVENTA" & vbTab & "= " & precioVenta & " " & _
                        "IF EXISTS(SELECT PRECIOVENTA FROM PRECIO  " & _
                                    vbTab & vbTab & "WHERE CODTIPOCLIENTE = @CODTIPOCLIENTE " & _
                                    vbTab & vbTab & "AND CODSUCURSAL = @CODSUCURSAL " & _
                                    vbTab & vbTab & "AND CODPRODUCTO = @CODPRODUCTO " & _
                                    vbTab & vbTab & "AND CODMONEDA = @CODMONEDA " & _
                                    vbTab & vbTab & "AND CODEMPRESA = @CODEMPRESA) " & _
                        vbTab & "BEGIN " & _
                            vbTab & vbTab & "UPDATE PRECIO SET PRECIOVENTA = @PRECIOVENTA " & _
                                    vbTab & vbTab & "WHERE CODTIPOCLIENTE = @CODTIPOCLIENTE " & _
                                    vbTab & vbTab & "AND CODSUCURSAL = @CODSUCURSAL " & _
                                    vbTab & vbTab & "AND CODPRODUCTO = @CODPRODUCTO " & _
                                    vbTab & vbTab & "AND CODMONEDA = @CODMONEDA " & _
                                    vbTab & vbTab & "AND CODEMPRESA = @CODEMPRESA " & _
                        vbTab & "END " & _
                        "ELSE " & _
                        vbTab & "BEGIN " & _
                            vbTab & vbTab & "DECLARE @CODPRIORIDAD AS NUMERIC(9) " & _
                            vbTab & vbTab & "SET @CODPRIORIDAD = (SELECT CODPRIORIDAD FROM PRECIOPRIORIDAD  " & _
                                    vbTab & vbTab & "WHERE ORDEN = '1' AND CODEMPRESA = @CODEMPRESA) " & _
                            " " & _
                            vbTab & vbTab & "INSERT INTO PRECIO(CODTIPOCLIENTE, CODSUCURSAL, CODPRIORIDAD,  " & _
                            vbTab & vbTab & "CODPRODUCTO, CODMONEDA, CODUSUARIO, CODEMPRESA, PRECIOVENTA, FECGRA) " & _
                            vbTab & vbTab & "VALUES(@CODTIPOCLIENTE, @CODSUCURSAL, @CODPRIORIDAD, " & _
                            vbTab & vbTab & "@CODPRODUCTO, @CODMONEDA, @CODUSUARIO, @CODEMPRESA, @PRECIOVENTA, GETDATE()) " & _
                        vbTab & "END"

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    ' Only customer type, branch and product are parameters here; currency, user,
                    ' company and price are literals in the text.
                    cmd.Parameters.AddWithValue("@P_CODTIPOCLIENTE", detPorcentajePrecio.Rows(X).Item("CODTIPOCLIENTE"))
                    cmd.Parameters.AddWithValue("@P_CODSUCURSAL", detalles.Rows(I).Item("CODSUCURSAL"))
                    cmd.Parameters.AddWithValue("@P_CODPRODUCTO", detalles.Rows(I).Item("CODPRODUCTO"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
            Next

            myTrans.Commit()
            resultado = True
        Catch ex As Exception
            'Deshace la transacción.
            Try
                ' The rollback uses the name given at BeginTransaction and undoes every delete,
                ' update and insert made since then.
                myTrans.Rollback("ModificarCompras")

            Catch err As Exception
                ' If the rollback itself fails while the transaction still has a connection, the
                ' method returns False at once without the message box. The Finally still closes
                ' the connection, since VB runs it on Return.
                If Not myTrans.Connection Is Nothing Then
                    resultado = False
                    Return resultado
                End If
            End Try

            ' This is reached after a successful rollback, or after a failed one whose transaction
            ' has no connection. The user sees the original error, not the rollback error.
            MsgBox("Error" & vbCrLf & ex.Message)
            resultado = False
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return resultado

    End Function


End Class
