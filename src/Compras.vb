' Holds the instance-wide state of the Compras partial class (helper objects, two SQL
' connection/command pairs, named DataTables and working values) that its other parts share
' between calls.
Imports BD
Imports Funcion
Imports System.Data.SqlClient
Imports VelneLin
Imports System.Data

Partial Public Class Compras
    Dim funcion As New Funcion.Funcion
    Dim auditoria As New VelneLin.Auditoria

    Dim ser As New BD.ABD
    ''' <summary>
    ''' The second connection/command pair lets another query run without disturbing this one;
    ''' myTrans stays Nothing until a transaction is begun.
    ''' </summary>
    Dim sqlc As New SqlClient.SqlConnection
    Dim cmd As New SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String
    Dim dig As New BD.BDDIG
    Dim cmd1 As New SqlCommand
    Dim sqlc1 As New SqlClient.SqlConnection

    ''' <summary>
    ''' Each table carries a fixed TableName and lives as long as the instance, so its rows persist
    ''' until cleared.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dt As New DataTable
    Dim dtImagenCodigo As New DataTable("IMAGENCODIGO")
    Dim dtImagen As New DataTable("IMAGEN")
    Dim dtDetalle As New DataTable("DETALLE")
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlDataAdapter
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim sentFuncion2 As New Funcion.Cadenas
    Dim costo_promedio As String
    Dim ds As DataSet
    ''' <summary>
    ''' These hold numbers as String, so arithmetic needs explicit conversion.
    ''' </summary>
    Dim porcentaje, cantidad, costo, poriva, ultimocosto, costoBruto, porcendes, codlineanegocio, _
     compra_verificada, costopp, costoppmaestro, costopp1, vencimiento As String
    Dim manejavenc As Long
    Dim dia, mes, anho As Integer

    Dim fecha As Date
    Dim dtFormaPago As New DataTable("FORMAPAGO")
    Dim dtCheque As New DataTable("CHEQUE")
    Dim dtTarjeta As New DataTable("TARJETA")
    Dim dtNotaCredito As New DataTable("NOTACREDITO")
    Dim dtRetencion As New DataTable("RETENCION")
    Dim dtAcumulado As New DataTable("ACUMULADO")
    Dim row As DataRow


End Class
