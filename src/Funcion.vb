Namespace Global.Funcion

    ''' <summary>
    ''' Lookups on the company's tables. Each call opens and closes its own connection.
    ''' </summary>
    Public Class Funcion

        ''' <summary>
        ''' Highest value of campo in tabla, 0 when the table is empty.
        ''' </summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Return CLng(Escalar(New BD.ABD, "SELECT ISNULL(MAX(" & campo & "), 0) FROM " & tabla, Nothing, Nothing))
        End Function

        ''' <summary>
        ''' campoRetorno of the company's row whose campoBusqueda equals valor, 0 when there is
        ''' none. campoBusqueda may carry conditions of its own, as in "PAGOS = 1 AND NCREDITO".
        ''' </summary>
        Public Function Validar_Tabla(ByVal campoRetorno As String, ByVal tabla As String, ByVal campoBusqueda As String, ByVal valor As Object, ByVal codigo_empresa As Long) As Long
            Dim resultado As Object = Escalar(New BD.ABD, "SELECT " & campoRetorno & " FROM " & tabla & " WHERE " & campoBusqueda & " = @VALOR AND CODEMPRESA = @CODEMPRESA", valor, codigo_empresa)
            If resultado Is Nothing OrElse IsDBNull(resultado) Then Return 0
            Return CLng(resultado)
        End Function

        ''' <summary>
        ''' The same lookup as Validar_Tabla, returning the text, "" when there is none.
        ''' </summary>
        Public Function Descripcion_Tabla(ByVal campoRetorno As String, ByVal tabla As String, ByVal campoBusqueda As String, ByVal valor As Object, ByVal codigo_empresa As Long) As String
            Dim resultado As Object = Escalar(New BD.ABD, "SELECT " & campoRetorno & " FROM " & tabla & " WHERE " & campoBusqueda & " = @VALOR AND CODEMPRESA = @CODEMPRESA", valor, codigo_empresa)
            Return If(resultado Is Nothing, "", resultado & "")
        End Function

        ''' <summary>
        ''' First value of the query on the digitalization database as text, "" for no row.
        ''' </summary>
        Public Function ExecuteScalar_Dig(ByVal sql As String) As String
            Dim resultado As Object = Escalar(New BD.BDDIG, sql, Nothing, Nothing)
            Return If(resultado Is Nothing, "", resultado & "")
        End Function

        Private Function Escalar(ByVal ser As BD.ABD, ByVal sql As String, ByVal valor As Object, ByVal codigo_empresa As Object) As Object
            Dim sqlc As SqlConnection = ser.Abrir()
            Try
                Dim cmd As New SqlCommand(sql, sqlc)
                If codigo_empresa IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@VALOR", valor)
                    cmd.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa)
                End If
                Return cmd.ExecuteScalar()
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Text helpers of the program; the purchases module only creates one.
    ''' </summary>
    Public Class Cadenas
    End Class

End Namespace
