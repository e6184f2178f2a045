' Loads the stored parts of one purchase into DataTables held by the Compras class: item lines (or
' purchase-order lines), payment forms, cheques, cards, credit notes, withholdings and
' expense-account lines. Each method opens the shared connection, clears its target table, builds
' a SELECT with the code joined into the WHERE clause, fills the table through a new
' SqlDataAdapter, shows any error in a message box and closes the connection in Finally. The sql,
' cmd, da and table fields are shared by all these calls, and each method returns the field
' itself, so a later call of the same method clears rows a caller still holds.
Imports System.Data.SqlClient

Partial Public Class Compras

    ''' <summary>
    ''' With tipo 0, codigo is a purchase code and rows come from COMPRASDETALLE. Any other value
    ''' treats codigo as a purchase-order code and reads ORDENCOMPRADETALLE, renaming its columns to
    ''' the same aliases (CANTIDAD to CANTIDADCOMPRA, COSTO to both COSTOUNITARIO and COSTOBRUTO) so
    ''' an order loads in the same shape as a purchase.
    ''' </summary>
    Public Function DsRecorrerDetalle(ByVal codigo As Long, Optional ByVal tipo As Integer = 0) As DataTable
        ser.Abrir(sqlc)
        ' Rows.Clear keeps the columns, so after a tipo 0 load a tipo 1 load leaves columns such
        ' as LOTE or PRECIOMAY in place, holding nulls.
        dtDetalle.Rows.Clear()
        sql = ""
        If tipo = 0 Then
            ' ISNULL makes missing numbers 0 and missing text ''. FECHAVCTO is formatted with
            ' style 103 (dd/mm/yyyy), or '' when null. The inner joins drop any line whose
            ' product, branch or VAT code has no match, and LINEANUMERO keeps lines in their
            ' stored order.
            sql = "SELECT C.CODCOMPRA, C.CODPRODUCTO, C.CANTIDADCOMPRA, " & _
                  "ISNULL(C.COSTOPROMEDIO,0) AS COSTOPROMEDIO, C.IVA, C.FECGRA, C.COSTOUNITARIO, C.COSTOBRUTO, I.COHEFICIENTE, " & _
                  "ISNULL(C.COSTOPROMEDIOMAESTRO,0) AS COSTOPROMEDIOMAESTRO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
                  "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, P.CODLINEA, ISNULL(C.PRECIOMAY, 0) AS PRECIOMAY, " & _
                  "ISNULL(C.PRECIOMIN, 0) AS PRECIOMIN, C.ACTUALIZARSTOCK, ISNULL(C.[DESC], 0) AS PORCENDES,  C.CODSUCURSAL, " & _
                  "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                  "isnull(CONVERT(VARCHAR(10), c.fechavcto, 103), '') as FECHAVCTO, ISNULL(c.lote, '') as lote " & _
                  "FROM COMPRASDETALLE C INNER JOIN PRODUCTOS P ON C.CODPRODUCTO = P.CODPRODUCTO  " & _
                  "INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
                  "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
                  "WHERE C.CODCOMPRA = " & codigo & " " & _
                  "ORDER BY C.LINEANUMERO "
        Else
            ' An order has no saved average cost, so both COSTOPROMEDIO and COSTOPROMEDIOMAESTRO
            ' take the product master's COSTOPP. COTIZACION and MONEDAORDEN appear only in this
            ' branch.
            sql = "SELECT D.CODPRODUCTO, D.CANTIDAD AS CANTIDADCOMPRA, ISNULL(P.COSTOPP,0) AS COSTOPROMEDIO, " & _
                  "D.PORCENTAJEIVA AS IVA, D.COSTO AS COSTOUNITARIO, O.COTIZACION1 AS COTIZACION, " & _
                  "O.CODMONEDA AS MONEDAORDEN, " & _
                  "D.COSTO AS COSTOBRUTO, I.COHEFICIENTE, " & _
                  " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
                  "P.CODMONEDA, P.CODIVA, P.CODLINEA, ISNULL(P.COSTOPP,0) AS COSTOPROMEDIOMAESTRO FROM ORDENCOMPRA O " & _
                  "INNER JOIN ORDENCOMPRADETALLE D ON O.CODORDENCOMPRA = D.CODORDENCOMPRA " & _
                  "INNER JOIN PRODUCTOS P ON D.CODPRODUCTO = P.CODPRODUCTO " & _
                  "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
                  "WHERE O.CODORDENCOMPRA = " & codigo & " " & _
                  "ORDER BY D.LINEANUMERO "
        End If
        ' A query error is shown and leaves the table empty, because its rows were cleared before
        ' the fill.
        Try
            ' Only the connection and text of the shared command are reset; the command object is
            ' reused.
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' Fill appends one row per matching line. A purchase with three lines whose products
            ' all exist yields three rows.
            da.Fill(dtDetalle)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' Runs after a failed fill as well, so the shared connection is closed in both cases.
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

    Public Function DsRecorrerFormasPago(ByVal CodigoCompra As Long) As DataTable
        ser.Abrir(sqlc)
        dtFormaPago.Rows.Clear()
        sql = ""
        ' The left joins keep payments that have no cash withdrawal. Those rows get CODCONCEPTO 0,
        ' NUMCAJA '0' and empty text for the concept and cash-box names. The inner joins drop
        ' payments whose type or currency code is unknown.
        sql = " SELECT CFP.CODPAGO AS LIN, CFP.CODTIPOPAGO AS CODTIPOPAGO, " & _
              " RTRIM(TP.NUMTIPOPAGO) AS NUMTIPOPAGO, " & _
              " CFP.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
              " CFP.IMPORTE AS IMPORTE, CFP.COTIZACION1 AS COTIZACION1, CFP.COTIZACION2 AS COTIZACION2, " & _
              " ISNULL(CE.CODTIPOEGRESO, 0) AS CODCONCEPTO, RTRIM(ISNULL(TE.NUMTIPOEGRESO, '')) AS NUMCONCEPTO, " & _
              " RTRIM(ISNULL(TE.DESTIPOEGRESO, '')) AS DESCONCEPTO, ISNULL(RTRIM(CE.CODEGRESO),'') AS NUMEROEGRESO, " & _
              " ISNULL(CE.NUMCAJA,'0') AS NUMCAJA , RTRIM(ISNULL(CA.NUMEROCAJA, '')) AS NUMEROCAJA " & _
              " FROM COMPRASFORMAPAGO CFP INNER JOIN TIPOPAGO TP ON CFP.CODTIPOPAGO = TP.CODTIPOPAGO " & _
              " INNER JOIN MONEDA M ON CFP.CODMONEDA = M.CODMONEDA " & _
              " LEFT OUTER JOIN CAJAEGRESOS CE ON CFP.CODEGRESO = CE.CODEGRESO " & _
              " LEFT OUTER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " & _
              " LEFT OUTER JOIN CAJA CA ON CE.NUMCAJA = CA.NUMCAJA " & _
              " WHERE CFP.CODCOMPRA = " & CodigoCompra & _
              " ORDER BY LIN "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtFormaPago)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtFormaPago
    End Function

    Public Function DsRecorrerCheque(ByVal CodigoCompra As Long) As DataTable
        ser.Abrir(sqlc)
        dtCheque.Rows.Clear()
        sql = ""
        ' LINEA holds CODPAGO, the same column that DsRecorrerFormasPago exposes as LIN. Each
        ' cheque needs a matching row in DEBITOS, BANCO, TIPODEBITO and TIPOCHEQUE to be returned.
        ' VENCIMIENTO is the due date as dd/mm/yyyy text.
        sql = "SELECT C.CODPAGO AS LINEA, D.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
              "RTRIM(B.DESBANCO) AS BANCO, RTRIM(D.NUMBOLETA) AS NUMERO, " & _
              "RTRIM(D.NUMCUENTA) AS CUENTA, " & _
              "TD.CODTIPODEBITO AS CODTIPODEBITO, RTRIM(TD.NUMTIPODEBITO) AS NUMTIPODEBITO, " & _
              "RTRIM(TD.DESTIPODEBITO) AS DESTIPODEBITO, " & _
              "TC.CODTIPOCHEQUE AS CODTIPOCHEQUE, RTRIM(TC.NUMTIPOCHEQUE) AS NUMTIPOCHEQUE, " & _
              "RTRIM(TC.DESTIPOCHEQUE) AS DESTIPOCHEQUE, RTRIM(D.NOMBREBENE) AS BENEFICIARIO, " & _
              "CONVERT(VARCHAR(10), D.FECHAVENCIMIENTO, 103) AS VENCIMIENTO, D.CODDEBITO " & _
              "FROM COMPRASCHEQUESEMITIDOS C INNER JOIN DEBITOS D ON C.CODDEBITO = D.CODDEBITO " & _
              "INNER JOIN BANCO B ON D.CODBANCO = B.CODBANCO " & _
              "INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
              "INNER JOIN TIPOCHEQUE TC ON D.CODTIPOCHEQUE = TC.CODTIPOCHEQUE " & _
              "WHERE C.CODCOMPRA = " & CodigoCompra & " " & _
              "ORDER BY CODPAGO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCheque)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCheque
    End Function

    Public Function DsRecorrerTarjeta(ByVal CodigoCompra As Long) As DataTable
        ser.Abrir(sqlc)
        dtTarjeta.Rows.Clear()
        sql = ""
        ' A card payment whose CODTARJETA has no TIPOTARJETA row is left out by the inner join.
        sql = "SELECT CT.CODPAGO AS LINEA, CT.CODTARJETA AS CODTARJETA, " & _
              "RTRIM(T.DESTARJETA) AS TIPOTARJETA, RTRIM(CT.NUMTARJETA) AS NUMERO " & _
              " FROM COMPRASTARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & _
              "WHERE CT.CODCOMPRA = " & CodigoCompra & " " & _
              "ORDER BY CODPAGO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtTarjeta)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtTarjeta
    End Function

    Public Function DsRecorrerNotaCredito(ByVal CodigoCompra As Long) As DataTable
        ser.Abrir(sqlc)
        dtNotaCredito.Rows.Clear()
        sql = ""
        ' There is no join here, so every credit-note row stored for the purchase is returned.
        sql = "SELECT NC.CODPAGO AS LINEA, NC.NUMNOTACREDITO AS NUMERO " & _
              "FROM COMPRASNOTACREDITO NC " & _
              "WHERE NC.CODCOMPRA = " & CodigoCompra & " " & _
              "ORDER BY CODPAGO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtNotaCredito)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtNotaCredito
    End Function

    Public Function DsRecorrerRetencion(ByVal CodigoCompra As Long) As DataTable
        ser.Abrir(sqlc)
        dtRetencion.Rows.Clear()
        sql = ""
        sql = " SELECT CR.CODPAGO AS LINEA, " & _
              " TC.CODCOMPROBANTE AS CODCOMPROBANTERET, " & _
              " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTERET, " & _
              " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTERET, " & _
              " CR.CODRETEN AS CODIGORET, " & _
              " RTRIM(PR.NUMRETEN) AS NUMERORET, " & _
              " CONVERT(VARCHAR(10),PR.FECHA,103) AS FECHARET, " & _
              " /*Ramiro 09-10-2013*/ " & _
              " RTRIM(ISNULL(PR.NROTIMBRADO,0)) AS TIMBRADORET " & _
              " /*###*/ " & _
              " FROM COMPRASRETENCION CR " & _
              " INNER JOIN PAGORETENCION PR ON PR.CODRETEN = CR.CODRETEN " & _
              " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = PR.CODCOMPROBANTE " & _
              " WHERE CR.CODCOMPRA = " & CodigoCompra & "  " & _
              " ORDER BY CODPAGO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtRetencion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtRetencion
    End Function

    Public Function DsRecorrerDetalleTipoGasto(ByVal CodCompra As Long) As DataTable
        ' This replaces the shared dtDetalle with a new table. A later DsRecorrerDetalle fills
        ' this new table, while a caller holding the old one keeps its rows.
        dtDetalle = New DataTable("DETALLE")
        Dim serTipoGasto As New BD.ABD
        ' This method opens its own BD.ABD instance instead of ser. It still stores the connection
        ' in the shared sqlc field, which the other methods pass to ser.Abrir.
        sqlc = serTipoGasto.Abrir
        sql = ""
        ' There is no ORDER BY, so row order is up to the server. DESMOVIMIENTO is 'DEBE' only
        ' when TIPOMOVIMIENTO is 0. Any other value, including NULL, gives 'HABER', because NULL =
        ' 0 is not true. Missing branch, expense-type or cost-centre links return 0 or ''.
        sql = " SELECT CG.CODCOMPRA AS CODCOMPRA, " & _
              " ISNULL(CG.CODSUCURSAL,0) AS CODSUCURSAL, CG.CODLINEA AS CODLINEA, " & _
              " CG.IMPORTEEXENTA AS IMPORTEEXENTA, CG.IMPORTEGRAVADA AS IMPORTEGRAVADA, " & _
              " PL.CODPLANCUENTA AS CODPLANCUENTA, PL.NUMPLANCUENTA AS NUMPLANCUENTA, " & _
              " RTRIM(PL.DESPLANCUENTA) AS DESPLANCUENTA, " & _
              " ISNULL(TG.CODTIPOGASTODET, 0) AS CODTIPOGASTO, " & _
              " ISNULL(RTRIM(TG.NUMTIPOGASTODET),'') AS NUMTIPOGASTO, " & _
              " ISNULL(RTRIM(S.NUMSUCURSAL),'') AS NUMSUCURSAL, ISNULL(TG.DESTIPOGASTODET, '') AS DESTIPOGASTO, " & _
              "CG.TIPOMOVIMIENTO AS MOVIMIENTO, " & _
              " CASE WHEN CG.TIPOMOVIMIENTO = 0 THEN 'DEBE' ELSE 'HABER' END AS DESMOVIMIENTO, " & _
              " ISNULL(CG.CODCENTRO, 0) AS CODCENTRO, ISNULL(RTRIM(CC.NUMCENTRO),'') AS NUMCENTRO, " & _
              " ISNULL(RTRIM(CC.DESCENTRO),'') AS DESCENTRO " & _
              " FROM COMPRASTIPOGASTO CG " & _
              " INNER JOIN PLANCUENTAS PL ON CG.CODPLANCUENTA = PL.CODPLANCUENTA " & _
              " LEFT OUTER JOIN SUCURSAL S  ON CG.CODSUCURSAL = S.CODSUCURSAL " & _
              " LEFT OUTER JOIN TIPOGASTODET TG ON CG.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
              " LEFT OUTER JOIN CENTROCOSTO CC ON CG.CODCENTRO = CC.CODCENTRO " & _
              " WHERE CG.CODCOMPRA = " & CodCompra & " "
        Try
            ' A new command replaces the shared cmd field, bound to the connection opened above.
            cmd = New SqlCommand(sql, sqlc)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            ' The connection is closed through the same instance that opened it.
            serTipoGasto.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function

End Class
