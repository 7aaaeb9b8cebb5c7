Imports System.Data.SqlClient

''' <summary>
''' Helpers shared by the plug-in: conversion of database values and the company's special
''' characters.
''' </summary>
Public Module Funciones
    ''' <summary>The special characters of the last company loaded: codigo is the character, texto its replacement.</summary>
    Public CaracEspeciales As DataTable

    ''' <summary>A database value as a VB value of the given type; DBNull gives the type's empty value.</summary>
    Public Function Sql2Vb(ByVal Valor As Object, ByVal Tipo As VariantType) As Object
        If Tipo = VariantType.String Then
            If IsDBNull(Valor) OrElse Valor Is Nothing Then Return ""
            Return CStr(Valor)
        End If
        If IsDBNull(Valor) Then Return Nothing
        Return Valor
    End Function

    ''' <summary>Loads the company's special characters from gen_tabcod (tipo CARAC.ESPECIALES).</summary>
    Public Sub CargarCaracEspeciales(ByVal StringConexion As String, ByVal Empresa As String)
        Using cn As New SqlConnection(StringConexion)
            Dim oCommand As New SqlCommand("SELECT codigo, texto FROM gen_tabcod WHERE empresa=@Empresa AND tipo=@Tipo", cn)
            oCommand.Parameters.AddWithValue("@Empresa", If(Empresa, ""))
            oCommand.Parameters.AddWithValue("@Tipo", "CARAC.ESPECIALES")
            Dim tabla As New DataTable
            Call New SqlDataAdapter(oCommand).Fill(tabla)
            CaracEspeciales = tabla
        End Using
    End Sub
End Module
