Namespace Global.BD

    ''' <summary>
    ''' Opens connections on the main database, whose connection string is the host program's
    ''' "ABD" entry in its App.config.
    ''' </summary>
    Public Class ABD
        Protected Nombre As String = "ABD"

        ''' <summary>
        ''' Opens the given connection on this database, closing it first when it is still open
        ''' (a reader left by a dr method, or the other database).
        ''' </summary>
        Public Sub Abrir(ByVal sqlc As SqlConnection)
            If sqlc.State <> ConnectionState.Closed Then sqlc.Close()
            sqlc.ConnectionString = ConfigurationManager.ConnectionStrings(Nombre).ConnectionString
            sqlc.Open()
        End Sub

        Public Function Abrir() As SqlConnection
            Abrir = New SqlConnection
            Abrir(Abrir)
        End Function

        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The same on the digitalization database ("BDDIG" entry), where invoice images are kept.
    ''' </summary>
    Public Class BDDIG
        Inherits ABD

        Public Sub New()
            Nombre = "BDDIG"
        End Sub
    End Class

End Namespace
