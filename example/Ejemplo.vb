''' <summary>
''' Records a two-line cash purchase with Compras.insertar and prints it back. On a new database it
''' first creates the tables from TaldaRia.sql and the few lookup rows the purchase names.
''' </summary>
Module Ejemplo
    Sub Main()
        ' Only the setup check uses this connection; the Using closes it before Compras opens its
        ' own through the same "ABD" entry.
        Using c As New SqlConnection(ConfigurationManager.ConnectionStrings("ABD").ConnectionString)
            c.Open()
            ' The compras table is the marker: when it already exists, the script and the seed
            ' rows are skipped, so a second run reuses them.
            Dim cmd As New SqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_name = 'compras'", c)
            If CInt(cmd.ExecuteScalar()) = 0 Then
                ' The script and the seed rows run as one batch. The seed codes (currency 1,
                ' branch 1, supplier 1, comprobante 1, centre 1, gasto 1, user 1, products 1 and
                ' 2) are the ones the purchase below passes.
                cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TaldaRia.sql")) &
                    " INSERT INTO MONEDA VALUES (1, 'GS', 'GUARANIES', 1) INSERT INTO SUCURSAL VALUES (1, '01', 'CENTRAL', 1)" &
                    " INSERT INTO PROVEEDOR VALUES (1, 'P1', 'JUAN', 'PEREZ', 0, 1) INSERT INTO TIPOCOMPROBANTE VALUES (1, 'FC', 'FACTURA CONTADO', 0, 0, 1)" &
                    " INSERT INTO RESPONSABLE VALUES ('R1', 'RESPONSABLE', 1) INSERT INTO CENTROCOSTO VALUES (1, 'C1', 'CENTRAL', 1)" &
                    " INSERT INTO TIPOGASTODET VALUES (1, 'G1', 'MERCADERIAS', 1) INSERT INTO USUARIO VALUES (1, 'ADMIN', 1) INSERT INTO IVA VALUES (1, '10', 'IVA 10', 10, 11, 1)" &
                    " INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODIVA, CODMONEDA, ACTUALIZARSTOCK) VALUES (1, 1, 'TORNILLO', '7791', 1, 1, 1)" &
                    " INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODIGOBARRA, CODIVA, CODMONEDA, ACTUALIZARSTOCK) VALUES (2, 1, 'TUERCA', '7792', 1, 1, 1)"
                cmd.ExecuteNonQuery()
            End If
        End Using

        Dim lineas As New DataTable
        ' The columns are untyped strings named as insertar reads them. It removes "." and turns
        ' "," into ".", so "1.000" becomes 1000.
        For Each columna In "Codproducto,CodSucursal,cantidad,costo,costoBruto,UltimoCosto,poriva,FactorPromedio,CostoPPMaestro,Costopp,porcendes,sugemayo,sugedeta".Split(","c)
            lineas.Columns.Add(columna)
        Next
        lineas.Rows.Add("1", "1", "10", "1.000", "1.000", "1.000", "10", "1.000", "1.000", "1.000", "0", "0", "0")
        ' 10 × 1000 plus 20 × 50 gives the 11000 gravada passed below, and 10% IVA adds 1100 for
        ' 12100.
        lineas.Rows.Add("2", "1", "20", "50", "50", "50", "10", "50", "50", "50", "0", "0", "0")
        Dim pagos As New DataTable
        pagos.Columns.Add("LIN", GetType(Integer))
        ' Rows.Find needs a primary key, and insertar finds payment lines by this key.
        pagos.PrimaryKey = {pagos.Columns(0)}
        ' Each unused detail argument gets its own empty table, so those loops in insertar do
        ' nothing.
        Dim vacia = Function() New DataTable

        Dim compras As New Compras
        ' nroordenpago is left out, so a new payment order is inserted. "FC" is not "EX", so DETPC
        ' is left alone. A result of 0 means the purchase was rolled back.
        Dim codigo = compras.insertar(1, 1, 1, 1, 1, 1, "001-001-0000001", "12345678", Today.ToString("dd/MM/yyyy"), "1", "1", "0", "11000", "1100", "12100", "0",
            "11000", "R1", lineas, vacia(), "", 1, 1, 0, vacia(), vacia(), vacia(), 0, vacia(), vacia(), vacia(), pagos, vacia(), vacia(), vacia(), vacia(),
            "RESPONSABLE", "ADMIN", "0", "0", "12345678", "", Today.ToString("dd/MM/yyyy"), 1, "", "FC", "")
        Console.WriteLine("Compra registrada: " & codigo)
        Imprimir(compras.DsRecorrerDescripcion(codigo, 1), "NUMCOMPRA", "FECHACOMPRA", "NOMBREPROVEEDOR", "DESMONEDA", "TOTALCOMPRA")
        Imprimir(compras.DsRecorrerDetalle(codigo), "CODIGOBARRA", "DESPRODUCTO", "CANTIDADCOMPRA", "COSTOUNITARIO")
    End Sub

    Private Sub Imprimir(tabla As DataTable, ParamArray columnas As String())
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine(String.Join(" | ", From c In columnas Select c & ": " & fila(c).ToString()))
        Next
    End Sub
End Module
