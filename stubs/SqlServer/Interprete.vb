' Stand-in for SQL Server: runs one T-SQL batch. Control flow and variables (DECLARE, SET,
' SELECT @v =, IF / ELSE, WHILE, BEGIN / END) are carried out here; every expression, read and
' write goes to PostgreSQL, with the T-SQL spellings that PostgreSQL lacks rewritten.

Public Class Tok
    ''' <summary>w word, v @variable, n number, s string, q [quoted] name, o operator</summary>
    Public Tipo As Char
    Public Texto As String
    ''' <summary>Upper-case text of words, numbers and operators; "" for the others.</summary>
    Public U As String

    Public Sub New(tipo As Char, texto As String)
        Me.Tipo = tipo
        Me.Texto = texto
        U = If(tipo = "w"c OrElse tipo = "n"c OrElse tipo = "o"c, texto.ToUpperInvariant(), "")
    End Sub
End Class

Public Class Interprete
    Private Shared ReadOnly Inicios As New HashSet(Of String) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END",
        "CREATE", "DROP", "ALTER", "TRUNCATE", "RETURN", "PRINT", "EXEC", "EXECUTE", ";"}
    Private ReadOnly ses As Sesion
    Private ReadOnly toks As List(Of Tok)
    Private ReadOnly vars As Dictionary(Of String, Variable)
    Private ReadOnly tokDone As Byte
    Private pos As Integer
    Private sb As StringBuilder
    Private pars As List(Of NpgsqlParameter)

    Public Sub New(s As Sesion, texto As String, v As Dictionary(Of String, Variable), enProc As Boolean)
        ses = s
        vars = v
        tokDone = If(enProc, &HFF, &HFD)
        toks = Tokens(texto)
    End Sub

    Private Shared Function Tokens(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        Dim sig = Function(k As Integer) If(k < s.Length, s(k), ChrW(0))
        Dim palabra = Function(c As Char) Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c = "@"c
        While i < s.Length
            Dim c = s(i)
            Dim j = i + 1
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso sig(j) = "-"c Then
                While j < s.Length AndAlso s(j) <> vbLf : j += 1 : End While
            ElseIf c = "/"c AndAlso sig(j) = "*"c Then
                j = s.IndexOf("*/", j + 1)
                j = If(j < 0, s.Length, j + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso sig(j) = "'"c) Then
                If c <> "'"c Then j += 1
                Dim t As New StringBuilder
                Do While j < s.Length
                    If s(j) = "'"c AndAlso sig(j + 1) = "'"c Then
                        t.Append("'"c) : j += 2
                    ElseIf s(j) = "'"c Then
                        j += 1 : Exit Do
                    Else
                        t.Append(s(j)) : j += 1
                    End If
                Loop
                r.Add(New Tok("s"c, t.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                j = s.IndexOf(If(c = "["c, "]"c, """"c), j)
                r.Add(New Tok("q"c, s.Substring(i + 1, j - i - 1)))
                j += 1
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While j < s.Length AndAlso palabra(s(j)) : j += 1 : End While
                r.Add(New Tok(If(c = "@"c, "v"c, "w"c), s.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(sig(j))) Then
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                r.Add(New Tok("n"c, s.Substring(i, j - i)))
            Else
                If "<>!".Contains(c) AndAlso "=<>".Contains(sig(j)) Then j += 1
                r.Add(New Tok("o"c, s.Substring(i, j - i)))
            End If
            i = j
        End While
        Return r
    End Function

    Public Function Correr() As Boolean
        Try
            While pos < toks.Count
                Sentencia(True)
            End While
            Return True
        Catch ex As Exception
            ' Any error ends the whole batch, so the statements after the failing one are not run.
            ' SQL Server ends only the statement for most errors and goes on with the next.
            Console.Error.WriteLine("statement: " & If(sb Is Nothing, "", sb.ToString()))
            ses.ErrorTds(ex)
            Return False
        End Try
    End Function

    Private Function U(i As Integer) As String
        Return If(i >= 0 AndAlso i < toks.Count, toks(i).U, "")
    End Function

    ''' <summary>Index of the first token from desde on that starts another statement. A SET
    ''' right after UPDATE, the SELECT of INSERT ... SELECT, and CASE ... ELSE ... END belong to
    ''' the statement.</summary>
    Private Function Fin(desde As Integer, Optional primero As String = "") As Integer
        Dim prof = 0, casos = 0, visto = False
        For i = desde To toks.Count - 1
            Dim t = toks(i)
            If t.U = "(" Then prof += 1
            If t.U = ")" Then prof -= 1
            If prof > 0 OrElse (t.Tipo <> "w"c AndAlso t.U <> ";") Then Continue For
            If t.U = "CASE" Then casos += 1
            If t.U = "END" AndAlso casos > 0 Then
                casos -= 1
                Continue For
            End If
            If t.U = "VALUES" Then visto = True
            If casos > 0 OrElse Not Inicios.Contains(t.U) Then Continue For
            If t.U = "SET" AndAlso primero = "UPDATE" AndAlso Not visto Then visto = True : Continue For
            If t.U = "IF" AndAlso U(i - 1) = "TABLE" Then Continue For
            If t.U = "SELECT" AndAlso (U(i - 1) = "UNION" OrElse U(i - 1) = "ALL") Then Continue For
            If t.U = "SELECT" AndAlso primero = "INSERT" AndAlso Not visto Then visto = True : Continue For
            Return i
        Next
        Return toks.Count
    End Function

    ''' <summary>Runs (correr) or only steps over (not correr) the statement at pos.</summary>
    Private Sub Sentencia(correr As Boolean)
        Dim t = toks(pos)
        Select Case If(t.Tipo = "w"c OrElse t.U = ";", t.U, "")
            Case ";"
                pos += 1
            Case "BEGIN"
                pos += 1
                While pos < toks.Count AndAlso Not (toks(pos).Tipo = "w"c AndAlso toks(pos).U = "END")
                    Sentencia(correr)
                End While
                pos += 1
            Case "IF"
                Dim a = pos + 1
                pos = Fin(a)
                Dim si = correr AndAlso Condicion(a, pos)
                Sentencia(si)
                If pos < toks.Count AndAlso toks(pos).Tipo = "w"c AndAlso toks(pos).U = "ELSE" Then
                    pos += 1
                    Sentencia(correr AndAlso Not si)
                End If
            ' BREAK and CONTINUE are not among the statement starts, so this loop never acts on
            ' them the way T-SQL does.
            Case "WHILE"
                Dim a = pos + 1, cuerpo = Fin(a)
                Do While correr AndAlso Condicion(a, cuerpo)
                    pos = cuerpo
                    Sentencia(True)
                Loop
                pos = cuerpo
                Sentencia(False)
            Case "DECLARE"
                pos += 1
                Do
                    Dim v As New Variable
                    Dim nombre = toks(pos).Texto
                    pos += If(U(pos + 1) = "AS", 2, 1)
                    Dim tipo = U(pos)
                    Dim args As New List(Of String)
                    pos += 1
                    If U(pos) = "(" Then
                        While U(pos) <> ")"
                            If U(pos) <> "(" AndAlso U(pos) <> "," Then args.Add(U(pos))
                            pos += 1
                        End While
                        pos += 1
                    End If
                    TipoPg(tipo, args, v)
                    If correr Then vars(nombre) = v
                    ' An initial value such as DECLARE @n int = 1 is not read here. The = ends the
                    ' list and then fails as a statement of its own, while SQL Server assigns the
                    ' value.
                    If U(pos) <> "," Then Exit Do
                    pos += 1
                Loop
            Case "SET"
                If toks(pos + 1).Tipo = "v"c Then
                    Dim nombre = toks(pos + 1).Texto, a = pos + 3
                    pos = Fin(a)
                    If correr Then Asignar({nombre}, {a}, {pos}, 0, 0)
                Else
                    pos = Fin(pos + 1)
                End If
            Case "END", "ELSE", ""
                Throw New InvalidOperationException("Incorrect syntax near '" & t.Texto & "'.")
            ' RETURN and PRINT end a statement for Fin but are not carried out here. They reach
            ' PostgreSQL as written, unlike SQL Server.
            Case Else
                Dim a = pos
                pos = Fin(pos + 1, t.U)
                If correr Then Datos(a, pos)
        End Select
    End Sub

    ''' <summary>The PostgreSQL type a declared T-SQL type is kept in.</summary>
    Private Shared Sub TipoPg(tipo As String, args As List(Of String), v As Variable)
        Select Case tipo
            Case "NUMERIC", "DECIMAL"
                v.Tipo = "numeric(" & If(args.Count > 0, args(0), "18") & "," & If(args.Count > 1, args(1), "0") & ")"
                v.DbTipo = NpgsqlDbType.Numeric
            ' BIT keeps any integer rather than turning non-zero values into 1, and TINYINT is not
            ' held to 0 to 255. SQL Server does both.
            Case "INT", "INTEGER", "SMALLINT", "TINYINT", "BIT"
                v.Tipo = "integer" : v.DbTipo = NpgsqlDbType.Integer
            Case "BIGINT"
                v.Tipo = "bigint" : v.DbTipo = NpgsqlDbType.Bigint
            ' DATE keeps a time of day and SMALLDATETIME is not rounded to the minute, unlike SQL
            ' Server.
            Case "DATETIME", "DATE", "SMALLDATETIME"
                v.Tipo = "timestamp" : v.DbTipo = NpgsqlDbType.Timestamp
            ' REAL is held as an 8-byte float, where SQL Server keeps 4 bytes.
            Case "FLOAT", "REAL"
                v.Tipo = "float8" : v.DbTipo = NpgsqlDbType.Double
            Case "IMAGE", "VARBINARY"
                v.Tipo = "bytea" : v.DbTipo = NpgsqlDbType.Bytea
            Case Else
                ' Unlisted types such as MONEY fall here as text, and CHAR(n) is not blank-padded.
                ' A CHAR or VARCHAR declared without a length is unbounded here, where SQL Server
                ' gives it length 1.
                v.Tipo = If(args.Count = 0 OrElse args(0) = "MAX", "text", "varchar(" & args(0) & ")")
                v.DbTipo = NpgsqlDbType.Text
        End Select
    End Sub

    Private Sub Nuevo(texto As String)
        sb = New StringBuilder(texto)
        pars = New List(Of NpgsqlParameter)
    End Sub

    Private Function Comando() As NpgsqlCommand
        Dim c As New NpgsqlCommand(sb.ToString(), ses.Pg)
        c.Parameters.AddRange(pars.ToArray())
        Return c
    End Function

    Private Function Condicion(a As Integer, b As Integer) As Boolean
        Nuevo("SELECT CASE WHEN (")
        Traducir(a, b)
        sb.Append(") THEN 1 ELSE 0 END")
        Return CInt(Comando().ExecuteScalar()) = 1
    End Function

    ''' <summary>SET @v = expr, or SELECT @a = x, @b = y [FROM ...]: each value is cast to its
    ''' variable's type by PostgreSQL; with a FROM, the last row read wins.</summary>
    Private Sub Asignar(nombres As String(), desde As Integer(), hasta As Integer(), restoDesde As Integer, restoHasta As Integer)
        Nuevo("SELECT ")
        For k = 0 To nombres.Length - 1
            If k > 0 Then sb.Append(", ")
            sb.Append("CAST((")
            Traducir(desde(k), hasta(k))
            sb.Append(") AS " & If(Var(nombres(k)).Tipo, "text") & ")")
        Next
        Traducir(restoDesde, restoHasta)
        Using r = Comando().ExecuteReader()
            While r.Read()
                For k = 0 To nombres.Length - 1
                    Var(nombres(k)).Valor = r.GetValue(k)
                Next
            End While
        End Using
    End Sub

    Private Function Var(nombre As String) As Variable
        Dim v As Variable = Nothing
        If Not vars.TryGetValue(nombre, v) Then Throw New InvalidOperationException("Must declare the scalar variable """ & nombre & """.")
        Return v
    End Function

    ''' <summary>SELECT, INSERT, UPDATE, DELETE, CREATE TABLE...: run by PostgreSQL; a SELECT's rows
    ''' go to the client, the others' counts.</summary>
    Private Sub Datos(a As Integer, b As Integer)
        If U(a) = "SELECT" AndAlso toks(a + 1).Tipo = "v"c AndAlso U(a + 2) = "=" Then
            Dim nombres As New List(Of String), desde As New List(Of Integer), hasta As New List(Of Integer)
            Dim i = a + 1
            Do
                nombres.Add(toks(i).Texto)
                desde.Add(i + 2)
                i = Siguiente(i + 2, b)
                hasta.Add(i)
                If U(i) <> "," Then Exit Do
                i += 1
            Loop
            Asignar(nombres.ToArray(), desde.ToArray(), hasta.ToArray(), i, b)
            Return
        End If
        Nuevo("")
        Traducir(a, b)
        Using c = Comando()
            If U(a) = "SELECT" Then
                Dim n As Long
                Using r = c.ExecuteReader()
                    n = ses.Resultado(r, Nombres(a, b))
                End Using
                ses.Done(tokDone, &H11, &HC1, n)
            Else
                ses.Done(tokDone, &H11, &HC3, Math.Max(c.ExecuteNonQuery(), 0))
                If U(a) = "CREATE" AndAlso U(a + 1) = "TABLE" Then Ortografia(a + 2, b)
            End If
        End Using
    End Sub

    ''' <summary>Index of the next depth-0 comma, closing parenthesis, FROM or end of statement
    ''' from i on.</summary>
    Private Function Siguiente(i As Integer, b As Integer) As Integer
        Dim prof = 0
        While i < b
            If prof = 0 AndAlso (U(i) = "," OrElse U(i) = ")" OrElse (toks(i).Tipo = "w"c AndAlso U(i) = "FROM")) Then Exit While
            If U(i) = "(" Then prof += 1
            If U(i) = ")" Then prof -= 1
            i += 1
        End While
        Return i
    End Function

    ''' <summary>The result column names as the select list spells them (alias, or the column's
    ''' own name); Nothing where the list has a *.</summary>
    Private Function Nombres(a As Integer, b As Integer) As List(Of String)
        Dim r As New List(Of String)
        Dim i = a + 1
        If U(i) = "DISTINCT" Then i += 1
        Do
            Dim j = Siguiente(i, b)
            If U(j - 1) = "*" Then Return Nothing
            Dim ultimo = toks(j - 1)
            If j - i >= 2 AndAlso U(j - 2) = "AS" Then
                r.Add(ultimo.Texto)
            ElseIf (ultimo.Tipo = "w"c OrElse ultimo.Tipo = "q"c) AndAlso (j - i = 1 OrElse U(j - 2) = "." OrElse (U(j - 2) = ")" AndAlso ultimo.U <> "END")) Then
                r.Add(ultimo.Texto)
            Else
                r.Add(Nothing)
            End If
            If U(j) <> "," Then Return r
            i = j + 1
        Loop
    End Function

    ''' <summary>Keeps the spelling of each new column as a comment, so SELECT * returns it.</summary>
    Private Sub Ortografia(i As Integer, b As Integer)
        Dim tabla = Ident(toks(i))
        Dim prof = 0
        For k = i + 1 To b - 2
            Dim inicio = (U(k) = "(" AndAlso prof = 0) OrElse (U(k) = "," AndAlso prof = 1)
            If U(k) = "(" Then prof += 1
            If U(k) = ")" Then prof -= 1
            If inicio AndAlso (toks(k + 1).Tipo = "w"c OrElse toks(k + 1).Tipo = "q"c) AndAlso
               Not {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(U(k + 1)) Then
                Dim col = toks(k + 1)
                ses.PgSql("COMMENT ON COLUMN " & tabla & "." & Ident(col) & " IS '" & col.Texto.Replace("'", "''") & "'")
                SyncLock ses.Ortografia
                    ' Spellings are kept by lower-case column name alone for the whole database.
                    ' Columns of two tables that differ only in case therefore share the last
                    ' spelling written, while SQL Server keeps each table's own names.
                    ses.Ortografia(col.Texto.ToLowerInvariant()) = col.Texto
                End SyncLock
            End If
        Next
    End Sub

    Private Shared Function Ident(t As Tok) As String
        Return If(t.Tipo = "q"c, """" & t.Texto.ToLowerInvariant() & """", t.Texto)
    End Function

    ''' <summary>Appends tokens a to b-1 as PostgreSQL text. Variables become typed parameters,
    ''' one for each use.</summary>
    Private Sub Traducir(a As Integer, b As Integer)
        Dim i = a
        While i < b
            Dim t = toks(i)
            If sb.Length > 0 AndAlso t.U <> "." AndAlso U(i - 1) <> "." Then sb.Append(" "c)
            Select Case t.Tipo
                Case "v"c
                    Dim v = Var(t.Texto)
                    pars.Add(New NpgsqlParameter With {.Value = v.Valor, .NpgsqlDbType = v.DbTipo})
                    sb.Append(If(v.Tipo Is Nothing, "$" & pars.Count, "CAST($" & pars.Count & " AS " & v.Tipo & ")"))
                Case "s"c
                    sb.Append("'" & t.Texto.Replace("'", "''") & "'")
                Case "q"c
                    sb.Append(Ident(t))
                Case "w"c
                    Select Case t.U
                        Case "ISNULL" : sb.Append("COALESCE")
                        Case "DATETIME", "SMALLDATETIME" : sb.Append("timestamp")
                        Case "IMAGE" : sb.Append("bytea")
                        Case "NVARCHAR" : sb.Append("varchar")
                        Case "TINYINT" : sb.Append("smallint")
                        Case "INSERT" : sb.Append(If(U(i + 1) = "INTO", "INSERT", "INSERT INTO"))
                        ' The seed and increment in parentheses are skipped, so numbering starts
                        ' at 1 and steps by 1. BY DEFAULT also accepts explicit values in an
                        ' INSERT, which SQL Server refuses unless IDENTITY_INSERT is on.
                        Case "IDENTITY"
                            sb.Append("GENERATED BY DEFAULT AS IDENTITY")
                            If U(i + 1) = "(" Then
                                While U(i) <> ")" : i += 1 : End While
                            End If
                        Case "CONVERT"
                            ' CONVERT(type, expr [, style]): style 103 is dd/mm/yyyy text.
                            Dim c1 = Siguiente(i + 2, b), c2 = Siguiente(c1 + 1, b)
                            Dim cierre = c2
                            If U(c2) = "," Then cierre = Siguiente(c2 + 1, b)
                            ' Any style other than 103 is dropped and the value is only cast,
                            ' while SQL Server formats the value by that style.
                            If U(c2) = "," AndAlso U(c2 + 1) = "103" Then
                                sb.Append("to_char((")
                                Traducir(c1 + 1, c2)
                                sb.Append("), 'DD/MM/YYYY')")
                            Else
                                sb.Append("CAST((")
                                Traducir(c1 + 1, c2)
                                sb.Append(") AS ")
                                Traducir(i + 2, c1)
                                sb.Append(")")
                            End If
                            i = cierre
                        Case Else : sb.Append(t.Texto)
                    End Select
                Case Else
                    sb.Append(t.Texto)
            End Select
            i += 1
        End While
    End Sub
End Class
