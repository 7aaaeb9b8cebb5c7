' Completes an electronic tax document (DTE) XML in place with data read from the company database
' before it is sent on. The caller sets the key properties (company, document type as text and as
' number, correlative, connection string) and then calls CompletarXmlPE, which delegates to
' AgregarReferencia. AgregarReferencia uses two connections: the shared SQL helper OBD and its own
' SqlConnection. Through them it writes due dates, payment text, contact, an Adicional/NodosA
' block, lot numbers, line prices and ImptoReten totals, and can fold all detail lines into one.
' Types 110, 111 and 112 are written under /DTE/Exportaciones; every other type is written under
' /DTE/Documento.
Imports System.Text
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Implements the IServicesPE contract. Every query in the class is keyed by TEmpresa, TTipodocto
''' and ICorrelativo, so these properties must be set before CompletarXmlPE is called.
''' </summary>
Public Class LanreVan
    Implements ILanreVan.IServicesPE

    ''' <summary>
    ''' OBD is shared by AgregarReferencia and IsEmisorAcepta. IsEmisorAcepta closes OBD when it
    ''' finishes, so AgregarReferencia calls it before reopening OBD for its own queries.
    ''' </summary>
    Dim OBD As New SQL
    Private mTEmpresa As String
    Private mTTipodocto As String
    Private mICorrelativo As String
    Private mStringSqlConnection As String
    ''' <summary>
    ''' The numeric type only chooses XML paths and branches, while the text type mTTipodocto is
    ''' what goes into SQL. Nothing derives one from the other, so the caller must set both for the
    ''' same document.
    ''' </summary>
    Private mITipoDocto As Long
    Private mINroDocto As String
    Private mIdSetPruebas As String
    Private mOnDebug As Boolean
    ''' <summary>
    ''' Refreshed at the start of each AgregarReferencia call from the FE.EMISORFE configuration
    ''' row.
    ''' </summary>
    Private EmisorAcepta As Boolean = False


    ''' <summary>
    ''' Edits xmldte in place and returns that same instance. Any failure outside the ImptoReten
    ''' block propagates to the caller. Both connections are closed in Finally either way.
    ''' </summary>
    Public Function AgregarReferencia(ByRef xmldte As XmlDocument) As XmlDocument
        Dim i As Integer = 0
        Dim nodeRef As XmlNodeList
        Dim node As XmlNode
        Dim Line As Integer = 1
        Dim dr As SqlDataReader
        Dim oCommand As SqlCommand
        Dim SqlStr As New StringBuilder
        Dim IncluyeImpuesto As Integer = 0
        Dim MontoTotal As Double = 0
        Dim Marca As String = ""
        Dim NewItem As XmlElement
        Dim NewItemReceptor As XmlElement
        Dim NbrLugarDestino As String = ""
        Dim CodTrasladoDesc As String = ""
        Dim CodTituloDesc As String = ""
        Dim CodChoferDesc As String = ""
        Dim Consulta As String = ""

        ' This second connection runs the ad hoc SqlCommand queries alongside OBD. Only one reader
        ' can be open on it at a time, which is why each dr or reader2 is closed before the next
        ' ExecuteReader on SQLMT.
        Dim SQLMT = New SqlConnection(StringSqlConnection)
        SQLMT.Open()
        ' SQLMT and OBD are closed in Finally, whether the document is completed or an error propagates.
        Try

        Dim nodoDetalle As XmlNode

        Dim nodosDetalle As XmlNodeList = xmldte.SelectNodes("/DTE/Documento/Detalle")
        Dim nodosDetalleExport As XmlNodeList = xmldte.SelectNodes("/DTE/Exportaciones/Detalle")


        Dim cobrable As Double = 0
        Dim subTMontoItem As String = ""
        Dim existeComentario As Boolean = False
        Dim comentario As String = ""

        ' Same selection as nodosDetalle; it drives the per-line price pass for type 39.
        nodeRef = xmldte.SelectNodes("/DTE/Documento/Detalle")
        EmisorAcepta = IsEmisorAcepta()


        CargarCaracEspeciales(StringSqlConnection, TEmpresa)

        SqlStr.Remove(0, SqlStr.Length)
        ' Reopened here because IsEmisorAcepta, called just above, closed OBD.
        OBD.Open(StringSqlConnection)
        OBD.ClearParameter()
        ' All six A nodes are appended below, even when empty. A3, A4 and A5 are never filled in
        ' this method and go out as empty elements.
        Dim NewAdicional As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "Adicional", String.Empty)
        Dim NuevoNodoA As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "NodosA", String.Empty)
        Dim NewNodoA1 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A1", String.Empty) '//FchVencimiento
        Dim NewNodoA2 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A2", String.Empty) '//remolque
        Dim NewNodoA3 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A3", String.Empty) '//sucursal venta
        Dim NewNodoA4 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A4", String.Empty) '//Responsable
        Dim NewNodoA5 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A5", String.Empty) '//Domicilio
        Dim NewNodoA6 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A6", String.Empty) '//Año de fabricacion del vehiculo

        ' Only one of these two roots is expected to exist, depending on the type. The branch at
        ' the append step picks the matching one.
        Dim NewItemDTE As XmlElement = xmldte.SelectSingleNode("/DTE/Documento")
        Dim NewItemDTEExport As XmlElement = xmldte.SelectSingleNode("/DTE/Exportaciones")

        ' If(x, "") turns an unset key into an empty string, so the procedure receives '' instead
        ' of Nothing.
        SqlStr.Append("Exec SP_PE_Get_DatoAdj_FE @Empresa, @TipoDocto, @Correlativo ")
        OBD.tSql = SqlStr.ToString
        OBD.AddParameter("@Empresa", If(mTEmpresa, ""))
        OBD.AddParameter("@TipoDocto", If(mTTipodocto, ""))
        OBD.AddParameter("@Correlativo", If(mICorrelativo, ""))

        dr = OBD.ExecuteSql
        ' With no row, the XML header nodes keep their previous text and A1/A2 stay empty. Each
        ' SelectSingleNode path must exist; a missing node yields Nothing, the InnerText
        ' assignment throws, and the whole call fails.
        If dr.Read Then
            NewNodoA1.InnerText = dr("DPfechavto").ToString '//fecha de vencimiento

            ' The trailer value is only filled for company E11; for every other company A2 is left
            ' empty.
            If mTEmpresa = "E11" Then
                NewNodoA2.InnerText = dr("PRemolque").ToString  'Remolque
            End If
            If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
                xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText = dr("CodPago").ToString
            Else
                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText = dr("CodPago").ToString
            End If
            If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
                ' FchVenc comes from column Dfechavto, while A1 above comes from the different
                ' column DPfechavto.
                xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/IdDoc/FchVenc").InnerText = dr("Dfechavto").ToString 'fecha de pago
                xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/Receptor/Contacto").InnerText = dr("Telefono").ToString 'se reemplaza por fono de pago
            Else
                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/FchVenc").InnerText = dr("Dfechavto").ToString 'fecha de pago
                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/Receptor/Contacto").InnerText = dr("Telefono").ToString 'se reemplaza por fono de pago
            End If

            ' The printer is only set for types 39 and 41, and only under the Documento root.
            If ITipoDocto = 39 Or ITipoDocto = 41 Then
                xmldte.SelectSingleNode("/DTE/Documento/Referencia/Impresora").InnerText = dr("impresora").ToString
            End If
        End If

        dr.Close()

        Try
            OBD.ClearParameter()

            Consulta = "SELECT GLOSA "
            Consulta += "FROM DOCUMENTO "
            Consulta += "WHERE  EMPRESA = @Empresa AND TIPODOCTO = @TipoDocto AND CORRELATIVO = @Correlativo"

            ' SqlClient binds parameters by name, so adding them in a different order from the SQL
            ' text is harmless.
            oCommand = New SqlCommand(Consulta, SQLMT)
            oCommand.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
            oCommand.Parameters.AddWithValue("@Correlativo", If(ICorrelativo, ""))
            oCommand.Parameters.AddWithValue("@TipoDocto", If(TTipodocto, ""))
            dr = oCommand.ExecuteReader()
            If dr.Read Then
                NewNodoA6.InnerText = dr("GLOSA").ToString '// Año de fabricacion del vehiculo
            End If
            dr.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
            Throw New Exception(ex.Message)
        End Try

        ' The append order fixes the element order A1 to A6 inside NodosA.
        NuevoNodoA.AppendChild(NewNodoA1)
        NuevoNodoA.AppendChild(NewNodoA2)
        NuevoNodoA.AppendChild(NewNodoA3)
        NuevoNodoA.AppendChild(NewNodoA4)
        NuevoNodoA.AppendChild(NewNodoA5)
        NuevoNodoA.AppendChild(NewNodoA6)
        NewAdicional.AppendChild(NuevoNodoA)
        ' Adicional becomes the last child of the root chosen by document type.
        If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then
            NewItemDTEExport.AppendChild(NewAdicional)
        Else
            NewItemDTE.AppendChild(NewAdicional)
        End If

        'Se coloca numero de lote en la constancia

        If (mTEmpresa = "E11") Then
            If ITipoDocto = 110 Or ITipoDocto = 111 Or ITipoDocto = 112 Then

                For Each item As XmlNode In nodosDetalleExport
                    ' The StringBuilder still holds the previous query text, so it is emptied
                    ' before each new statement.
                    SqlStr.Remove(0, SqlStr.Length)
                    OBD.ClearParameter()
                    SqlStr.Append("select coalesce(analisis1,'') Analisis1 from documentod where empresa=@Empresa and  tipodocto=@TipoDocto and correlativo=@Correlativo and linea=@Linea ")
                    OBD.tSql = SqlStr.ToString
                    OBD.AddParameter("@Empresa", If(mTEmpresa, ""))
                    OBD.AddParameter("@TipoDocto", If(mTTipodocto, ""))
                    OBD.AddParameter("@Correlativo", If(mICorrelativo, ""))
                    OBD.AddParameter("@Linea", item.SelectSingleNode("NroLinDet").InnerText)
                    dr = OBD.ExecuteSql
                    If dr.Read Then
                        item.SelectSingleNode("NmbItem").InnerText = item.SelectSingleNode("NmbItem").InnerText & " - Lote: " & dr(0).ToString 'numero de lote del producto
                    End If
                    dr.Close()

                Next
            Else
                For Each item As XmlNode In nodosDetalle
                    SqlStr.Remove(0, SqlStr.Length)
                    OBD.ClearParameter()
                    SqlStr.Append("select coalesce(analisis1,'') Analisis1 from documentod where empresa=@Empresa and  tipodocto=@TipoDocto and correlativo=@Correlativo and linea=@Linea ")
                    OBD.tSql = SqlStr.ToString
                    OBD.AddParameter("@Empresa", If(mTEmpresa, ""))
                    OBD.AddParameter("@TipoDocto", If(mTTipodocto, ""))
                    OBD.AddParameter("@Correlativo", If(mICorrelativo, ""))
                    OBD.AddParameter("@Linea", item.SelectSingleNode("NroLinDet").InnerText)
                    dr = OBD.ExecuteSql
                    If dr.Read Then
                        item.SelectSingleNode("NmbItem").InnerText = item.SelectSingleNode("NmbItem").InnerText & " - Lote: " & dr(0).ToString  'numero de lote del producto
                    End If
                    dr.Close()

                Next
            End If
        End If


        ' Type 39 only: price and amount are copied from the rounded database columns, so a Precio
        ' of 1190.6 becomes 1191. Line starts at 1 and advances once per row read, not once per
        ' node. The n-th Detalle node therefore matches linea n only while every query returns
        ' exactly one row.
        If ITipoDocto = 39 Then
            For Each node In nodeRef

                '//Recupero el precio de la linea del detalle
                Consulta = "select round(Precio,0) Precio,round(subtotal,0) subtotal from documentod where empresa=@Empresa and tipodocto=@TipoDocto and correlativo=@Correlativo and linea=@Linea "
                oCommand = New SqlCommand(Consulta, SQLMT)
                oCommand.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                oCommand.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                oCommand.Parameters.AddWithValue("@Correlativo", If(mICorrelativo, ""))
                oCommand.Parameters.AddWithValue("@Linea", CStr(Line))
                dr = oCommand.ExecuteReader()
                Dim precio As Double
                Dim subtotal As Double
                While dr.Read
                    precio = 0
                    subtotal = 0
                    ' A zero price leaves the node's PrcItem and MontoItem exactly as they were
                    ' generated.
                    If dr(0).ToString <> 0 Then
                        precio = dr(0).ToString
                        subtotal = dr(1).ToString
                    End If
                    If precio <> 0 Then
                        node.SelectSingleNode("PrcItem").InnerText = CStr(precio)
                        node.SelectSingleNode("MontoItem").InnerText = CStr(subtotal)
                    End If
                    Line = Line + 1
                End While
                dr.Close()

            Next
        End If

        ' The LEFT JOIN always returns the document row. Descripcion is non-empty only when
        ' gen_tabcod has a cambio_comentario entry whose descripcion equals this document type.
        ' Comentario joins the four comment columns, treating nulls as ''.
        Consulta = "select coalesce(gt.descripcion,'') Descripcion, coalesce(comentario1,'')+coalesce(comentario2,'')+coalesce(comentario3,'')+coalesce(comentario4,'') 'Comentario' from documento d left join gen_tabcod gt on  gt.tipo='cambio_comentario' and d.empresa=gt.empresa and d.tipodocto=gt.descripcion where d.empresa=@Empresa and d.tipodocto=@TipoDocto and d.correlativo =@Correlativo "

        oCommand = New SqlCommand(Consulta, SQLMT)
        oCommand.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
        oCommand.Parameters.AddWithValue("@Correlativo", If(mICorrelativo, ""))
        oCommand.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
        dr = oCommand.ExecuteReader()
        If dr.Read Then
            If dr(0).ToString <> "" Then
                existeComentario = True
                comentario = dr(1).ToString
            End If
        End If

        dr.Close()

        ' Type 39 only: retained-tax nodes are built from the lines' products. Errors here are
        ' only written to the console, so the rest of the document is still completed.
        Try
            If ITipoDocto = 39 Then
                Dim documento As XmlNode
                Dim totales As XmlNode
                Dim brutoILA15 As Double
                Dim brutoILA31 As Double
                Dim porcentajeILA15 As Double
                Dim porcentajeILA31 As Double
                Dim tieneILA15 As Boolean
                Dim tieneILA31 As Boolean
                Dim arrProducto As ArrayList
                Dim arrTotal As ArrayList
                Dim Consulta2 As String
                Dim comando2 As SqlCommand
                Dim reader2 As SqlDataReader
                Dim i2 As Integer

                documento = xmldte.SelectSingleNode("/DTE/Documento")
                totales = documento.SelectSingleNode("Encabezado/Totales")
                ' Without an Encabezado/Totales node nothing is added.
                If totales Is Nothing Then

                Else
                    brutoILA15 = 0
                    brutoILA31 = 0
                    porcentajeILA15 = 0
                    porcentajeILA31 = 0
                    tieneILA15 = False
                    tieneILA31 = False
                    arrProducto = New ArrayList
                    arrTotal = New ArrayList
                    ' All lines are read into the two lists first and the reader is closed,
                    ' because the product lookups below reuse SQLMT. Lines with a null Producto or
                    ' Total are skipped.
                    Consulta2 = "SELECT dd.Producto, dd.Total FROM documentod dd WHERE dd.correlativo = @Correlativo AND dd.empresa = @Empresa AND dd.tipodocto = @TipoDocto"
                    comando2 = New SqlCommand(Consulta2, SQLMT)
                    comando2.Parameters.AddWithValue("@Correlativo", If(mICorrelativo, ""))
                    comando2.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                    comando2.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                    reader2 = comando2.ExecuteReader()
                    While reader2.Read()
                        If Not IsDBNull(reader2("Producto")) AndAlso Not IsDBNull(reader2("Total")) Then
                            arrProducto.Add(reader2("Producto").ToString())
                            arrTotal.Add(CDbl(reader2("Total")))
                        End If
                    End While
                    reader2.Close()
                    ' A product adds its line total to the ILA15 base when Factor7 = 1 and to the
                    ' ILA31 base when Factor9 = 1; it can count in both. A product with no row
                    ' adds to neither.
                    For i2 = 0 To arrProducto.Count - 1
                        Consulta2 = "SELECT Factor7, Factor9 FROM producto WHERE producto = @Producto AND empresa = @Empresa"
                        comando2 = New SqlCommand(Consulta2, SQLMT)
                        comando2.Parameters.AddWithValue("@Producto", arrProducto(i2).ToString())
                        comando2.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                        reader2 = comando2.ExecuteReader()
                        If reader2.Read() Then
                            If Not IsDBNull(reader2("Factor7")) Then
                                If CDbl(reader2("Factor7")) = 1 Then
                                    brutoILA15 = brutoILA15 + CDbl(arrTotal(i2))
                                    tieneILA15 = True
                                End If
                            End If

                            If Not IsDBNull(reader2("Factor9")) Then
                                If CDbl(reader2("Factor9")) = 1 Then
                                    brutoILA31 = brutoILA31 + CDbl(arrTotal(i2))
                                    tieneILA31 = True
                                End If
                            End If
                        End If
                        reader2.Close()
                    Next
                    ' The rate comes from the ILA15 formula row. With no row or a null Porcentaje
                    ' it stays 0 and no node is written. Example: a base of 3000 at 20.5 gives
                    ' MontoImp 615.
                    If tieneILA15 AndAlso brutoILA15 > 0 Then
                        Consulta2 = "SELECT Porcentaje FROM tipodocumentoformula WHERE empresa = @Empresa AND tipodocto = @TipoDocto AND Nombre = 'ILA15'"
                        comando2 = New SqlCommand(Consulta2, SQLMT)
                        comando2.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                        comando2.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                        reader2 = comando2.ExecuteReader()
                        If reader2.Read() Then
                            If Not IsDBNull(reader2("Porcentaje")) Then
                                porcentajeILA15 = CDbl(reader2("Porcentaje"))
                            End If
                        End If
                        reader2.Close()
                        If porcentajeILA15 > 0 Then
                            Dim tipoImpTotal15 As XmlElement
                            Dim tipoImpElem15 As XmlElement
                            Dim tasaImpElem15 As XmlElement
                            Dim totalImp15 As Double
                            Dim montoImp15 As XmlElement
                            tipoImpTotal15 = xmldte.CreateElement("ImptoReten")
                            tipoImpElem15 = xmldte.CreateElement("TipoImp")
                            tipoImpElem15.InnerText = "25"
                            tipoImpTotal15.AppendChild(tipoImpElem15)
                            tasaImpElem15 = xmldte.CreateElement("TasaImp")
                            ' Replacing the comma forces a decimal point in the output even under
                            ' a culture that formats 20.5 as "20,5".
                            tasaImpElem15.InnerText = porcentajeILA15.ToString().Replace(",", ".")
                            tipoImpTotal15.AppendChild(tasaImpElem15)
                            ' AwayFromZero rounds a product of 452.5 up to 453, where the default
                            ' banker's rounding would give 452.
                            totalImp15 = Math.Round(brutoILA15 * (porcentajeILA15 / 100), 0, MidpointRounding.AwayFromZero)
                            montoImp15 = xmldte.CreateElement("MontoImp")
                            montoImp15.InnerText = CInt(totalImp15).ToString()
                            tipoImpTotal15.AppendChild(montoImp15)
                            ' The node is appended after the existing Totales children, so when
                            ' both taxes apply the ILA15 node comes before the ILA31 node.
                            totales.AppendChild(tipoImpTotal15)
                        End If
                    End If
                    If tieneILA31 AndAlso brutoILA31 > 0 Then
                        Consulta2 = "SELECT Porcentaje FROM tipodocumentoformula WHERE empresa = @Empresa AND tipodocto = @TipoDocto AND Nombre = 'ILA31'"
                        comando2 = New SqlCommand(Consulta2, SQLMT)
                        comando2.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                        comando2.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                        reader2 = comando2.ExecuteReader()
                        ' Unlike ILA15, a missing or null ILA31 rate falls back to 31.5 instead of
                        ' 0, so a node is still written.
                        If reader2.Read() AndAlso Not IsDBNull(reader2("Porcentaje")) Then
                            porcentajeILA31 = CDbl(reader2("Porcentaje"))
                        Else
                            porcentajeILA31 = 31.5
                        End If
                        reader2.Close()
                        If porcentajeILA31 > 0 Then
                            Dim tipoImpTotal31 As XmlElement
                            Dim tipoImpElem31 As XmlElement
                            Dim tasaImpElem31 As XmlElement
                            Dim totalImp31 As Double
                            Dim montoImp31 As XmlElement
                            tipoImpTotal31 = xmldte.CreateElement("ImptoReten")
                            tipoImpElem31 = xmldte.CreateElement("TipoImp")
                            tipoImpElem31.InnerText = "24"
                            tipoImpTotal31.AppendChild(tipoImpElem31)
                            tasaImpElem31 = xmldte.CreateElement("TasaImp")
                            tasaImpElem31.InnerText = porcentajeILA31.ToString().Replace(",", ".")
                            tipoImpTotal31.AppendChild(tasaImpElem31)
                            totalImp31 = Math.Round(brutoILA31 * (porcentajeILA31 / 100), 0, MidpointRounding.AwayFromZero)
                            montoImp31 = xmldte.CreateElement("MontoImp")
                            montoImp31.InnerText = CInt(totalImp31).ToString()
                            tipoImpTotal31.AppendChild(montoImp31)
                            totales.AppendChild(tipoImpTotal31)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ' The error is swallowed; any ImptoReten node appended before the failure stays in the
            ' document.
            Console.WriteLine("Error al agregar nodo ImptoReten: " & ex.Message)
        End Try

        ' When a comment-change configuration exists, all detail lines are folded into the first
        ' one. For example, MontoItem values 1000, 2500 and 500 give a first line with QtyItem 1
        ' and PrcItem and MontoItem 4000.
        If existeComentario Then
            Dim nodosdetallaComentario As XmlNodeList
            nodosdetallaComentario = xmldte.SelectNodes("/DTE/Documento/Detalle")

            For Each item As XmlNode In nodosdetallaComentario
                subTMontoItem = item.SelectSingleNode("MontoItem").InnerText
                ' The MontoItem text is converted implicitly to Double, so non-numeric text throws
                ' here and fails the whole call.
                cobrable = cobrable + subTMontoItem
                NewItem = item.Clone()

            Next

            ' Exit For limits this loop to the first Detalle node. With no Detalle nodes nothing
            ' changes.
            For Each item As XmlNode In nodosdetallaComentario

                If comentario <> "" Then
                    ' The first line's description is only replaced when the joined comment text
                    ' is non-empty.
                    item.SelectSingleNode("DscItem").InnerText = comentario
                End If
                item.SelectSingleNode("QtyItem").InnerText = 1
                item.SelectSingleNode("PrcItem").InnerText = cobrable
                item.SelectSingleNode("MontoItem").InnerText = cobrable
                Exit For
            Next

            ' Line is reused as a 0-based position so that only the first node is kept. RemoveAll
            ' clears the children and attributes of the others, but they remain as empty Detalle
            ' elements.
            Line = 0
            For Each item As XmlNode In nodosdetallaComentario
                If Line > 0 Then
                    item.RemoveAll()
                End If
                Line = Line + 1
            Next

            dr.Close()
        End If
        ' Returning inside Try still runs the Finally block before control leaves the method.
        Return xmldte
        Finally
            SQLMT.Close()
            OBD.Close()
        End Try

    End Function

    ''' <summary>
    ''' Any exception becomes False. Because edits are made in place, the document may already be
    ''' partly changed when False comes back.
    ''' </summary>
    Function CompletarXmlPE(ByRef XMLDOCUMENTO As XmlDocument) As Boolean Implements ILanreVan.IServicesPE.CompletarXmlPE
        Dim r As Boolean
        Try
            AgregarReferencia(XMLDOCUMENTO)
            r = True
        Catch ex As Exception
            r = False
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Opens and closes OBD itself. The result is True only when the FE.EMISORFE text equals ACEPTA
    ''' in any letter case. No row, other text or any error gives False.
    ''' </summary>
    Function IsEmisorAcepta() As Boolean
        Dim SQLStr As New StringBuilder
        Dim dr As SqlDataReader
        Try
            IsEmisorAcepta = False
            SQLStr.Remove(0, SQLStr.Length)
            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()
            SQLStr.Append(" SELECT texto FROM gen_tabcod WHERE empresa=@Empresa AND tipo='CONFIG.FE' AND codigo='FE.EMISORFE' ")
            OBD.tSql = SQLStr.ToString
            OBD.AddParameter("@Empresa", mTEmpresa)
            dr = OBD.ExecuteSql
            If dr.Read Then
                IsEmisorAcepta = (dr("texto").ToString.ToUpper = "ACEPTA")
            Else
                IsEmisorAcepta = False
            End If
            dr.Close()
            OBD.Close()
        Catch ex As Exception
            ' Closes whatever was opened before the failure, then reports False.
            If Not IsNothing(dr) Then
                dr.Close()
            End If
            If Not IsNothing(OBD) Then
                OBD.Close()
            End If
            IsEmisorAcepta = False
        End Try
    End Function

    Function LetValueRef(ByVal xmldte As XmlDocument, ByVal NodeERP As XmlNode, ByVal Sqlt As String, ByVal KeyXml As String, Optional ByVal value As String = "", Optional ByVal iteracion As Integer = 1, Optional ByVal Cabecera As String = "/Detalle") As Boolean
        Dim cDTE As XmlElement
        Try

            If Len(Sqlt) > 0 Then
                Dim dr As SqlDataReader
                Dim SqlStr As New StringBuilder
                Dim SQL As New SQL
                SQL.Open(StringSqlConnection)
                SQL.ClearParameter()
                SqlStr.Remove(0, SqlStr.Length)
                SqlStr.Append(Sqlt)
                SQL.tSql = SqlStr.ToString
                SQL.AddParameter("@empresa", TEmpresa)
                SQL.AddParameter("@tipo", TTipodocto)
                SQL.AddParameter("@Corr", ICorrelativo)
                dr = SQL.ExecuteSql
                If dr.Read Then
                    value = Sql2Vb(dr(0), VariantType.String)
                    dr.Close()
                    If Trim(value) = "" Then
                        SQL.Close()
                        Return True
                    End If
                    LetValueRef = False
                Else
                    SQL.Close()
                    Return True
                End If
                SQL.Close()
            End If
            ' On the first iteration KeyXml is looked up from the document root. On later ones its
            ' first 26 characters are dropped and the rest is looked up relative to NodeERP. A
            ' 30-character key keeps its last 4; a key shorter than 26 makes Right throw, which is
            ' caught and shown.
            If iteracion = 1 Then
                cDTE = xmldte.SelectSingleNode(KeyXml)
            Else
                cDTE = NodeERP.SelectSingleNode(Right(KeyXml, Len(KeyXml) - 26))
            End If
            If Not cDTE Is Nothing Then
                cDTE.InnerText = Sql2Vb(value, VariantType.String)
                If cDTE.InnerText = "" Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Function

    Public Property ICorrelativo As String Implements ILanreVan.IServicesPE.ICorrelativo
        Get
            Return mICorrelativo
        End Get
        Set(ByVal value As String)
            mICorrelativo = value
        End Set
    End Property


    Public Property IdSetPruebas As String Implements ILanreVan.IServicesPE.IdSetPruebas
        Get
            Return mIdSetPruebas
        End Get
        Set(ByVal value As String)
            mIdSetPruebas = value
        End Set
    End Property


    Public Property INroDocto As String Implements ILanreVan.IServicesPE.INroDocto
        Get
            Return mINroDocto
        End Get
        Set(ByVal value As String)
            mINroDocto = value
        End Set
    End Property

    ''' <summary>
    ''' Drives the branches in AgregarReferencia: 110 to 112 choose the Exportaciones root, 39
    ''' enables the price and ImptoReten steps, and 39 and 41 set the printer.
    ''' </summary>
    Public Property ITipoDocto As Long Implements ILanreVan.IServicesPE.ITipoDocto
        Get
            Return mITipoDocto
        End Get
        Set(ByVal value As Long)
            mITipoDocto = value
        End Set
    End Property

    Public Property OnDebug As Boolean Implements ILanreVan.IServicesPE.OnDebug
        Get
            Return mOnDebug
        End Get
        Set(ByVal value As Boolean)
            mOnDebug = value
        End Set
    End Property

    ''' <summary>
    ''' Opens OBD, the direct SqlConnection in AgregarReferencia and each LetValueRef query.
    ''' </summary>
    Public Property StringSqlConnection As String Implements ILanreVan.IServicesPE.StringSqlConnection
        Get
            Return mStringSqlConnection
        End Get
        Set(ByVal value As String)
            mStringSqlConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Company E11 also gets the trailer in A2 and lot numbers in the item names.
    ''' </summary>
    Public Property TEmpresa As String Implements ILanreVan.IServicesPE.TEmpresa
        Get
            Return mTEmpresa
        End Get
        Set(ByVal value As String)
            mTEmpresa = value
        End Set
    End Property

    Public Property TTipodocto As String Implements ILanreVan.IServicesPE.TTipodocto
        Get
            Return mTTipodocto
        End Get
        Set(ByVal value As String)
            mTTipodocto = value
        End Set
    End Property


End Class
