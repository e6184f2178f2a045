' Adds supplier purchase queries to the Compras class: a monthly total of cash purchases, and
' storing and reading back scanned invoice images. The database methods share the fields sql, cmd,
' da and sqlc, so their calls must not overlap. Each query method clears a shared DataTable, fills
' it and returns that same table, so a later call empties what an earlier caller is holding.
' Images are passed as byte arrays: ImageToByteArray produces them for insertion, and
' ByteArrayToImage decodes them after they are read. The database methods report errors with
' MsgBox instead of throwing, so callers get an empty table, False or 0.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Management

Partial Public Class Compras

#Region "FUNCIONES DE CUENTAS A PAGAR EN TRANSITO"

    ''' <summary>
    ''' Sums the cash purchases (MODALIDADPAGO 0, supplier not exempt) of one supplier from the
    ''' first of the purchase month up to FechaCompra, leaving out codCompra itself. It returns one
    ''' row. TOTALGRAVADAOTRAMONEDA holds the taxable totals in other currencies, converted with
    ''' COTIZACION1. TOTALGRAVADAMONEDACOMPRA holds the taxable totals already in codMoneda. ISNULL
    ''' makes both 0 when no purchase matches.
    ''' </summary>
    Public Function DsAcumuladoFacturasContado(ByVal CodProveedor As Long, ByVal FechaCompra As String, ByVal codMoneda As Long, ByVal codCompra As Long) As DataTable


        ser.Abrir(sqlc)
        ' dtAcumulado is a shared field, and the caller receives this same table; clearing it
        ' keeps rows from an earlier call out of this result.
        dtAcumulado.Rows.Clear()
        Dim Mes As String
        Dim Año As String

        Dim fechaInicio As String

        Mes = CStr(CDate(FechaCompra).Month)
        Año = CDate(FechaCompra).Year

        ' For month 3 this builds "01/3/" followed by the year. The month is not zero-padded. The
        ' server casts the string to DATETIME, so how it is read depends on the server's date
        ' format as well as the local one used by CDate.
        fechaInicio = "01/" + Mes + "/" + Año

        sql = ""

        ' The outer query covers purchases in any currency except codMoneda and multiplies each
        ' taxable total by COTIZACION1. The subquery applies the same filters to codMoneda itself,
        ' without conversion. Supplier, currency and purchase codes are joined into the text; only
        ' the two dates are sent as parameters.
        sql = " SELECT ISNULL(SUM(C.TOTALGRAVADA * C.COTIZACION1),0) AS TOTALGRAVADAOTRAMONEDA, " & _
              " ISNULL((SELECT SUM(C.TOTALGRAVADA) " & _
              " FROM COMPRAS C " & _
              " INNER JOIN PROVEEDOR PR ON PR.CODPROVEEDOR = C.CODPROVEEDOR " & _
              " WHERE C.CODPROVEEDOR =  " & CodProveedor & " " & _
              " AND C.MODALIDADPAGO = 0 AND ISNULL(PR.EXENTO,0) = 0 " & _
              "  AND C.CODMONEDA = " & codMoneda & " " & _
              " AND C.FECHACOMPRA BETWEEN CAST(@FECHAINICIO " & _
              " AS DATETIME)  AND CAST(@FECHACOMPRA AS DATETIME)  AND C.CODCOMPRA <> " & codCompra & "),0) AS TOTALGRAVADAMONEDACOMPRA " & _
              " FROM COMPRAS C " & _
              "INNER JOIN PROVEEDOR PR ON PR.CODPROVEEDOR = C.CODPROVEEDOR " & _
              " WHERE C.CODPROVEEDOR =  " & CodProveedor & " " & _
              " AND C.MODALIDADPAGO = 0 AND ISNULL(PR.EXENTO,0) = 0 " & _
              "  AND C.CODMONEDA <> " & codMoneda & " " & _
              "  AND C.FECHACOMPRA BETWEEN CAST(@FECHAINICIO " & _
              " AS DATETIME)  AND CAST(@FECHACOMPRA AS DATETIME)  AND C.CODCOMPRA <> " & codCompra & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Removes parameters that an earlier call left on the shared cmd, so that only these
            ' two are sent.
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@FECHAINICIO", SqlDbType.VarChar).Value = fechaInicio
            cmd.Parameters.Add("@FECHACOMPRA", SqlDbType.VarChar).Value = FechaCompra
            da = New SqlDataAdapter(cmd)
            da.Fill(dtAcumulado)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The connection is closed whether or not the fill succeeded.
            ser.Cerrar(sqlc)
        End Try

        Return dtAcumulado
    End Function
#End Region
#Region "FUNCIONES DE DIGITALIZACION DE IMAGENES"


    ''' <summary>
    ''' Queries WMI for adapters that have IP enabled. It returns the MacAddress of the first
    ''' adapter where that value is present, or an empty string if none has one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim managementQuery As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Dim managementSearcher As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher(managementQuery)
        Dim managementObjects As Management.ManagementObjectCollection = managementSearcher.Get()
        For Each managementObject As Management.ManagementObject In managementObjects
            Dim macAddress As String = CStr(managementObject("MacAddress"))
            If macAddress IsNot Nothing Then
                Return macAddress
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Deletes the FACTURA rows for one purchase of one supplier. It returns True whenever the
    ''' command runs, even if no row matched. On an error it shows the exception and returns False.
    ''' </summary>
    Public Function EliminarDigitalizacion(ByVal CodProveedor As Long, ByVal CodCompra As Long) As Boolean
        Try
            dig.Abrir(sqlc)
            sql = ""
            sql = "DELETE FROM FACTURA WHERE CODCOMPRA = " & CodCompra & " AND CODPROVEEDOR = " & CodProveedor & " "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            EliminarDigitalizacion = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            EliminarDigitalizacion = False
        End Try
    End Function
    ''' <summary>
    ''' Stores one scanned invoice as a new FACTURA row. The VALUES list has no column list, so the
    ''' table's column order must be purchase code, supplier code, then the image bytes.
    ''' </summary>
    Public Function insertarDigitalizacionFact(ByVal CODPROVEEDOR As Long, ByVal CODCOMPRA As Long, ByVal FACTURA As Byte()) As Boolean
        Try
            dig.Abrir(sqlc)
            sql = ""
            sql = "INSERT INTO FACTURA VALUES (" & CODCOMPRA & ", " & CODPROVEEDOR & ", @ESCANEADO)"
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' The bytes are sent as an Image-typed parameter rather than as SQL text, so binary
            ' content needs no escaping.
            cmd.Parameters.Add("@ESCANEADO", SqlDbType.Image).Value = FACTURA
            cmd.ExecuteNonQuery()
            insertarDigitalizacionFact = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            insertarDigitalizacionFact = False
        End Try
    End Function
    ''' <summary>
    ''' Decodes bytes read from an IMAGEN column. The stream stays open because GDI+ needs the
    ''' source stream for as long as the Image exists.
    ''' </summary>
    Public Function ByteArrayToImage(byteArrayIn As Byte()) As Image

        Dim ms As New MemoryStream(byteArrayIn)

        Return Image.FromStream(ms)

    End Function
    ''' <summary>
    ''' Always encodes as JPEG, whatever the source format, so every save is lossy. The result is in
    ''' the form insertarDigitalizacionFact expects.
    ''' </summary>
    Public Function ImageToByteArray(imageIn As Image) As Byte()
        Dim ms As New MemoryStream()
        imageIn.Save(ms, ImageFormat.Jpeg)
        Return ms.ToArray()
    End Function
    ''' <summary>
    ''' Returns the IMAGEN column of the FACTURA rows for one purchase and supplier. It uses
    ''' dtImagen, which DsRecorrerImagen_Asignar_IMAGEN also clears and refills.
    ''' </summary>
    Public Function DsRecorrerImagen(ByVal codigo_de_busqueda As Long, ByVal codigo_proveedor As Long) As DataTable
        dig.Abrir(sqlc)
        dtImagen.Rows.Clear()

        sql = ""
        sql = "SELECT IMAGEN FROM FACTURA WHERE CODCOMPRA = " & codigo_de_busqueda & " AND CODPROVEEDOR = " & codigo_proveedor
        ' An error is shown and leaves the table empty.
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtImagen)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtImagen
    End Function

    Public Function DsRecorrerImagen_Asignar(ByVal codigo_empresa As Long, ByVal codigo_usuario As Long) As DataTable
        dig.Abrir(sqlc)
        dtImagenCodigo.Rows.Clear()

        sql = ""
        ' Lists the detail codes, as column COD, for images uploaded by codigo_usuario that have
        ' no row in MOVIIMAGENMOVI yet. The result has one row per detail.
        sql = "SELECT MID.CODIMAGEN AS COD FROM MOVIIMAGENDET MID INNER JOIN MOVIIMAGEN MI ON MI.CODIMAGEN = MID.CODIMAGEN WHERE MID.CODIMAGEN NOT IN (SELECT CODIMAGEN FROM MOVIIMAGENMOVI) AND MI.CODUSUARIO = " & codigo_usuario
        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtImagenCodigo)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtImagenCodigo
    End Function

    ''' <summary>
    ''' Loads the image bytes for one CODIMAGEN, of the kind DsRecorrerImagen_Asignar returns. It
    ''' replaces whatever DsRecorrerImagen left in the shared dtImagen.
    ''' </summary>
    Public Function DsRecorrerImagen_Asignar_IMAGEN(ByVal codigo_imagen As Long) As DataTable
        dig.Abrir(sqlc)
        dtImagen.Rows.Clear()

        sql = ""
        sql = "SELECT IMAGEN FROM MOVIIMAGENDET WHERE CODIMAGEN = " & codigo_imagen & " "

        Try

            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtImagen)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtImagen
    End Function


    ''' <summary>
    ''' Saves each row of dtImagen as a MOVIIMAGEN header plus one MOVIIMAGENDET detail. Each row
    ''' needs the columns Nombre, FechaCreacion, FechaModificacion and IMAGEN. A row is skipped if a
    ''' detail with the same name and both dates already exists. When one row fails, the error is
    ''' shown and the loop continues, so True means the loop finished, not that every row was
    ''' stored.
    ''' </summary>
    Public Function insertarDigitalizacion(ByVal dtImagen As DataTable, ByVal Sucursal As Long, ByVal Usuario As Long, ByVal Empresa As Long) As Boolean
        Try
            dig.Abrir(sqlc)
            Dim FilaActual, CodImagen As Long
            For FilaActual = 0 To dtImagen.Rows.Count - 1
                Try

                    ' Single quotes are doubled so that a name such as a'b stays inside the SQL
                    ' literal. Appending "" turns DBNull into an empty string.
                    If funcion.ExecuteScalar_Dig("SELECT COUNT(CODIMAGEN) FROM MOVIIMAGENDET WHERE NOMBRE = '" & Replace(dtImagen.Rows(FilaActual).Item("Nombre") & "", "'", "''") & "' AND FECHACREACION = '" & Replace(dtImagen.Rows(FilaActual).Item("FechaCreacion") & "", "'", "''") & "' AND FECHAMODIFICACION = '" & Replace(dtImagen.Rows(FilaActual).Item("FechaModificacion") & "", "'", "''") & "'") = 0 Then
                        sql = ""
                        ' The new code is the current maximum plus 1, worked out in the same batch
                        ' that inserts it and returned by the last SELECT. An empty table gives 1.
                        sql = "DECLARE @CODIGO AS NUMERIC(18,0) " & _
                        "SET @CODIGO = (SELECT ISNULL(MAX(CODIMAGEN),0) FROM MOVIIMAGEN) + 1 " & _
                        "INSERT INTO MOVIIMAGEN(CODIMAGEN, CODSUCURSAL, CODUSUARIO, CODEMPRESA, FECGRA) VALUES( @CODIGO, " & Sucursal & ", " & Usuario & ", " & Empresa & ", GETDATE()) " & _
                        "SELECT @CODIGO AS CODIGO "
                        cmd.Connection = sqlc
                        cmd.CommandText = sql
                        dr = cmd.ExecuteReader
                        ' If no row comes back, CodImagen keeps its value from the previous
                        ' iteration (0 on the first).
                        If dr.HasRows = True Then
                            dr.Read()
                            CodImagen = CLng(dr.Item("CODIGO"))
                            dr.Close()
                        End If

                        sql = ""
                        ' CODDETIMAGEN equals CODIMAGEN, giving one detail row per header. Each row
                        ' adds its own name, for example @ESCANEADO2 for row 2, after clearing the
                        ' previous one.
                        sql = "INSERT INTO MOVIIMAGENDET (CODDETIMAGEN, CODIMAGEN, NOMBRE, FECHACREACION, FECHAMODIFICACION, IMAGEN) VALUES( " & CodImagen & ", " & CodImagen & ", '" & Replace(dtImagen.Rows(FilaActual).Item("NOMBRE") & "", "'", "''") & "', '" & Replace(dtImagen.Rows(FilaActual).Item("FechaCreacion") & "", "'", "''") & "', '" & Replace(dtImagen.Rows(FilaActual).Item("FechaModificacion") & "", "'", "''") & "', @ESCANEADO" & FilaActual & ") "
                        cmd.Connection = sqlc
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.Add("@ESCANEADO" & FilaActual, SqlDbType.Image).Value = dtImagen.Rows(FilaActual).Item("IMAGEN")
                        cmd.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            Next
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads the largest CODIMAGEN once and then increments it in memory for each new row.
    ''' Duplicates are checked by name only, and no dates are stored. It returns -1 when the loop
    ''' completes and 0 on any exception. Unlike insertarDigitalizacion, a single failing row ends
    ''' the whole run.
    ''' </summary>
    Public Function insertarDigitalizacion_NUEVO(ByVal dtImagen As DataTable, ByVal Sucursal As Long, ByVal Usuario As Long, ByVal Empresa As Long) As Long
        Dim Digitalizadas As Long = 0
        Try
            dig.Abrir(sqlc)
            Dim FilaActual, Max_Digitalizacion As Long
            Max_Digitalizacion = funcion.ExecuteScalar_Dig("SELECT ISNULL(MAX(CODIMAGEN),0) FROM MOVIIMAGEN")
            For FilaActual = 0 To dtImagen.Rows.Count - 1
                ' The scalar result is used as a string here, and a Length of 0 is taken to mean
                ' that no detail has this name.
                If funcion.ExecuteScalar_Dig("SELECT ISNULL(NOMBRE,'') AS NOMBRE FROM MOVIIMAGENDET WHERE NOMBRE = '" & Replace(dtImagen.Rows(FilaActual).Item("Nombre") & "", "'", "''") & "'").Length = 0 Then
                    ' Example: if the maximum is 40, the first new row gets 41 for both CODIMAGEN
                    ' and CODDETIMAGEN, and the next gets 42. Skipped rows do not use up a number.
                    Max_Digitalizacion = Max_Digitalizacion + 1
                    sql = ""
                    sql = "INSERT INTO MOVIIMAGEN(CODIMAGEN, CODSUCURSAL, CODUSUARIO, CODEMPRESA, FECGRA) VALUES( " & Max_Digitalizacion & ", " & Sucursal & ", " & Usuario & ", " & Empresa & ", GETDATE())"

                    cmd.Connection = sqlc
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    sql = ""
                    sql = "INSERT INTO MOVIIMAGENDET (CODDETIMAGEN, CODIMAGEN, IMAGEN, NOMBRE) VALUES( " & Max_Digitalizacion & ", " & Max_Digitalizacion & ", @ESCANEADO, '" & Replace(dtImagen.Rows(FilaActual).Item("NOMBRE") & "", "'", "''") & "') "
                    cmd.Connection = sqlc
                    cmd.CommandText = sql

                    ' The same parameter name is reused on every row, so clearing first leaves
                    ' exactly one @ESCANEADO on the shared cmd.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("@ESCANEADO", SqlDbType.Image).Value = dtImagen.Rows(FilaActual).Item("IMAGEN")
                    cmd.ExecuteNonQuery()
                    Digitalizadas = Digitalizadas + 1
                End If
            Next
            Return -1
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

#End Region
End Class
