Imports System.Data.SqlClient

''' <summary>
''' A small helper over SqlClient: one connection, the statement tSql and the parameters added
''' since the last ClearParameter. Open may be called again after Close.
''' </summary>
Public Class SQL
    Private Conexion As SqlConnection
    Private ReadOnly Parametros As New Dictionary(Of String, Object)
    Public tSql As String

    Public Sub Open(ByVal StringConexion As String)
        Close()
        Conexion = New SqlConnection(StringConexion)
        Conexion.Open()
    End Sub

    Public Sub Close()
        If Conexion IsNot Nothing Then Conexion.Close()
    End Sub

    Public Sub ClearParameter()
        Parametros.Clear()
    End Sub

    Public Sub AddParameter(ByVal Nombre As String, ByVal Valor As Object)
        Parametros(Nombre) = Valor
    End Sub

    Public Function ExecuteSql() As SqlDataReader
        Dim oCommand As New SqlCommand(tSql, Conexion)
        For Each p In Parametros
            oCommand.Parameters.AddWithValue(p.Key, p.Value)
        Next
        Return oCommand.ExecuteReader()
    End Function
End Class
