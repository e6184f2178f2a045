' Stand-in for SQL Server: one client connection. Reads TDS messages (PRELOGIN, LOGIN7, SQL batch,
' RPC sp_executesql, transaction manager requests, attention) and writes the response tokens.

''' <summary>A growing byte buffer with the little-endian writers that TDS tokens need.</summary>
Public Class Buf
    Public ReadOnly M As New MemoryStream

    Public Function B(ParamArray v As Byte()) As Buf
        M.Write(v, 0, v.Length)
        Return Me
    End Function

    Public Function U16(v As Integer) As Buf
        Return B(CByte(v And 255), CByte((v >> 8) And 255))
    End Function

    Public Function I32(v As Integer) As Buf
        Return B(BitConverter.GetBytes(v))
    End Function

    Public Function I64(v As Long) As Buf
        Return B(BitConverter.GetBytes(v))
    End Function

    Public Function BVar(s As String) As Buf
        B(CByte(s.Length))
        Return B(Encoding.Unicode.GetBytes(s))
    End Function

    Public Function UsVar(s As String) As Buf
        U16(s.Length)
        Return B(Encoding.Unicode.GetBytes(s))
    End Function

    ''' <summary>A token whose body follows a two-byte length.</summary>
    Public Function Token(tipo As Byte, cuerpo As Buf) As Buf
        B(tipo).U16(CInt(cuerpo.M.Length))
        Return B(cuerpo.M.ToArray())
    End Function

    ''' <summary>A PLP value: total length, one chunk, terminator.</summary>
    Public Function Plp(v As Byte()) As Buf
        If v Is Nothing Then Return I64(-1)
        I64(v.Length)
        If v.Length > 0 Then I32(v.Length).B(v)
        Return I32(0)
    End Function
End Class

''' <summary>A T-SQL variable or sp_executesql parameter. Tipo is the PostgreSQL type it is cast
''' to where it is used; Nothing leaves the type to PostgreSQL (text sent as unknown).</summary>
Public Class Variable
    Public Tipo As String
    Public DbTipo As NpgsqlDbType
    Public Valor As Object = DBNull.Value
End Class

Public Class Sesion
    Private Shared ReadOnly Colacion As Byte() = {9, 4, &HD0, 0, &H34}
    Private Shared ReadOnly Ortografias As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private ReadOnly cadenaPg As String
    Private tamPaquete As Integer = 4096
    Private enTransaccion As Boolean
    Public Pg As NpgsqlConnection
    ''' <summary>Column spellings of the tables of this database, by lower-case name.</summary>
    Public Ortografia As Dictionary(Of String, String)
    Public ReadOnly Salida As New Buf

    Public Sub New(c As TcpClient, pg As String)
        cliente = c
        red = c.GetStream()
        cadenaPg = pg
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte, reinicio As Boolean
                Dim d = LeerMensaje(tipo, reinicio)
                If d Is Nothing Then Exit Do
                If reinicio Then Reiniciar()
                Select Case tipo
                    Case &H12 : Prelogin()
                    Case &H10 : Login(d)
                    Case &H1 : Ejecutar(Encoding.Unicode.GetString(d, BitConverter.ToInt32(d, 0), d.Length - BitConverter.ToInt32(d, 0)), New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase), False)
                    Case &H3 : Rpc(d)
                    Case &HE : Transaccion(d)
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                End Select
                Enviar()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("session ended: " & ex.Message)
        Finally
            cliente.Close()
            If Pg IsNot Nothing Then Pg.Dispose()
        End Try
    End Sub

    Private Function LeerMensaje(ByRef tipo As Byte, ByRef reinicio As Boolean) As Byte()
        Dim msg As New MemoryStream
        Dim cab(7) As Byte
        reinicio = False
        Do
            If Not Leer(cab) Then Return Nothing
            tipo = cab(0)
            ' Both the reset bit (0x08) and the reset-keeping-transaction bit (0x10) set reinicio.
            ' Reiniciar therefore rolls back even when the client asked to keep its transaction,
            ' which SQL Server keeps.
            If (cab(1) And &H18) <> 0 Then reinicio = True
            Dim cuerpo(cab(2) * 256 + cab(3) - 9) As Byte
            If Not Leer(cuerpo) Then Return Nothing
            msg.Write(cuerpo, 0, cuerpo.Length)
            If (cab(1) And 1) <> 0 Then Return msg.ToArray()
        Loop
    End Function

    Private Function Leer(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim r = red.Read(b, n, b.Length - n)
            If r = 0 Then Return False
            n += r
        End While
        Return True
    End Function

    ''' <summary>Sends what Salida holds as one response message, split into packets.</summary>
    Private Sub Enviar()
        Dim d = Salida.M.ToArray()
        Salida.M.SetLength(0)
        If d.Length = 0 Then Return
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(tamPaquete - 8, d.Length - pos)
            Dim cab As Byte() = {4, If(pos + n >= d.Length, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id Mod 256), 0}
            red.Write(cab, 0, 8)
            red.Write(d, pos, n)
            pos += n
            id += 1
        Loop Until pos >= d.Length
    End Sub

    Private Sub Prelogin()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, MARS (off)
        Salida.B(0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF)
        Salida.B(15, 0, 7, &HD0, 0, 0, 2, 0, 0)
    End Sub

    Private Sub Login(d As Byte())
        ' Only the packet size and database name are read from LOGIN7. The user name and password
        ' are never checked, while SQL Server refuses a wrong login.
        Dim tam = BitConverter.ToInt32(d, 8)
        If tam >= 512 AndAlso tam <= 32767 Then tamPaquete = tam
        Dim base = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        ' An empty name opens master, where SQL Server opens the login's default database.
        If base = "" Then base = "master"
        AbrirPg(base.ToLowerInvariant())
        Salida.Token(&HE3, New Buf().B(1).BVar(base).BVar("master"))
        Salida.Token(&HE3, New Buf().B(7, 5).B(Colacion).B(0))
        Salida.Token(&HAD, New Buf().B(1, &H74, 0, 0, 4).BVar("SQL Server stand-in").B(15, 0, 7, &HD0))
        Salida.Token(&HE3, New Buf().B(4).BVar(tamPaquete.ToString()).BVar("4096"))
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>Opens this session's PostgreSQL connection, creating the database on first use
    ''' with the T-SQL functions and the text + operator that PostgreSQL lacks.</summary>
    Private Sub AbrirPg(base As String)
        SyncLock Ortografias
            If Not Ortografias.ContainsKey(base) Then
                Using adm As New NpgsqlConnection(cadenaPg & ";Database=postgres;Pooling=false")
                    adm.Open()
                    Dim existe As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = $1", adm)
                    existe.Parameters.Add(New NpgsqlParameter With {.Value = base})
                    ' A missing database is created here, while SQL Server refuses the login.
                    If existe.ExecuteScalar() Is Nothing Then
                        Call New NpgsqlCommand("CREATE DATABASE """ & base & """ ENCODING 'UTF8' TEMPLATE template0", adm).ExecuteNonQuery()
                        Call New NpgsqlCommand("ALTER DATABASE """ & base & """ SET DateStyle = 'ISO, DMY'", adm).ExecuteNonQuery()
                        Using nueva As New NpgsqlConnection(cadenaPg & ";Database=" & base & ";Pooling=false")
                            nueva.Open()
                            Call New NpgsqlCommand(
                                "CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)';" &
                                "CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql AS 'SELECT length(rtrim($1))';" &
                                "CREATE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql AS 'SELECT repeat($1, $2)';" &
                                "CREATE FUNCTION rtrim(numeric) RETURNS text LANGUAGE sql AS 'SELECT $1::text';" &
                                "CREATE FUNCTION ltrim(numeric) RETURNS text LANGUAGE sql AS 'SELECT $1::text';" &
                                "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);", nueva).ExecuteNonQuery()
                        End Using
                    End If
                End Using
                Dim nombres As New Dictionary(Of String, String)
                Using c As New NpgsqlConnection(cadenaPg & ";Database=" & base & ";Pooling=false")
                    c.Open()
                    Using r = New NpgsqlCommand("SELECT a.attname, d.description FROM pg_description d JOIN pg_attribute a ON a.attrelid = d.objoid AND a.attnum = d.objsubid", c).ExecuteReader()
                        While r.Read()
                            nombres(r.GetString(0)) = r.GetString(1)
                        End While
                    End Using
                End Using
                Ortografias(base) = nombres
            End If
            Ortografia = Ortografias(base)
        End SyncLock
        Pg = New NpgsqlConnection(cadenaPg & ";Database=" & base & ";Pooling=false")
        Pg.Open()
    End Sub

    ''' <summary>The reset flag of a reused pooled connection: whatever its last user left open is
    ''' rolled back.</summary>
    Private Sub Reiniciar()
        ' Only an open transaction is undone. SQL Server's reset also drops temporary tables and
        ' restores session settings.
        If enTransaccion Then PgSql("ROLLBACK")
        enTransaccion = False
        Salida.Token(&HE3, New Buf().B(18, 0, 0))
    End Sub

    Public Sub PgSql(sql As String)
        Call New NpgsqlCommand(sql, Pg).ExecuteNonQuery()
    End Sub

    Private Sub Transaccion(d As Byte())
        Dim p = BitConverter.ToInt32(d, 0)
        Try
            ' The isolation level sent with a begin request is ignored. Other requests, a
            ' savepoint (9) among them, do nothing here but still get a DONE.
            Select Case BitConverter.ToUInt16(d, p)
                Case 5
                    PgSql("BEGIN")
                    enTransaccion = True
                    Salida.Token(&HE3, New Buf().B(8, 8).I64(1).B(0))
                Case 7
                    PgSql("COMMIT")
                    enTransaccion = False
                    Salida.Token(&HE3, New Buf().B(9, 0, 8).I64(1))
                Case 8
                    PgSql("ROLLBACK")
                    enTransaccion = False
                    Salida.Token(&HE3, New Buf().B(10, 0, 8).I64(1))
            End Select
            Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            ErrorTds(ex)
            Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub Rpc(d As Byte())
        Dim p = BitConverter.ToInt32(d, 0)
        Dim largo = BitConverter.ToUInt16(d, p)
        p += If(largo = &HFFFF, 4, 2 + largo * 2) + 2
        Dim valores As New List(Of KeyValuePair(Of String, Variable))
        While p < d.Length
            Dim nombre = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
            p += 2 + d(p) * 2
            valores.Add(New KeyValuePair(Of String, Variable)(nombre, LeerValor(d, p)))
        End While
        Dim vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
        ' The procedure name is never checked, so every RPC runs as sp_executesql. Its second
        ' value, the parameter declarations, is skipped, and each parameter's type comes from the
        ' value sent.
        For i = 2 To valores.Count - 1
            vars(valores(i).Key) = valores(i).Value
        Next
        Ejecutar(CStr(valores(0).Value.Valor), vars, True)
    End Sub

    ''' <summary>One RPC parameter value, with the PostgreSQL type it travels as.</summary>
    Private Function LeerValor(d As Byte(), ByRef p As Integer) As Variable
        Dim v As New Variable
        Dim t = d(p)
        p += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H30, &H34, &H38, &H7F, &H32, &H3E, &H3B, &H3D
                Dim n As Integer
                Select Case t
                    Case &H30, &H32 : n = 1
                    Case &H34 : n = 2
                    Case &H38, &H3B : n = 4
                    Case &H7F, &H3E, &H3D : n = 8
                    Case Else
                        n = d(p + 1)
                        p += 2
                End Select
                Dim clase = If(t = &H6D OrElse t = &H3E OrElse t = &H3B, "f", If(t = &H6F OrElse t = &H3D, "t", "i"))
                v.DbTipo = If(clase = "f", NpgsqlDbType.Double, If(clase = "t", NpgsqlDbType.Timestamp, If(n = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)))
                If n > 0 AndAlso clase = "f" Then
                    v.Valor = If(n = 4, CDbl(BitConverter.ToSingle(d, p)), BitConverter.ToDouble(d, p))
                ElseIf n > 0 AndAlso clase = "t" Then
                    v.Valor = If(n = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, p)).AddMinutes(BitConverter.ToUInt16(d, p + 2)),
                                 New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, p + 4) / 0.3)))
                ElseIf n > 0 Then
                    v.Valor = If(n = 1, CInt(d(p)), If(n = 2, CInt(BitConverter.ToInt16(d, p)), If(n = 4, BitConverter.ToInt32(d, p), CObj(BitConverter.ToInt64(d, p)))))
                End If
                p += n
            Case &H6A, &H6C
                Dim escala = d(p + 2)
                Dim n = d(p + 3)
                p += 4
                v.DbTipo = NpgsqlDbType.Numeric
                If n > 0 Then
                    Dim m As New BigInteger(d.AsSpan(p + 1, n - 1), isUnsigned:=True)
                    Dim valor = CDec(m) / CDec(BigInteger.Pow(10, escala))
                    v.Valor = If(d(p) = 0, -valor, valor)
                End If
                p += n
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD, &H22, &H23, &H63
                Dim texto = t <> &HA5 AndAlso t <> &HAD AndAlso t <> &H22
                Dim plp = False
                Dim bytes As Byte() = Nothing
                If t = &H22 OrElse t = &H23 OrElse t = &H63 Then
                    p += 4
                Else
                    plp = BitConverter.ToUInt16(d, p) = &HFFFF
                    p += 2
                End If
                If texto Then p += 5
                If plp Then
                    Dim total = BitConverter.ToUInt64(d, p)
                    p += 8
                    If total <> UInt64.MaxValue Then
                        Dim ms As New MemoryStream
                        Do
                            Dim c = BitConverter.ToInt32(d, p)
                            p += 4
                            If c = 0 Then Exit Do
                            ms.Write(d, p, c)
                            p += c
                        Loop
                        bytes = ms.ToArray()
                    End If
                Else
                    Dim n As Integer
                    If t = &H22 OrElse t = &H23 OrElse t = &H63 Then
                        n = BitConverter.ToInt32(d, p)
                        p += 4
                    Else
                        n = BitConverter.ToUInt16(d, p)
                        p += 2
                        If n = &HFFFF Then n = -1
                    End If
                    If n >= 0 Then bytes = d.AsSpan(p, n).ToArray()
                    p += Math.Max(n, 0)
                End If
                If Not texto Then
                    v.DbTipo = NpgsqlDbType.Bytea
                    If bytes IsNot Nothing Then v.Valor = bytes
                Else
                    v.DbTipo = NpgsqlDbType.Unknown
                    ' The 5 collation bytes are skipped, so 8-bit text is always read as Latin-1.
                    ' SQL Server decodes it by the collation's code page.
                    If bytes IsNot Nothing Then v.Valor = If(t = &HE7 OrElse t = &HEF OrElse t = &H63, Encoding.Unicode.GetString(bytes), Encoding.Latin1.GetString(bytes))
                End If
            Case Else
                ' Nothing catches this per message, so an unsupported type such as GUID ends the
                ' session, where SQL Server returns an error.
                Throw New NotSupportedException("parameter type 0x" & t.ToString("X2"))
        End Select
        Return v
    End Function

    Private Sub Ejecutar(texto As String, vars As Dictionary(Of String, Variable), enProc As Boolean)
        Dim correcto = New Interprete(Me, texto, vars, enProc).Correr()
        If enProc Then
            ' Only a return status of 0 is sent, and OUTPUT parameters get no RETURNVALUE tokens,
            ' unlike SQL Server.
            Salida.B(&H79).I32(0)
            Done(&HFE, If(correcto, 0, 2), &HE0, 0)
        Else
            Done(&HFD, If(correcto, 0, 2), 0, 0)
        End If
    End Sub

    Public Sub Done(tok As Byte, estado As Integer, comando As Integer, filas As Long)
        Salida.B(tok).U16(estado).U16(comando).I64(filas)
    End Sub

    Public Sub ErrorTds(ex As Exception)
        Dim msg = If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)
        Console.Error.WriteLine("error: " & msg)
        Salida.Token(&HAA, New Buf().I32(50000).B(1, 16).UsVar(msg).BVar("SqlServer").BVar("").I32(1))
    End Sub

    ''' <summary>Writes a result set: COLMETADATA then one ROW for each row. Numbers keep the
    ''' precision and scale PostgreSQL declares; without one, the largest scale in the rows.</summary>
    Public Function Resultado(r As NpgsqlDataReader, nombres As List(Of String)) As Long
        Dim n = r.FieldCount
        Dim filas As New List(Of Object())
        While r.Read()
            Dim f(n - 1) As Object
            r.GetValues(f)
            filas.Add(f)
        End While
        Dim clases(n - 1) As Char, escalas(n - 1) As Integer, precisiones(n - 1) As Integer
        Salida.B(&H81).U16(n)
        For i = 0 To n - 1
            Dim tipo = r.GetFieldType(i)
            ' An expression without an alias takes the name PostgreSQL gives it, such as count or
            ' ?column?, where SQL Server sends an empty name.
            Dim nombre = If(nombres IsNot Nothing AndAlso nombres.Count = n AndAlso nombres(i) IsNot Nothing, nombres(i), r.GetName(i))
            Dim escrito As String = Nothing
            If (nombres Is Nothing OrElse nombres.Count <> n OrElse nombres(i) Is Nothing) AndAlso Ortografia.TryGetValue(nombre, escrito) Then nombre = escrito
            ' Every column is flagged nullable, whatever its definition.
            Salida.I32(0).U16(1)
            ' A smallint column is sent as a 4-byte int.
            If tipo Is GetType(Short) OrElse tipo Is GetType(Integer) Then
                clases(i) = "i"c : Salida.B(&H26, 4)
            ElseIf tipo Is GetType(Long) Then
                clases(i) = "l"c : Salida.B(&H26, 8)
            ElseIf tipo Is GetType(Decimal) Then
                clases(i) = "d"c
                Dim m = Text.RegularExpressions.Regex.Match(r.GetDataTypeName(i), "\((\d+),(\d+)\)")
                If m.Success Then
                    precisiones(i) = CInt(m.Groups(1).Value) : escalas(i) = CInt(m.Groups(2).Value)
                Else
                    precisiones(i) = 38
                    For Each f In filas
                        If Not IsDBNull(f(i)) Then escalas(i) = Math.Max(escalas(i), (Decimal.GetBits(CDec(f(i)))(3) >> 16) And 255)
                    Next
                End If
                Salida.B(&H6C, 17, CByte(precisiones(i)), CByte(escalas(i)))
            ElseIf tipo Is GetType(Double) OrElse tipo Is GetType(Single) Then
                clases(i) = "f"c : Salida.B(&H6D, 8)
            ElseIf tipo Is GetType(Boolean) Then
                clases(i) = "b"c : Salida.B(&H68, 1)
            ElseIf tipo Is GetType(DateTime) Then
                clases(i) = "t"c : Salida.B(&H6F, 8)
            ElseIf tipo Is GetType(Byte()) Then
                clases(i) = "x"c : Salida.B(&HA5).U16(&HFFFF)
            Else
                clases(i) = "s"c
                For Each f In filas
                    If Not IsDBNull(f(i)) AndAlso f(i).ToString().Length > 4000 Then clases(i) = "S"c
                Next
                ' Every text column, char and varchar included, is sent as nvarchar(4000), or as
                ' nvarchar(max) once a value passes 4000 characters.
                Salida.B(&HE7).U16(If(clases(i) = "S"c, &HFFFF, 8000)).B(Colacion)
            End If
            Salida.BVar(nombre)
        Next
        For Each f In filas
            Salida.B(&HD1)
            For i = 0 To n - 1
                Dim v = f(i)
                Dim nulo = IsDBNull(v)
                Select Case clases(i)
                    Case "i"c : If nulo Then Salida.B(0) Else Salida.B(4).I32(CInt(v))
                    Case "l"c : If nulo Then Salida.B(0) Else Salida.B(8).I64(CLng(v))
                    Case "f"c : If nulo Then Salida.B(0) Else Salida.B(8).B(BitConverter.GetBytes(CDbl(v)))
                    Case "b"c : If nulo Then Salida.B(0) Else Salida.B(1, If(CBool(v), 1, 0))
                    Case "t"c
                        If nulo Then
                            Salida.B(0)
                        Else
                            Dim fecha = CDate(v)
                            Dim tics = CLng(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3))
                            Dim dias = (fecha.Date - New DateTime(1900, 1, 1)).Days
                            If tics >= 25920000 Then dias += 1 : tics = 0
                            Salida.B(8).I32(dias).B(BitConverter.GetBytes(CUInt(tics)))
                        End If
                    Case "d"c
                        If nulo Then
                            Salida.B(0)
                        Else
                            Dim bits = Decimal.GetBits(CDec(v))
                            Dim m = (New BigInteger(bits(2) And &HFFFFFFFFL) << 64) + (New BigInteger(bits(1) And &HFFFFFFFFL) << 32) + New BigInteger(bits(0) And &HFFFFFFFFL)
                            Dim e = (bits(3) >> 16) And 255
                            m = If(e <= escalas(i), m * BigInteger.Pow(10, escalas(i) - e), m / BigInteger.Pow(10, e - escalas(i)))
                            Dim mag(15) As Byte
                            Dim bytes = m.ToByteArray(isUnsigned:=True)
                            Array.Copy(bytes, mag, Math.Min(16, bytes.Length))
                            Salida.B(17, If(bits(3) < 0, 0, 1)).B(mag)
                        End If
                    Case "x"c : Salida.Plp(If(nulo, Nothing, CType(v, Byte())))
                    Case "S"c : Salida.Plp(If(nulo, Nothing, Encoding.Unicode.GetBytes(v.ToString())))
                    Case Else
                        If nulo Then
                            Salida.U16(&HFFFF)
                        Else
                            Dim bytes = Encoding.Unicode.GetBytes(v.ToString())
                            Salida.U16(bytes.Length).B(bytes)
                        End If
                End Select
            Next
        Next
        Return filas.Count
    End Function
End Class
