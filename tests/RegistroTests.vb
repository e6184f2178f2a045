''' <summary>A purchase recorded by insertar, then read back by each method.</summary>
Public Class RegistroTests

    ''' <summary>
    ''' Registrar inserts a new purchase and returns its CODCOMPRA. The expected figures, such as
    ''' two detail lines and costs of 1000 and 950.5 for product 1, come from the data DatosCompra
    ''' registers.
    ''' </summary>
    <Fact>
    Public Sub Insertar_graba_cabecera_lineas_stock_pagos_y_auditoria()
        Dim d As New DatosCompra
        Dim codigo = d.Registrar()
        Assert.True(codigo > 0)
        Assert.Equal(2, CInt(Valor("SELECT COUNT(*) FROM COMPRASDETALLE WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1000D, CDec(Valor("SELECT ULTIMOCOSTO FROM PRODUCTOS WHERE CODPRODUCTO = 1")))
        Assert.Equal(950.5D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS WHERE CODPRODUCTO = 1")))
        ' Stock is read after the first purchase and again after a second Registrar with the same
        ' data. The difference, 1.5, is what one purchase adds for product 2 in branch 2, whatever
        ' earlier tests left in the table.
        Dim stock = CDec(Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 2 AND CODSUCURSAL = 2"))
        d.Registrar()
        Assert.Equal(stock + 1.5D, CDec(Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 2 AND CODSUCURSAL = 2")))
        ' Card range 0001-0003: three cards with their leading zeros, one range row.
        Assert.Equal("0001,0002,0003", String.Join(",", From r As DataRow In Leer("SELECT NUMTPY FROM TPY WHERE CODCOMPRA = " & codigo & " ORDER BY NUMTPY").Rows Select r(0)))
        ' TPYSTOCK gets one row per card in the range 0001-0003, so three rows.
        Assert.Equal(3, CInt(Valor("SELECT COUNT(*) FROM TPYSTOCK WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM SIMCCARDSTOCK WHERE CODCOMPRA = " & codigo)))
        ' Sale prices: inserted by the first purchase, updated by the second.
        Assert.Equal(1300D, CDec(Valor("SELECT PRECIOVENTA FROM PRECIO WHERE CODPRODUCTO = 1 AND CODTIPOCLIENTE = 1")))
        Assert.Equal(7D, CDec(Valor("SELECT CODPRIORIDAD FROM PRECIO WHERE CODPRODUCTO = 1 AND CODTIPOCLIENTE = 2")))
        ' After two purchases there is still exactly one price row for client type 2, so the
        ' second purchase updated that row instead of inserting another.
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM PRECIO WHERE CODPRODUCTO = 1 AND CODTIPOCLIENTE = 2")))
        ' Cash payment linked to its egress; order payment; withholding counter; audit.
        Assert.Equal(1000D, CDec(Valor("SELECT E.IMPORTE FROM COMPRASFORMAPAGO F INNER JOIN CAJAEGRESOS E ON F.CODEGRESO = E.CODEGRESO WHERE F.CODCOMPRA = " & codigo)))
        ' The order payment is reached through the NROORDEN stored on the purchase header, not
        ' through CODCOMPRA.
        Assert.Equal(2200D, CDec(Valor("SELECT O.IMPORTE FROM ORDENPAGO O INNER JOIN COMPRAS C ON C.NROORDEN = O.NROORDEN WHERE C.CODCOMPRA = " & codigo)))
        ' The counter is compared as text, so the seven-digit zero padding is part of what is
        ' checked.
        Assert.Equal("0000077", Valor("SELECT ULTIMO FROM DETPC WHERE CODCOMPROBANTE = 4"))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM PAGORETENFACTURA WHERE CODCOMPRA = " & codigo)))
        ' The check is at least one rather than exactly one, because this test registers the same
        ' Numero twice.
        Assert.True(CInt(Valor("SELECT COUNT(*) FROM AUDITORIA WHERE MODULO = 'Compras' AND NUMERO = '" & d.Numero & " '")) >= 1)
    End Sub

    <Fact>
    Public Sub Insertar_numera_el_cheque_despues_de_los_usados_y_mueve_la_chequera()
        Dim d As New DatosCompra
        Dim primero = d.Registrar()
        Dim segundo = d.Registrar()
        Dim numeros = Leer("SELECT D.NUMBOLETA FROM COMPRASCHEQUESEMITIDOS C INNER JOIN DEBITOS D ON C.CODDEBITO = D.CODDEBITO WHERE C.CODCOMPRA IN (" & primero & ", " & segundo & ") ORDER BY C.CODCOMPRA")
        ' ORDER BY CODCOMPRA puts the first purchase's cheque in row 0. If it got number 100, the
        ' second must be 101.
        Assert.Equal(CDec(numeros.Rows(0)(0)) + 1, CDec(numeros.Rows(1)(0)))
        ' The chequebook's last number must equal the number of the newest cheque, 101 in the
        ' example above.
        Assert.Equal(CDec(numeros.Rows(1)(0)), CDec(Valor("SELECT ULTIMONUMERO FROM CHEQUERA WHERE NUMCUENTA = '123-4'")))
    End Sub

    <Fact>
    Public Sub Insertar_con_orden_de_pago_dada_descuenta_su_saldo()
        Dim d As New DatosCompra
        ' The first Registrar runs with no order number set, and the order it ends up linked to is
        ' read back from its header.
        Dim orden = CLng(Valor("SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & d.Registrar()))
        ' The balance is read before the second purchase, so the check at the end measures only
        ' that purchase.
        Dim saldo = CDec(Valor("SELECT SALDO FROM ORDENPAGO WHERE NROORDEN = " & orden))
        ' Setting NroOrdenPago, as text, makes the next Registrar link to this existing order.
        d.NroOrdenPago = orden.ToString()
        Dim codigo = d.Registrar()
        Assert.Equal(orden, CLng(Valor("SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & codigo)))
        ' The balance drops by the purchase's 2200: for example, 3000 becomes 800.
        Assert.Equal(saldo - 2200D, CDec(Valor("SELECT SALDO FROM ORDENPAGO WHERE NROORDEN = " & orden)))
        ' The second purchase's issued cheque is also tied to the same order through
        ' ORDENPAGOCHEQUE.
        Assert.Equal(orden, CLng(Valor("SELECT O.NROORDEN FROM ORDENPAGOCHEQUE O INNER JOIN COMPRASCHEQUESEMITIDOS C ON O.CODDEBITO = C.CODDEBITO WHERE C.CODCOMPRA = " & codigo)))
    End Sub

    <Fact>
    Public Sub Insertar_que_falla_no_deja_nada()
        Dim d As New DatosCompra
        ' A number built from Ticks is unique, so the count on COMPRAS below can only see rows
        ' from this attempt.
        d.Numero = "FALLA-" & Now.Ticks
        ' A non-numeric instalment amount in the second row makes Registrar throw.
        d.Cuotas.Rows(1)("importe") = "no es un numero"
        Assert.ThrowsAny(Of Exception)(Function() d.Registrar())
        ' Dropping pooled connections makes the checks below open new connections instead of
        ' reusing one left by the failed call.
        SqlConnection.ClearAllPools()
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM COMPRAS WHERE NUMCOMPRA = '" & d.Numero & "'")))
        ' Any detail row whose header does not exist would mean the lines survived without their
        ' purchase.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM COMPRASDETALLE WHERE CODCOMPRA NOT IN (SELECT CODCOMPRA FROM COMPRAS)")))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_lista_las_compras_abiertas_de_la_empresa()
        Dim codigo = New DatosCompra().Registrar()
        ' This assumes the previous purchase has the code just below this one. Setting its ESTADO
        ' to 1 must remove it from the list.
        Ejecutar("UPDATE COMPRAS SET ESTADO = 1 WHERE CODCOMPRA = " & (codigo - 1))
        Dim codigos = From r As DataRow In New Compras().DsRecorrerCodigo(1).Rows Select CLng(r("CODCOMPRA"))
        Assert.Contains(codigo, codigos)
        Assert.DoesNotContain(codigo - 1, codigos)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_devuelve_la_cabecera_con_descripciones()
        Dim d As New DatosCompra
        ' The second argument, 1, is passed through as given. Dates in the result come back as
        ' dd/MM/yyyy text.
        Dim fila = New Compras().DsRecorrerDescripcion(d.Registrar(), 1).Rows(0)
        Assert.Equal("15/12/2026", fila("FECHACOMPRA"))
        Assert.Equal("PEREZ JUAN", fila("NOMBREPROVEEDOR"))
        Assert.Equal("FACTURA CREDITO", fila("DESCOMPROBANTE"))
        Assert.Equal("ADMIN", fila("USUARIO"))
        Assert.Equal(2200D, CDec(fila("IMPORTEORDENPAGO")))
        Assert.Equal(d.Numero, fila("NUMCOMPRA"))
        ' Column order is checked too: CODCOMPRA must be the first column.
        Assert.Equal("CODCOMPRA", fila.Table.Columns(0).ColumnName)
    End Sub

    <Fact>
    Public Sub DsRecorrerDetalle_y_drDetalle_leen_compra_u_orden()
        Dim codigo = New DatosCompra().Registrar()
        Dim c As New Compras
        Dim lineas = c.DsRecorrerDetalle(codigo)
        Assert.Equal({"TORNILLO", "TUERCA"}, From r As DataRow In lineas.Rows Select CStr(r("DESPRODUCTO")))
        ' The branch number comes back as zero-padded text.
        Assert.Equal("02", lineas.Rows(1)("NUMSUCURSAL"))
        Assert.Equal(1.5D, CDec(lineas.Rows(1)("CANTIDADCOMPRA")))
        ' The two-argument overload reads other data. For (1, 1), the data in the database gives a
        ' gross cost of 900 and a rate of 7300.
        Dim orden = c.DsRecorrerDetalle(1, 1)
        Assert.Equal(900D, CDec(orden.Rows(0)("COSTOBRUTO")))
        Assert.Equal(7300D, CDec(orden.Rows(0)("COTIZACION")))
        Dim dr = c.drDetalle(codigo)
        Assert.True(dr.Read())
        Assert.Equal(950.5D, CDec(dr("COSTOPROMEDIO")))
        ' An empty due date comes back as an empty string, not DBNull.
        Assert.Equal("", dr("FECHAVCTO"))
        dr = c.drDetalle(1, 1)
        Assert.True(dr.Read())
        Assert.Equal(4D, CDec(dr("CANTIDADCOMPRA")))
        dr.Close()
        ' A failing query is reported (headless, MsgBox throws), not returned as a purchase without lines.
        Ejecutar("DROP TABLE IVA")
        Try
            Assert.ThrowsAny(Of Exception)(Function() c.DsRecorrerDetalle(codigo))
        Finally
            ' The regex takes the IVA CREATE TABLE statement from the script up to the end of its
            ' line, since . does not match a newline. The one IVA row is then reinserted. Finally
            ' restores the table even when the assertion fails, so later tests still find it.
            Ejecutar(Regex.Match(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TaldaRia.sql")), "CREATE TABLE IVA .*").Value &
                     " INSERT INTO IVA VALUES (1, '10', 'IVA 10', 10, 11, 1)")
        End Try
    End Sub

    <Fact>
    Public Sub Lectores_de_ordenes_gastos_recargos_y_cuotas()
        Dim codigo = New DatosCompra().Registrar()
        Dim c As New Compras
        Dim dr = c.drOrdenCompra(codigo)
        Assert.True(dr.Read())
        Assert.Equal("OC-0001", dr("NUMORDENCOMPRA"))
        dr = c.drGastoCompra(codigo)
        Assert.True(dr.Read())
        Assert.Equal("FLETE", dr("DESGASTO"))
        Assert.Equal(50D, CDec(dr("IMPORTE")))
        dr = c.drPorcentajePrecio(codigo)
        Assert.True(dr.Read())
        Assert.Equal("MAYORISTA", dr("DESTIPOCLIENTE"))
        dr = c.drfacpag(codigo)
        Assert.True(dr.Read())
        ' The first instalment row has its due date as a real date, not text, with an amount of
        ' 1100.
        Assert.Equal(#1/15/2027#, CDate(dr("VENCIMIENTO")))
        Assert.Equal(1100D, CDec(dr("IMPORTE")))
        ' Only the last reader is closed explicitly.
        dr.Close()
    End Sub

    <Fact>
    Public Sub Lectores_de_formas_de_pago()
        Dim codigo = New DatosCompra().Registrar()
        Dim c As New Compras
        Dim pagos = c.DsRecorrerFormasPago(codigo)
        ' One purchase yields five payment rows, and the first is the cash payment from CAJA 1.
        Assert.Equal(5, pagos.Rows.Count)
        Assert.Equal("CAJA 1", pagos.Rows(0)("NUMEROCAJA"))
        ' A missing concept number comes back as an empty string.
        Assert.Equal("", pagos.Rows(1)("NUMCONCEPTO"))
        Dim cheque = c.DsRecorrerCheque(codigo).Rows(0)
        Assert.Equal("20/12/2026", cheque("VENCIMIENTO"))
        Assert.Equal("JUAN PEREZ", cheque("BENEFICIARIO"))
        Assert.Equal("4111", c.DsRecorrerTarjeta(codigo).Rows(0)("NUMERO"))
        ' The credit note number is numeric, unlike the card number, which comes back as the text
        ' "4111".
        Assert.Equal(55D, CDec(c.DsRecorrerNotaCredito(codigo).Rows(0)("NUMERO")))
        Dim retencion = c.DsRecorrerRetencion(codigo).Rows(0)
        Assert.Equal("12345678", retencion("TIMBRADORET"))
        Assert.Equal("15/12/2026", retencion("FECHARET"))
    End Sub

    <Fact>
    Public Sub Lectores_de_tarjetas_equipos_simcards_y_rangos()
        Dim codigo = New DatosCompra().Registrar()
        Dim c As New Compras
        ' The three cards are the ones generated from the range 0001-0003, whose bounds are
        ' checked below as text with their leading zeros.
        Assert.Equal(3, c.CargarTarjetas(codigo).Rows.Count)
        Assert.Equal("ESN-77", c.CargarDsn(codigo).Rows(0)("ESN"))
        Assert.Equal("0981555", c.CargarSimCard(codigo).Rows(0)("NUMSIMCARD"))
        Dim rango = c.CargarRangosGenerados(codigo).Rows(0)
        Assert.Equal("0001", rango("RANGO1"))
        Assert.Equal("0003", rango("RANGO2"))
    End Sub

    <Fact>
    Public Sub Productos_Datos_trae_descripciones_y_stock()
        Dim d As New DatosCompra
        d.Registrar()
        ' The expected stock is the total over all branches, read after registering, and it must
        ' equal STOCKACTUAL.
        Dim stock = CDec(Valor("SELECT SUM(CANTIDAD) FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 1"))
        Dim fila = New Compras().Productos_Datos(1, 1).Rows(0)
        Assert.Equal("FERRETERIA", fila("DESFAMILIA"))
        Assert.Equal("BULONERIA", fila("DESLINEA"))
        Assert.Equal("IVA 10", fila("DESIVA"))
        Assert.Equal("UNIDAD", fila("DESMEDIDA"))
        Assert.Equal("ACTIVO", fila("DESESTADOPRODUCTO"))
        Assert.Equal(5D, CDec(fila("PORCENTAJEDESCUENTO")))
        Assert.Equal("COSTO DE VENTAS", fila("DESCTACOSTO"))
        Assert.Equal(stock, CDec(fila("STOCKACTUAL")))
        ' Product 2 has no merchandise account description, so it comes back as an empty string.
        Assert.Equal("", New Compras().Productos_Datos(2, 1).Rows(0)("DESCTAMER"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDetalleTipoGasto_lee_las_lineas_de_gasto()
        Dim codigo = New DatosCompra().Registrar()
        ' Two expense lines are inserted directly. The second leaves several columns NULL to test
        ' how the reader fills them.
        Ejecutar("INSERT INTO COMPRASTIPOGASTO VALUES (" & codigo & ", 1, 1, 1, 1, 1, 0, 500, 0) INSERT INTO COMPRASTIPOGASTO VALUES (" & codigo & ", NULL, 1, 2, NULL, NULL, 10, 0, 1)")
        ' Sorting by CODPLANCUENTA fixes which row is at index 0, whatever order the query
        ' returns.
        Dim filas = New Compras().DsRecorrerDetalleTipoGasto(codigo).Select("", "CODPLANCUENTA")
        Assert.Equal("DEBE", filas(0)("DESMOVIMIENTO"))
        Assert.Equal("CENTRO UNO", filas(0)("DESCENTRO"))
        Assert.Equal("HABER", filas(1)("DESMOVIMIENTO"))
        ' A NULL branch comes back as 0 and a NULL expense-type number as an empty string.
        Assert.Equal(0D, CDec(filas(1)("CODSUCURSAL")))
        Assert.Equal("", filas(1)("NUMTIPOGASTO"))
    End Sub

    <Fact>
    Public Sub DsAcumuladoFacturasContado_suma_el_mes_de_contado_del_proveedor()
        ' All purchases here are for supplier 2. They are dated 10/03 and 20/03 in the default
        ' currency, 20/03 and 28/02 in currency 2, and 12/03 in currency 2 with Modalidad 1.
        Dim d As New DatosCompra With {.Proveedor = 2, .Fecha = "10/03/2026"}
        Dim primera = d.Registrar()
        d.Fecha = "20/03/2026"
        d.Registrar()
        d.Moneda = 2
        d.Registrar()
        d.Fecha = "28/02/2026"
        d.Registrar()
        d.Fecha = "12/03/2026"
        d.Modalidad = 1
        Dim credito = d.Registrar()
        ' Up to 25/03, currency 1 gives 4000 from the two March purchases in it, and the other
        ' currency gives 2000 from the 20/03 one. The February purchase and the one passed as the
        ' last argument are not counted.
        Dim fila = New Compras().DsAcumuladoFacturasContado(2, "25/03/2026", 1, credito).Rows(0)
        Assert.Equal(4000D, CDec(fila("TOTALGRAVADAMONEDACOMPRA")))
        Assert.Equal(2000D, CDec(fila("TOTALGRAVADAOTRAMONEDA")))
        ' With a cutoff of 15/03, nothing in currency 1 is left. The 20/03 purchase falls after
        ' the cutoff, and the first purchase, passed as the last argument, is not counted.
        fila = New Compras().DsAcumuladoFacturasContado(2, "15/03/2026", 1, primera).Rows(0)
        Assert.Equal(0D, CDec(fila("TOTALGRAVADAMONEDACOMPRA")))
    End Sub
End Class
