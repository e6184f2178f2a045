Imports System.Drawing

''' <summary>Invoice images in the digitalization database, and the image conversions.</summary>
Public Class ImagenTests

    ''' <summary>
    ''' The same length and seed always give the same bytes, so tests rebuild expected content
    ''' instead of storing it. A length of 0 gives an empty array.
    ''' </summary>
    Private Shared Function Bytes(largo As Integer, semilla As Integer) As Byte()
        Bytes = New Byte(largo - 1) {}
        Call New Random(semilla).NextBytes(Bytes)
    End Function

    <Fact>
    Public Sub Imagen_de_factura_se_guarda_lee_y_borra()
        Base.Preparar()
        Dim c As New Compras
        ' Different sizes and seeds make a mix-up between codes 500 and 501 fail the byte
        ' comparison.
        Dim primera = Bytes(20000, 1), segunda = Bytes(9000, 2)
        Assert.True(c.insertarDigitalizacionFact(1, 500, primera))
        Assert.True(c.insertarDigitalizacionFact(1, 501, segunda))
        Assert.Equal(primera, CType(c.DsRecorrerImagen(500, 1).Rows(0)("IMAGEN"), Byte()))
        Assert.Equal(segunda, CType(c.DsRecorrerImagen(501, 1).Rows(0)("IMAGEN"), Byte()))
        Assert.True(New Compras().EliminarDigitalizacion(1, 500))
        Assert.Equal(0, New Compras().DsRecorrerImagen(500, 1).Rows.Count)
        Assert.Equal(1, New Compras().DsRecorrerImagen(501, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub Escaneos_se_registran_una_vez_y_se_listan_hasta_asignarse()
        Base.Preparar()
        Dim c As New Compras
        Dim escaneos = Tabla("Nombre,FechaCreacion,FechaModificacion,IMAGEN",
            {"a.jpg", "01/12/2026 10:00:00", "02/12/2026 11:30:00", Bytes(12000, 3)}, {"b.jpg", "01/12/2026 10:05:00", "01/12/2026 10:05:00", Bytes(100, 4)})
        Assert.True(c.insertarDigitalizacion(escaneos, 1, 9, 1))
        ' AcceptChanges after Delete removes a.jpg from the table. The second call therefore gets
        ' b.jpg again plus the new c.jpg, and the count of 3 means b.jpg was not stored twice.
        escaneos.Rows(0).Delete()
        escaneos.Rows.Add("c.jpg", "03/12/2026 09:00:00", "03/12/2026 09:00:00", Bytes(50, 5))
        escaneos.AcceptChanges()
        Assert.True(c.insertarDigitalizacion(escaneos, 1, 9, 1))
        Dim codigos = From r As DataRow In c.DsRecorrerImagen_Asignar(1, 9).Rows Select CLng(r("COD"))
        Assert.Equal(3, codigos.Count())
        ' The smallest code is expected to be a.jpg, the first row inserted, which the byte check
        ' then confirms.
        Dim primero = codigos.Min()
        Assert.Equal(Bytes(12000, 3), CType(c.DsRecorrerImagen_Asignar_IMAGEN(primero).Rows(0)("IMAGEN"), Byte()))
        ' A row in MOVIIMAGENMOVI marks the image as assigned, which removes it from the Asignar
        ' list.
        Ejecutar("BDDIG", "INSERT INTO MOVIIMAGENMOVI VALUES (" & primero & ")")
        Assert.DoesNotContain(primero, From r As DataRow In c.DsRecorrerImagen_Asignar(1, 9).Rows Select CLng(r("COD")))

        Dim nuevos = Tabla("Nombre,IMAGEN", {"b.jpg", Bytes(10, 6)}, {"d.jpg", Bytes(9000, 7)})
        ' b.jpg already exists and d.jpg is new, so the unassigned list grows from 2 (b, c) back
        ' to 3.
        Assert.Equal(-1, c.insertarDigitalizacion_NUEVO(nuevos, 1, 9, 1))
        Assert.Equal(3, c.DsRecorrerImagen_Asignar(1, 9).Rows.Count)
        Assert.Equal(Bytes(9000, 7), CType(c.DsRecorrerImagen_Asignar_IMAGEN(CLng(New Funcion.Funcion().ExecuteScalar_Dig("SELECT CODIMAGEN FROM MOVIIMAGENDET WHERE NOMBRE = 'd.jpg'"))).Rows(0)("IMAGEN"), Byte()))
    End Sub

    <Fact>
    Public Sub Imagen_a_bytes_y_de_vuelta()
        Dim c As New Compras
        ' A blank bitmap must come back from the round trip with its 40×30 size.
        Dim imagen = c.ByteArrayToImage(c.ImageToByteArray(New Bitmap(40, 30)))
        Assert.Equal(New Size(40, 30), imagen.Size)
    End Sub
End Class
