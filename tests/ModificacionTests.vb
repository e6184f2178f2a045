''' <summary>Modificar and ModificarFormaPagoANTERIOR on a purchase recorded by insertar.</summary>
Public Class ModificacionTests

    ''' <summary>
    ''' Every change is fixed: number "MOD-" plus the code, a Date value rather than a string, one
    ''' instalment of 3.300, order 1, freight 80, only customer type 1, and card 0009.
    ''' </summary>
    Private Shared Function Modificar(codigo As Long, lineas As DataTable) As Boolean
        ' A new Compras, as a screen that opens a saved purchase has: it never ran insertar.
        Return New Compras().Modificar(codigo, 1, 1, 1, 1, 1, 1, "MOD-" & codigo, #12/20/2026#, "1", "1", "0", "3000", "300", "3300", "0", "3000", "R1",
            lineas, Tabla("cuota,vencimiento,importe", {"1", "20/01/2027", "3.300"}), False, 1, 1, 1, Tabla("CODORDENCOMPRA", {"1"}),
            Tabla("CODGASTO,CODMONEDA,COTIZACION1,COTIZACION2,IMPORTE", {"1", "1", "1", "1", "80"}), Tabla("CODTIPOCLIENTE,PORCENTAJE", {"1", "30"}), 0,
            Tabla("CodProducto,NumTpy,Cantidad", {"2", "0009", "1"}))
    End Function

    ''' <summary>
    ''' One line for product 1 at branch 2. Its FactorPromedio "980,25" should come back as
    ''' COSTOPROMEDIO 980.25, and a non-numeric quantity makes the call fail.
    ''' </summary>
    Private Shared Function Linea(cantidad As String) As DataTable
        Return Tabla("Codproducto,CodSucursal,cantidad,costo,costoBruto,UltimoCosto,poriva,FactorPromedio,porcendes",
                     {"1", "2", cantidad, "1.000", "1.000", "1.000", "10", "980,25", "0"})
    End Function

    <Fact>
    Public Sub Modificar_reescribe_la_compra_en_una_transaccion()
        Dim codigo = New DatosCompra().Registrar()
        ' Read before the change: the order link gets a new key, the previous maximum plus 1,
        ' instead of keeping its old row.
        Dim claveAnterior = CDec(Valor("SELECT MAX(CODDETORDEN) FROM COMPRASORDENCOMPRA"))
        ' Zeroing the balance shows that Modificar writes the instalment again, with the full
        ' 3.300.
        Ejecutar("UPDATE FACTURAPAGAR SET SALDOCUOTA = 0 WHERE CODCOMPRA = " & codigo)
        Assert.True(Modificar(codigo, Linea("3")))
        Dim cabecera = New Compras().DsRecorrerDescripcion(codigo, 1).Rows(0)
        Assert.Equal("MOD-" & codigo, cabecera("NUMCOMPRA"))
        Assert.Equal("20/12/2026", cabecera("FECHACOMPRA"))
        Assert.Equal(3300D, CDec(cabecera("TOTALCOMPRA")))
        Dim lineas = New Compras().DsRecorrerDetalle(codigo)
        Assert.Equal(1, lineas.Rows.Count)
        Assert.Equal(980.25D, CDec(lineas.Rows(0)("COSTOPROMEDIO")))
        Assert.Equal(3300D, CDec(Valor("SELECT SALDOCUOTA FROM FACTURAPAGAR WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(claveAnterior + 1, CDec(Valor("SELECT CODDETORDEN FROM COMPRASORDENCOMPRA WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(80D, CDec(Valor("SELECT IMPORTE FROM COMPRASGASTOS WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM COMPRASPORCENPRECIO WHERE CODCOMPRA = " & codigo)))
        Assert.Equal("0009", Valor("SELECT NUMTPY FROM TPY WHERE CODCOMPRA = " & codigo))
        ' Equals the line cost 1.000 raised by the 30 percent markup of type 1 (1000 × 1.30 =
        ' 1300).
        Assert.Equal(1300D, CDec(Valor("SELECT PRECIOVENTA FROM PRECIO WHERE CODPRODUCTO = 1 AND CODSUCURSAL = 2 AND CODTIPOCLIENTE = 1")))
        ' A client culture that writes the month first stores the same purchase date.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-US, which puts the month first, the stored date must still read 20/12/2026.
        ' Plain digits "1000" avoid thousands separators.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Dim lineas2 = Linea("3")
        lineas2.Rows(0)("costo") = "1000"
        Try
            Assert.True(Modificar(codigo, lineas2))
        Finally
            ' Restored in Finally so a failure does not leave later tests on en-US.
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
        Assert.Equal("20/12/2026", New Compras().DsRecorrerDescripcion(codigo, 1).Rows(0)("FECHACOMPRA"))
        Assert.Equal(#12/20/2026#, CDate(Valor("SELECT FECHACOMPRA FROM TPY WHERE CODCOMPRA = " & codigo)))
    End Sub

    <Fact>
    Public Sub Modificar_que_falla_no_cambia_nada()
        Dim d As New DatosCompra
        Dim codigo = d.Registrar()
        ' "tres" makes Modificar throw. The checks below expect the original number, both detail
        ' lines and the three cards 0001 to 0003, so none of its writes may remain.
        Assert.ThrowsAny(Of Exception)(Function() Modificar(codigo, Linea("tres")))
        ' Closes pooled connections so any work the failed call left uncommitted is rolled back
        ' before the reads.
        SqlConnection.ClearAllPools()
        Assert.Equal(d.Numero, Valor("SELECT NUMCOMPRA FROM COMPRAS WHERE CODCOMPRA = " & codigo))
        Assert.Equal(2, CInt(Valor("SELECT COUNT(*) FROM COMPRASDETALLE WHERE CODCOMPRA = " & codigo)))
        Assert.Equal(3, CInt(Valor("SELECT COUNT(*) FROM TPY WHERE CODCOMPRA = " & codigo)))
    End Sub

    ''' <summary>New payments: cash, a cheque whose number is taken, a card payment on a purchase
    ''' without serialized cards, and a withholding.</summary>
    Private Shared Function CambiarPagos(codigo As Long, importe As String, fechaProceso As String) As Boolean
        Dim orden = Valor("SELECT NROORDEN FROM COMPRAS WHERE CODCOMPRA = " & codigo).ToString()
        Dim pagos = Tabla("LIN,CODTIPOPAGO,NUMTIPOPAGO,CODMONEDA,cotizacion1,cotizacion2,importe,CODCONCEPTO,NUMCAJA",
            {1, "1", "EFE", "1", "1", "1", importe, "1", "1"}, {2, "2", "CHE", "1", "1", "1", "700", "0", "0"},
            {3, "3", "TC", "1", "1", "1", "400", "0", "0"}, {4, "5", "RET", "1", "1", "1", "60", "0", "0"})
        pagos.PrimaryKey = {pagos.Columns("LIN")}
        ' Each call builds a separate empty table, so no two arguments share one instance.
        Dim vacia = Function() New DataTable
        ' Cheque number 9000 is occupied by the DEBITOS row the calling test inserts, so the
        ' cheque is expected to move to 9001.
        Return New Compras().ModificarFormaPagoANTERIOR(codigo, 1, 1, 1, 1, 1, 1, "001-001-9", "15/12/2026", "1", "1", "0", "2000", "200", "2200", "0", "2000",
            "R1", New DatosCompra().Detalles, vacia(), "127.0.0.1", 1, 1, 0, vacia(), vacia(), vacia(), pagos,
            Tabla("linea,CodDebito,VENCIMIENTO,CODTIPODEBITO,NUMERO,CODTIPOCHEQUE,CUENTA,CODBANCO,BENEFICIARIO", {2, "0", "10/12/2026", "1", "9000", "1", "123-4", "1", "ANA"}),
            Tabla("linea,CODTARJETA,NUMERO", {3, "1", "5222"}), vacia(),
            Tabla("LINEA,NUMERORET,FECHARET,CODCOMPROBANTERET,TIMBRADORET", {4, "0010010000088", "15/12/2026", "4", "11112222"}),
            "RESPONSABLE UNO", "ADMIN", "30", "60", 0, "999", fechaProceso, " PEREZ", 1, "127.0.0.1", "PDA-9", False, vacia(), vacia(), vacia(), orden)
    End Function

    <Fact>
    Public Sub ModificarFormaPago_reemplaza_los_pagos()
        Dim codigo = New DatosCompra().Registrar()
        Dim debitoAnterior = Valor("SELECT CODDEBITO FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & codigo)
        ' Counted before the change: the equal count afterwards means the cash outflow was
        ' replaced, not added.
        Dim egresos = CInt(Valor("SELECT COUNT(*) FROM CAJAEGRESOS"))
        Ejecutar("INSERT INTO DEBITOS (CODDEBITO, NUMCUENTA, CODBANCO, CODTIPOCHEQUE, NUMBOLETA, CODEMPRESA) VALUES (9000, '123-4', 1, 1, 9000, 1)")
        Assert.True(CambiarPagos(codigo, "1.040", ""))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM DEBITOS WHERE CODDEBITO = " & debitoAnterior)))
        Assert.Equal(egresos, CInt(Valor("SELECT COUNT(*) FROM CAJAEGRESOS")))
        Assert.Equal(1040D, CDec(Valor("SELECT E.IMPORTE FROM COMPRASFORMAPAGO F INNER JOIN CAJAEGRESOS E ON F.CODEGRESO = E.CODEGRESO WHERE F.CODCOMPRA = " & codigo)))
        Dim c As New Compras
        Assert.Equal(4, c.DsRecorrerFormasPago(codigo).Rows.Count)
        Assert.Equal(1040D, CDec(c.DsRecorrerFormasPago(codigo).Rows(0)("IMPORTE")))
        Assert.Equal("9001", c.DsRecorrerCheque(codigo).Rows(0)("NUMERO"))
        Assert.Equal(9001D, CDec(Valor("SELECT ULTIMONUMERO FROM CHEQUERA WHERE NUMCUENTA = '123-4'")))
        Assert.Equal("5222", c.DsRecorrerTarjeta(codigo).Rows(0)("NUMERO"))
        Assert.Equal(0, c.DsRecorrerNotaCredito(codigo).Rows.Count)
        Assert.Equal("11112222", c.DsRecorrerRetencion(codigo).Rows(0)("TIMBRADORET"))
        Dim cabecera = c.DsRecorrerDescripcion(codigo, 1).Rows(0)
        ' An empty process date leaves the stored 15/12/2026 in place.
        Assert.Equal("15/12/2026", cabecera("FECHAPROCESO"))
        Assert.Equal("PDA-9", cabecera("NUMEROTOL"))
        ' Frees number 9000 so later tests on the shared database do not find it taken.
        Ejecutar("DELETE FROM DEBITOS WHERE CODDEBITO = 9000")
    End Sub

    <Fact>
    Public Sub ModificarFormaPago_reduce_el_debito_compartido_con_otras_ordenes()
        Dim codigo = New DatosCompra().Registrar()
        Dim debito = Valor("SELECT CODDEBITO FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & codigo)
        ' The added 1000 stands for other orders on the same debit. After the change, only this
        ' purchase's part is removed, leaving 1000.
        Ejecutar("UPDATE DEBITOS SET IMPORTE = IMPORTE + 1000 WHERE CODDEBITO = " & debito)
        Assert.True(CambiarPagos(codigo, "1.040", "16/12/2026"))
        Assert.Equal(1000D, CDec(Valor("SELECT IMPORTE FROM DEBITOS WHERE CODDEBITO = " & debito)))
        Assert.Equal("16/12/2026", New Compras().DsRecorrerDescripcion(codigo, 1).Rows(0)("FECHAPROCESO"))
    End Sub

    <Fact>
    Public Sub ModificarFormaPago_que_falla_no_cambia_nada()
        Dim codigo = New DatosCompra().Registrar()
        ' "mil" is not a number, so the call throws. The purchase must keep its five payment lines
        ' and its one cheque.
        Assert.ThrowsAny(Of Exception)(Function() CambiarPagos(codigo, "mil", ""))
        SqlConnection.ClearAllPools()
        Assert.Equal(5, New Compras().DsRecorrerFormasPago(codigo).Rows.Count)
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM COMPRASCHEQUESEMITIDOS WHERE CODCOMPRA = " & codigo)))
    End Sub
End Class
