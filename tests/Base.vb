<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test setup: both databases get fresh tables from the shipped scripts and the lookup rows a
''' purchase needs (company 1). Helpers read and write them with plain SqlClient.
''' </summary>
Public Module Base
    ''' <summary>
    ''' Set only after every step of Preparar succeeds, so a run that throws is retried in full on
    ''' the next call. Tests run one at a time because of the assembly attribute, so only one test
    ''' reads or writes this flag at once.
    ''' </summary>
    Private listo As Boolean

    ''' <summary>
    ''' Runs once per test process. It builds the schemas of both databases, then seeds lookup rows
    ''' into ABD only. All tests share these rows and whatever earlier tests wrote, so they check
    ''' codes returned by insertar or counts taken before the action, never absolute table sizes.
    ''' </summary>
    Public Sub Preparar()
        If listo Then Return
        Crear("ABD", "TaldaRia.sql")
        Crear("BDDIG", "TaldaRiaDig.sql")
        Ejecutar("INSERT INTO MONEDA VALUES (1, 'GS', 'GUARANIES', 1) INSERT INTO MONEDA VALUES (2, 'USD', 'DOLARES', 1) " &
                 "INSERT INTO SUCURSAL VALUES (1, '01', 'CENTRAL', 1) INSERT INTO SUCURSAL VALUES (2, '02', 'SAN LORENZO', 1) " &
                 "INSERT INTO PROVEEDOR VALUES (1, 'P1', 'JUAN', 'PEREZ', 0, 1) INSERT INTO PROVEEDOR VALUES (2, 'P2', 'ANA', 'DIAZ', 0, 1) " &
                 "INSERT INTO TIPOCOMPROBANTE VALUES (1, 'FC', 'FACTURA CREDITO', 0, 0, 1) INSERT INTO TIPOCOMPROBANTE VALUES (2, 'NC', 'NOTA DE CREDITO', 1, 1, 1) " &
                 "INSERT INTO TIPOCOMPROBANTE VALUES (3, 'OC', 'ORDEN DE COMPRA', 0, 0, 1) INSERT INTO TIPOCOMPROBANTE VALUES (4, 'RET', 'RETENCION', 0, 0, 1) " &
                 "INSERT INTO RESPONSABLE VALUES ('R1', 'RESPONSABLE UNO', 1) INSERT INTO CENTROCOSTO VALUES (1, 'C1', 'CENTRO UNO', 1) " &
                 "INSERT INTO TIPOGASTODET VALUES (1, 'G1', 'MERCADERIAS', 1) INSERT INTO USUARIO VALUES (1, 'ADMIN', 1) " &
                 "INSERT INTO IVA VALUES (1, '10', 'IVA 10', 10, 11, 1) INSERT INTO FAMILIA VALUES (1, 'F1', 'FERRETERIA', 1) " &
                 "INSERT INTO LINEA VALUES (1, 'L1', 'BULONERIA', 1) INSERT INTO RUBRO VALUES (1, 'R1', 'ACERO', 1) " &
                 "INSERT INTO UNIDADMEDIDA VALUES (1, 'UN', 'UNIDAD', 1) INSERT INTO ESTADOPRODUCTO VALUES (1, 'A', 'ACTIVO', 1) " &
                 "INSERT INTO DESCUENTOPRODUCTO VALUES (1, 'D5', 5, 1) INSERT INTO PLANCUENTAS VALUES (1, '1.1', 'MERCADERIAS', 1) " &
                 "INSERT INTO PLANCUENTAS VALUES (2, '4.1', 'VENTAS', 1) INSERT INTO PLANCUENTAS VALUES (3, '5.1', 'COSTO DE VENTAS', 1) " &
                 "INSERT INTO PRECIOPRIORIDAD VALUES (7, '1', 1) INSERT INTO TIPOCLIENTE VALUES (1, 'MAY', 'MAYORISTA', 1) " &
                 "INSERT INTO TIPOCLIENTE VALUES (2, 'MIN', 'MINORISTA', 1) INSERT INTO TIPOPAGO VALUES (1, 'EFE', 'EFECTIVO', 1) " &
                 "INSERT INTO TIPOPAGO VALUES (2, 'CHE', 'CHEQUE', 1) INSERT INTO TIPOPAGO VALUES (3, 'TC', 'TARJETA', 1) " &
                 "INSERT INTO TIPOPAGO VALUES (4, 'NC', 'NOTA DE CREDITO', 1) INSERT INTO TIPOPAGO VALUES (5, 'RET', 'RETENCION', 1) " &
                 "INSERT INTO TIPOFORMACOBRO VALUES (1, 'EFE', 'EFECTIVO', 1) INSERT INTO TIPOFORMACOBRO VALUES (2, 'AV', 'A LA VISTA', 1) " &
                 "INSERT INTO TIPOEGRESO VALUES (1, 'PF', 'PAGO A PROVEEDORES', 1) INSERT INTO CAJA VALUES (1, 'CAJA 1', 1) " &
                 "INSERT INTO BANCO VALUES (1, 'B1', 'BANCO UNO', 1) INSERT INTO TIPODEBITO VALUES (1, 'CH', 'CHEQUE', 1, 1) " &
                 "INSERT INTO TIPOCHEQUE VALUES (1, 'AD', 'AL DIA', 1) INSERT INTO CHEQUERA VALUES (1, '123-4', 1, 1, 0) " &
                 "INSERT INTO TIPOTARJETA VALUES (1, 'VISA', 1) INSERT INTO GASTOCOMPRA VALUES (1, 'FL', 'FLETE', 1) " &
                 "INSERT INTO ORDENCOMPRA VALUES (1, 3, 'OC-0001', 2, 7300) INSERT INTO ORDENCOMPRADETALLE (CODORDENCOMPRA, CODPRODUCTO, CANTIDAD, COSTO, PORCENTAJEIVA) VALUES (1, 2, 4, 900, 10) " &
                 "INSERT INTO DETPC VALUES ('127.0.0.1', 1, 1, 4, '0') INSERT INTO DETPC VALUES ('127.0.0.1', 1, 1, 1, '0') " &
                 "INSERT INTO PRODUCTOS VALUES (1, 1, 'TORNILLO', '7791', 'T-1', 1, 1, 1, 1, 1, 1, 1, 1, 1, 2, 3, 0, 900, 900, 10, 500, '01/01/2026', 0, 1, 1, 1) " &
                 "INSERT INTO PRODUCTOS VALUES (2, 1, 'TUERCA', '7792', NULL, 1, 1, 1, 1, 1, 1, 1, NULL, NULL, NULL, NULL, 0, 500, 500, 0, 0, '01/01/2026', 0, 1, 1, 0) " &
                 "INSERT INTO PRODUCTOS VALUES (3, 1, 'TARJETA PREPAGA', '7793', NULL, 1, 1, 1, 1, 1, 1, 1, NULL, NULL, NULL, NULL, 0, 0, 0, 0, 0, '01/01/2026', 0, 1, 0, 0)")
        listo = True
    End Sub

    ''' <summary>
    ''' The script is read from the test output folder, so it has to be copied there. Every CREATE
    ''' TABLE name it contains gets a DROP TABLE IF EXISTS placed before the script, so a rerun
    ''' starts from empty tables. Names must be plain words for \w+ to capture them whole. Because
    ''' everything goes in one SqlCommand batch, the script cannot use GO separators.
    ''' </summary>
    Private Sub Crear(base As String, script As String)
        Dim texto = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script))
        Dim borrar = From m As Match In Regex.Matches(texto, "CREATE TABLE (\w+)") Select "DROP TABLE IF EXISTS " & m.Groups(1).Value
        Ejecutar(base, String.Join(vbCrLf, borrar) & vbCrLf & texto)
    End Sub

    ''' <summary>
    ''' The name selects a connection string from the application config ("ABD" or "BDDIG"). An
    ''' unknown name makes ConnectionStrings return Nothing and fails here. The caller owns the open
    ''' connection and must dispose it.
    ''' </summary>
    Private Function Abrir(base As String) As SqlConnection
        Dim c As New SqlConnection(ConfigurationManager.ConnectionStrings(base).ConnectionString)
        c.Open()
        Return c
    End Function

    Public Sub Ejecutar(sql As String)
        Ejecutar("ABD", sql)
    End Sub

    ''' <summary>
    ''' Each call opens its own connection and runs in autocommit, so every batch is committed
    ''' before the call returns.
    ''' </summary>
    Public Sub Ejecutar(base As String, sql As String)
        Using c = Abrir(base)
            Call New SqlCommand(sql, c).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The function name doubles as the result variable. Fill on an already open connection leaves
    ''' it open, and the Using block closes it.
    ''' </summary>
    Public Function Leer(sql As String, Optional base As String = "ABD") As DataTable
        Leer = New DataTable
        Using c = Abrir(base)
            Call New SqlDataAdapter(sql, c).Fill(Leer)
        End Using
    End Function

    ''' <summary>
    ''' Always reads ABD. It returns the first column of the first row: Nothing when the query
    ''' yields no rows, DBNull when that value is NULL.
    ''' </summary>
    Public Function Valor(sql As String) As Object
        Using c = Abrir("ABD")
            Return New SqlCommand(sql, c).ExecuteScalar()
        End Using
    End Function

    ''' <summary>A table with the given columns; each column takes the type of its first value.</summary>
    Public Function Tabla(columnas As String, ParamArray filas As Object()()) As DataTable
        ' Column types come from the first row. For example, FormasPago passes LIN as Integer 1,
        ' so LIN becomes an Int32 column and the rest become String. With no rows, every column is
        ' String. Later rows must convert to those types.
        Tabla = New DataTable
        ' Split does no trimming, so column names must not have spaces around the commas.
        Dim nombres = columnas.Split(","c)
        For i = 0 To nombres.Length - 1
            Tabla.Columns.Add(nombres(i), If(filas.Length > 0, filas(0)(i).GetType(), GetType(String)))
        Next
        For Each f In filas
            ' Each Object() row is passed whole as the row's values. It may be shorter than the
            ' column list, but the first row must cover every column or the type lookup above
            ' fails.
            Tabla.Rows.Add(f)
        Next
    End Function
End Module

''' <summary>
''' Everything a purchase screen hands to insertar, filled as a screen fills it: two lines of
''' branch 1 and 2, two instalments, a linked order, a freight cost, markups for customer types
''' 1 and 2, a card range 0001 to 0003, one equipment and one SIM card, and payments in cash,
''' cheque, card, credit note and withholding.
''' </summary>
Public Class DatosCompra
    ''' <summary>
    ''' Mod binds tighter than &amp;, so the suffix is Ticks Mod 10000000: up to seven digits, not
    ''' zero-padded. The number changes between instances, though two instances created within the
    ''' same tick get the same one.
    ''' </summary>
    Public Numero As String = "001-001-" & Now.Ticks Mod 10000000
    Public Proveedor As Long = 1
    Public Fecha As String = "15/12/2026"
    ''' <summary>
    ''' Equals both instalments (1.100 + 1.100) and the five payment amounts (1.000 + 600 + 300 +
    ''' 240 + 60 = 2200).
    ''' </summary>
    Public Total As String = "2200"
    Public Modalidad As Integer = 0
    Public Moneda As Long = 1
    Public NroOrdenPago As String = ""
    ''' <summary>
    ''' Amounts are strings in screen format, with a dot for thousands ("1.000") and a comma for
    ''' decimals ("950,5", "1,5").
    ''' </summary>
    Public Detalles As DataTable = Tabla("Codproducto,CodSucursal,cantidad,costo,costoBruto,UltimoCosto,poriva,FactorPromedio,CostoPPMaestro,Costopp,porcendes,sugemayo,sugedeta",
        {"1", "1", "2", "1.000", "1.000", "1.000", "10", "950,5", "950,5", "950,5", "0", "1.300", "1.500"},
        {"2", "2", "1,5", "200", "200", "200", "10", "450", "450", "450", "0", "260", "0"})
    Public Cuotas As DataTable = Tabla("cuota,vencimiento,importe", {"1", "15/01/2027", "1.100"}, {"2", "15/02/2027", "1.100"})
    Public Ordenes As DataTable = Tabla("CODORDENCOMPRA", {"1"})
    Public Gastos As DataTable = Tabla("CODGASTO,CODMONEDA,COTIZACION1,COTIZACION2,IMPORTE", {"1", "1", "1", "1", "50"})
    Public Recargos As DataTable = Tabla("CODTIPOCLIENTE,PORCENTAJE", {"1", "30"}, {"2", "50"})
    ''' <summary>
    ''' Codes stay strings so their leading zeros survive. Cantidad 3 counts 0001 through 0003
    ''' inclusive.
    ''' </summary>
    Public Tarjetas As DataTable = Tabla("CodProducto,NumTpy,DesdeCodigo,HastaCodigo,Cantidad,CODTARJETA", {"2", "0001", "0001", "0003", "3", "1"})
    Public Equipos As DataTable = Tabla("CodProducto,ESN,Cantidad", {"3", "ESN-77", "1"})
    Public SimCards As DataTable = Tabla("CodProducto,NUMSIMCARD,Cantidad", {"3", "0981555", "1"})
    ''' <summary>
    ''' LIN is the only Integer column. Its values 1 to 5 are the keys the payment detail tables
    ''' below point back to through linea/LINEA: 2 for the cheque, 3 for the card, 4 for the credit
    ''' note, 5 for the withholding. Only the cash line carries a concept and cash register.
    ''' </summary>
    Public FormasPago As DataTable = Tabla("LIN,CODTIPOPAGO,NUMTIPOPAGO,CODMONEDA,cotizacion1,cotizacion2,importe,CODCONCEPTO,NUMCAJA",
        {1, "1", "EFE", "1", "1", "1", "1.000", "1", "1"}, {2, "2", "CHE", "1", "1", "1", "600", "0", "0"},
        {3, "3", "TC", "1", "1", "1", "300", "0", "0"}, {4, "4", "NC", "1", "1", "1", "240", "0", "0"}, {5, "5", "RET", "1", "1", "1", "60", "0", "0"})
    Public PagosTarjeta As DataTable = Tabla("linea,CODTARJETA,NUMERO", {3, "1", "4111"})
    Public NotasCredito As DataTable = Tabla("linea,NUMERO", {4, "55"})
    ''' <summary>
    ''' Account '123-4' and bank 1 match the chequebook and bank seeded in Preparar.
    ''' </summary>
    Public Cheques As DataTable = Tabla("linea,CodDebito,VENCIMIENTO,CODTIPODEBITO,NUMERO,CODTIPOCHEQUE,CUENTA,CODBANCO,BENEFICIARIO",
        {2, "0", "20/12/2026", "1", "1500", "1", "123-4", "1", "JUAN PEREZ"})
    Public Retenciones As DataTable = Tabla("LINEA,NUMERORET,FECHARET,CODCOMPROBANTERET,TIMBRADORET", {5, "001001" & "0000077", "15/12/2026", "4", "87654321"})

    ''' <summary>
    ''' Creating a DatosCompra is enough to prepare the databases. The key on LIN makes Rows.Find by
    ''' line number possible and rejects duplicate line numbers.
    ''' </summary>
    Public Sub New()
        Base.Preparar()
        FormasPago.PrimaryKey = {FormasPago.Columns("LIN")}
    End Sub

    ''' <summary>Records the purchase and returns its code.</summary>
    Public Function Registrar(Optional c As Compras = Nothing) As Long
        Return If(c, New Compras).insertar(Moneda, 1, 1, 1, Proveedor, 1, Numero, "12345678", Fecha, "1", "1", "0", "2000", "200", Total, "0", "2000", "R1",
            Detalles, Cuotas, "127.0.0.1", 1, 1, Modalidad, Ordenes, Gastos, Recargos, 0, Tarjetas, Equipos, SimCards, FormasPago, PagosTarjeta,
            NotasCredito, Cheques, Retenciones, "RESPONSABLE UNO", "ADMIN", "30", "60", "12345678", "PDA-1", Fecha, 1, "127.0.0.1", "FC", "0981", NroOrdenPago)
    End Function
End Class
