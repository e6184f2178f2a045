' Loads a company's purchase data from SQL Server: the open purchase codes, one purchase header
' with its lookup texts, the detail lines of a purchase or a purchase order, linked orders,
' expenses, price surcharges, instalments, product master data, and the card, ESN, SIM card and
' range rows of a purchase. Every method builds its SQL by concatenating its numeric arguments
' into the text and points the shared cmd at sqlc, reusing the shared sql and da or dr fields, so
' calls on one instance must not overlap. The DataTable methods call ser.Abrir first and
' ser.Cerrar in Finally, and show any exception with MsgBox instead of throwing. The dr methods
' call ser.Abrir but never ser.Cerrar, and return an open SqlDataReader, leaving the connection to
' whoever reads it.
Imports System.Data.SqlClient
Imports BD

Partial Public Class Compras

#Region "ATRIBUTOS"
    Private lote As String
#End Region

#Region "RECORRER"
    ''' <summary>
    ''' Fills the shared dtCodigo field and returns that same instance, so each call clears the rows
    ''' of the table handed out by the previous call. A failed query is shown and returns the table
    ''' empty. Only purchases whose ESTADO is NULL are listed.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Int64) As DataTable
        ' Fill adds rows to whatever the table already holds, so without this clear a second call
        ' would return the previous company's codes mixed with the new ones.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' For codigo_empresa 5 the text becomes "... WHERE CODEMPRESA = 5 AND ESTADO IS NULL", so
        ' a purchase with any non-NULL ESTADO value is left out.
        sql = "SELECT CODCOMPRA FROM COMPRAS WHERE CODEMPRESA = " & codigo_empresa & " AND ESTADO IS NULL"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function
    ''' <summary>
    ''' Returns the header of one purchase in the shared dtDescripcion, cleared first just as
    ''' dtCodigo is, so a table returned earlier is emptied and refilled by the next call. A missing
    ''' purchase or a failed query gives an empty table, and the failure is shown with MsgBox.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Int64, ByVal codigo_empresa As Int64) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The comma-separated FROM list with WHERE equalities acts as inner joins, so if the
        ' purchase has no matching row in any of the nine tables (no user, cost centre or expense
        ' type, for instance) no row comes back at all. Dates use style 103, day/month/year.
        ' NOMBREPROVEEDOR trims both parts and then the whole, so 'ABC  ' and 'DEF ' give 'ABC
        ' DEF'. NOMBREPDA is always an empty string. IMPORTEORDENPAGO falls back to 0 when no
        ' payment order matches. If more than one ORDENPAGO row matches, SQL Server raises an
        ' error, which the Catch shows.
        sql = " SELECT C.CODCOMPRA, C.CODPROVEEDOR, C.CODMONEDA, C.CODCOMPROBANTE, 
 C.CODSUCURSAL, CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, 
 C.TOTALEXENTA, C.TOTALGRAVADA, C.TOTALIVA, C.TOTALDESCUENTO, C.TOTALCOMPRA, C.COTIZACION1, C.BASEIMPONIBLE, 
 C.COTIZACION2, C.NUMCOMPRA, C.FECGRA,C.CODCENTRO ,C.CODTIPOGASTODET,RTRIM (CC.NUMCENTRO)AS NUMCENTRO, 
 RTRIM(CC.DESCENTRO) AS DESCENTRO,RTRIM (TG.NUMTIPOGASTODET) AS TIPOGASTODET,RTRIM (TG.DESTIPOGASTODET) AS DESTIPOGASTO, 
 RTRIM(R.NUMRESPONSABLE) AS NUMRESPONSABLE, RTRIM(R.DESRESPONSABLE) AS DESRESPONSABLE, 
 RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, RTRIM(RTRIM(P.APELLIDO)+' ' + RTRIM(P.NOMBRE)) AS NOMBREPROVEEDOR,  
 RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, 
 RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, 
 RTRIM(TC.DESCOMPROBANTE)AS DESCOMPROBANTE, ISNULL(MODALIDADPAGO, 0) AS MODALIDADPAGO,  
 ISNULL(CONVERT(VARCHAR(10),C.FECHAPROCESO,103), '') AS FECHAPROCESO, ISNULL(C.NROORDEN,0) AS NROORDEN,  
 ISNULL((SELECT OP.IMPORTE FROM ORDENPAGO OP WHERE C.NROORDEN = OP.NROORDEN AND OP.CODEMPRESA = C.CODEMPRESA ),0) AS IMPORTEORDENPAGO, 
 ISNULL(C.IMPORTERETENCION, 0) AS IMPORTERETENCION, ISNULL(RTRIM(C.NROTIMBRADO),'') AS NROTIMBRADO,  
 RTRIM(US.DESUSUARIO) AS USUARIO, ISNULL(C.NUMEROTOL,'') AS NUMEROTOL, 
 '' as NOMBREPDA, ISNULL(C.CELGIRO,'') AS CELGIRO, ISNULL(C.VERIFICADO,0) AS VERIFICADO 
 FROM COMPRAS C, PROVEEDOR P, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC, RESPONSABLE R ,CENTROCOSTO CC,TIPOGASTODET TG, USUARIO US 
 WHERE C.CODCOMPRA = " & codigo_de_busqueda & " And C.CODEMPRESA = " & codigo_empresa & " And C.CODPROVEEDOR = P.CODPROVEEDOR  
 AND C.CODUSUARIO = US.CODUSUARIO 
 AND C.CODEMPRESA = US.CODEMPRESA 
 AND C.CODMONEDA = M.CODMONEDA AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE 
 AND C.NUMRESPONSABLE = R.NUMRESPONSABLE AND C.RES_CODEMPRESA = R.CODEMPRESA AND 
 C.CODSUCURSAL = S.CODSUCURSAL And C.CODCENTRO = CC.CODCENTRO And C.CODTIPOGASTODET = TG.CODTIPOGASTODET "
        Try
            cmd.Connection = Me.sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

#End Region

#Region "Detalle Compra"
    ''' <summary>
    ''' Returns an open reader over the lines of a purchase when tipo is 0, or over the lines of a
    ''' purchase order otherwise. The caller must read and close it, because the connection opened
    ''' here is not closed here.
    ''' </summary>
    Public Function drDetalle(ByVal codigo As Int64, Optional ByVal tipo As Int32 = 0) As SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc
        sql = ""
        ' Only 0 selects the purchase branch; any other value, such as 1 or 2, reads
        ' ORDENCOMPRADETALLE. The order branch aliases its columns to the purchase names
        ' (CANTIDADCOMPRA, IVA, COSTOUNITARIO, COSTOPROMEDIO, COSTOPROMEDIOMAESTRO), so code that
        ' reads by name sees the same fields. COSTOBRUTO repeats D.COSTO, and COTIZACION and
        ' MONEDAORDEN appear only in that branch. CODCOMPRA, FECGRA, PORCENDES, codsucursal,
        ' NUMSUCURSAL, FECHAVCTO and lote appear only in the purchase branch, which is also the
        ' only one sorted, by LINEANUMERO. The left join keeps a purchase line whose branch code
        ' has no SUCURSAL row, with NUMSUCURSAL as ''.
        If tipo = 0 Then
            '0 = COMPRA
            sql = "SELECT C.CODCOMPRA, C.CODPRODUCTO, C.CANTIDADCOMPRA, ISNULL(C.COSTOPROMEDIO,0) AS COSTOPROMEDIO, 
 C.IVA, C.FECGRA, C.COSTOUNITARIO, C.COSTOBRUTO, I.COHEFICIENTE, ISNULL(C.COSTOPROMEDIOMAESTRO,0) AS COSTOPROMEDIOMAESTRO, 
 RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, 
 P.CODIVA,P.CODLINEA,  ISNULL(C.[DESC], 0) AS PORCENDES, isnull(C.CODSUCURSAL,0) as codsucursal, RTRIM(isnull(S.NUMSUCURSAL, '')) AS NUMSUCURSAL, 
 isnull(CONVERT(VARCHAR(10), c.fechavcto, 103), '') as FECHAVCTO, ISNULL(c.lote, '') as lote 
 FROM COMPRASDETALLE C 
 join productos p on p.codproducto = c.codproducto 
 join IVA I on I.CODIVA = P.CODIVA  
 left outer join SUCURSAL S on C.CODSUCURSAL = S.CODSUCURSAL 
 WHERE C.CODCOMPRA = " & codigo & " 
 order by C.LINEANUMERO "
        Else
            '1 = ORDEN DE COMPRA
            sql = "SELECT D.CODPRODUCTO, D.CANTIDAD AS CANTIDADCOMPRA, ISNULL(P.COSTOPP,0) AS COSTOPROMEDIO, D.PORCENTAJEIVA AS IVA, D.COSTO AS COSTOUNITARIO, O.COTIZACION1 AS COTIZACION, O.CODMONEDA AS MONEDAORDEN, D.COSTO  AS COSTOBRUTO, I.COHEFICIENTE,  RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, P.CODLINEA, ISNULL(P.COSTOPP,0) AS COSTOPROMEDIOMAESTRO FROM ORDENCOMPRA O, ORDENCOMPRADETALLE D, PRODUCTOS P, IVA I WHERE O.CODORDENCOMPRA = D.CODORDENCOMPRA AND D.CODPRODUCTO = P.CODPRODUCTO AND I.CODIVA = P.CODIVA AND O.CODORDENCOMPRA = " & codigo & "  "
        End If

        ' When ExecuteReader throws, the message is shown and the function ends without a Return,
        ' so the caller receives Nothing and must check for it.
        Try
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Lists the purchase orders linked to a purchase through COMPRASORDENCOMPRA, together with
    ''' each order's voucher type code, its trimmed voucher type and its order number. The inner
    ''' joins drop a link whose order or voucher type row is missing. Failure returns Nothing, as in
    ''' drDetalle.
    ''' </summary>
    Public Function drOrdenCompra(ByVal codigoCompra As Int64) As SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc
        sql = ""
        sql = "SELECT C.CODORDENCOMPRA, T.CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, O.NUMORDENCOMPRA FROM COMPRASORDENCOMPRA C INNER JOIN ORDENCOMPRA O ON C.CODORDENCOMPRA = O.CODORDENCOMPRA INNER JOIN TIPOCOMPROBANTE T ON O.CODCOMPROBANTE = T.CODCOMPROBANTE WHERE C.CODCOMPRA = " & codigoCompra
        Try
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Lists the extra expenses recorded for a purchase, with each expense's code and text and its
    ''' currency with both exchange rates. COTIZACION1, COTIZACION2 and IMPORTE are unqualified, so
    ''' they must exist in only one of the joined tables for the query to run.
    ''' </summary>
    Public Function drGastoCompra(ByVal codigoCompra As Int64) As SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc
        sql = ""
        sql = "SELECT G.CODGASTO, RTRIM(G.NUMGASTO) AS NUMGASTO, RTRIM(G.DESGASTO) AS DESGASTO, M.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, COTIZACION1, COTIZACION2, IMPORTE FROM COMPRASGASTOS C INNER JOIN GASTOCOMPRA G ON C.CODGASTO = G.CODGASTO INNER JOIN MONEDA M ON C.CODMONEDA = M.CODMONEDA WHERE C.CODCOMPRA = " & codigoCompra
        Try
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the surcharge percentage stored for each customer type on a purchase. A customer
    ''' type with no row in COMPRASPORCENPRECIO does not appear, rather than appearing with 0.
    ''' </summary>
    Public Function drPorcentajePrecio(ByVal codigoCompra As Int64) As SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc
        sql = ""
        sql = "SELECT T.CODTIPOCLIENTE, RTRIM(T.NUMTIPOCLIENTE) AS NUMTIPOCLIENTE, RTRIM(T.DESTIPOCLIENTE) AS DESTIPOCLIENTE, C.PORCENTAJERECARGO AS PORCENTAJE FROM COMPRASPORCENPRECIO C INNER JOIN TIPOCLIENTE T ON C.CODTIPOCLIENTE = T.CODTIPOCLIENTE WHERE C.CODCOMPRA = " & codigoCompra
        Try
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the instalments of a purchase, with each one's number, amount and due date. There is
    ''' no Try here, so a failing query propagates its exception to the caller instead of showing a
    ''' MsgBox and returning Nothing.
    ''' </summary>
    Public Function drfacpag(ByVal codigo_compra As Int64) As SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        sql = ""
        sql = "SELECT F.CODCOMPRA, F.NUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, F.FECHAVCTO AS VENCIMIENTO FROM FACTURAPAGAR F WHERE F.CODCOMPRA = " & codigo_compra & " "
        cmd.CommandText = sql
        dr = cmd.ExecuteReader
        Return dr
    End Function

    ''' <summary>
    ''' Fills the shared dt with one product of one company, after clearing it so rows from an
    ''' earlier product do not pile up. A missing product gives an empty table.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Int64, ByVal codigo_empresa As Int64) As DataTable
        dt.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        sql = ""
        ' @EMPRE holds the company code once, so every lookup subquery below is limited to that
        ' company's family, line, category, VAT, currency, unit, status, discount and ledger
        ' account rows. A missing lookup gives '' for texts and 0 for percentages and the
        ' coefficient, and the CAST cuts texts to 40 characters. STOCKACTUAL sums PRODUCTOSUCURSAL
        ' over all branches without any company filter, and is 0 when there are no rows. Each
        ' subquery must match at most one row or SQL Server raises an error.
        sql = "DECLARE @EMPRE NUMERIC(9) 
SET @EMPRE = " & codigo_empresa & " 
SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, 
 P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , 
 ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, 
 RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, 
 ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, 
 ISNULL(P.PORCENCOMI,0) AS PORCENCOMI, ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, 
 ISNULL(P.COSTOPP,0) AS COSTOPP, ISNULL(P.PRODUCTOACTIVO,0) AS PRODUCTOACTIVO , 
 ISNULL((SELECT SUM(PS.CANTIDAD) FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = P.CODPRODUCTO ),0) AS STOCKACTUAL, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA 
 FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA 
 FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA 
 FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA 
 FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO 
 FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO 
 FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA 
 FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA 
 FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, 
 ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA 
 FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, 
 ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA 
 FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA 
 FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA 
 FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA 
 FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA 
 FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO 
 FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO 
 AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO 
 FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO 
 AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO 
 FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO 
 AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, 
 ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO 
 FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO 
 AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 
 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA 
 AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 
 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA 
 AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 
 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA 
 AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 
 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA 
 AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 
 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA 
 AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, 
 ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 
 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA 
 AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO 
 FROM PRODUCTOS AS P WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa
        Try
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Uses a new local table, so unlike the shared tables, a result already handed out is not
    ''' touched by later calls.
    ''' </summary>
    Public Function CargarTarjetas(codcompra As Long) As DataTable
        Dim dttarjeta As New DataTable

        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            ' TPY and COMPRASDETALLERANGOS are joined only on purchase and product, so each TPY
            ' row pairs with every range of the same product: two TPY rows and three ranges for
            ' one product give six rows.
            sql = "SELECT TP.CODPRODUCTO, TP.NUMTPY, TP.CANTIDAD, CD.RANGO1 AS DESDECODIGO, CD.RANGO2 AS HASTACODIGO FROM TPY TP INNER JOIN COMPRASDETALLERANGOS CD ON CD.CODCOMPRA = TP.CODCOMPRA AND CD.CODPRODUCTO = TP.CODPRODUCTO  WHERE TP.CODCOMPRA =" & codcompra & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dttarjeta)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dttarjeta
    End Function

    Public Function CargarDsn(codcompra As Long) As DataTable
        ' This local dt hides the class-level dt used by Productos_Datos, so that shared table is
        ' not touched here. The table is named detEsn, which is the name it carries if it is added
        ' to a DataSet.
        Dim dt As New DataTable("detEsn")

        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc
        Try
            sql = ""
            sql = "SELECT CODPRODUCTO,ESN,CANTIDAD FROM EQUIPOS WHERE CODCOMPRA =" & codcompra & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(Me.sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Reads the SIM card numbers and quantities recorded for a purchase into a new table named
    ''' SimCard. A failed query is shown and returns that table empty.
    ''' </summary>
    Public Function CargarSimCard(codcompra As Long) As DataTable
        Dim dt As New DataTable("SimCard")

        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc
        Try
            sql = ""
            sql = "SELECT CODPRODUCTO,NUMSIMCARD,CANTIDAD FROM SIMCARD WHERE CODCOMPRA =" & codcompra & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(Me.sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Joins the purchase, its detail lines, the products and the ranges to list each generated
    ''' range with the purchase number and the product barcode.
    ''' </summary>
    Public Function CargarRangosGenerados(codcompra As Long) As DataTable
        Dim dt As New DataTable("Rangos")
        ser.Abrir(sqlc)
        cmd.Connection = Me.sqlc

        Try
            sql = ""
            ' Ranges match detail lines by purchase and product only, so if a product appears on
            ' two detail lines of the purchase, each of its ranges is returned twice. A purchase
            ' with no range rows gives an empty table.
            sql = "SELECT C.NUMCOMPRA AS NUMCOMPRA, P.CODIGOBARRA AS CODIGOBARRA, CDD.RANGO1 AS RANGO1, CDD.RANGO2 AS RANGO2, CDD.CANTIDAD AS CANTIDAD FROM COMPRAS C, COMPRASDETALLE CD,PRODUCTOS P, COMPRASDETALLERANGOS CDD WHERE C.CODCOMPRA = CD.CODCOMPRA And CD.CODPRODUCTO = P.CODPRODUCTO AND CD.CODPRODUCTO = CDD.CODPRODUCTO  AND CD.CODCOMPRA = CDD.CODCOMPRA AND C.CODCOMPRA =" & codcompra & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(Me.sqlc)
        End Try
        Return dt
    End Function

End Class
