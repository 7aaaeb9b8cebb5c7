Imports System.Data.SqlClient
Imports System.Xml
Imports Xunit

''' <summary>
''' The plug-in's jobs, called as the host calls them, against the stand-in for the ERP database
''' that stubs/start.sh starts (LANREVAN_SQL overrides its connection string).
''' </summary>
Public Class LanreVanTests
    Shared ReadOnly Conexion As String = If(Environment.GetEnvironmentVariable("LANREVAN_SQL"), "Data Source=127.0.0.1,14330;User ID=sa;Password=lanrevan")
    ''' <summary>
    ''' Open on this string fails within about three seconds when nothing listens on port 1, which
    ''' lets the tests check the plug-in's answer to a database it can't reach.
    ''' </summary>
    Const Inalcanzable As String = "Data Source=127.0.0.1,1;Connect Timeout=3"
    ''' <summary>
    ''' LetValueRefEscribeElNodo expects the three parameters to be filled from the plug-in's keys;
    ''' for E09 that is E09, FAC and 1, the key of the row Plugin inserts.
    ''' </summary>
    Const Glosa As String = "SELECT glosa FROM documento WHERE empresa=@empresa AND tipodocto=@tipo AND correlativo=@Corr"

    Shared Sub New()
        ' Runs once, before the first test, as a batch without parameters. Each test then uses its
        ' own empresa code, and no two tests insert the same document key, so test order does not
        ' matter.
        Ejecutar("DELETE FROM documento; DELETE FROM documentod; DELETE FROM gen_tabcod; DELETE FROM producto; DELETE FROM tipodocumentoformula")
    End Sub

    Shared Sub Ejecutar(sql As String, ParamArray valores As Object())
        Using cn As New SqlConnection(Conexion)
            cn.Open()
            Dim oCommand As New SqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                ' Nothing becomes DBNull.Value, since SqlClient sends no value for a parameter
                ' whose Value is null and the statement then fails.
                oCommand.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            oCommand.ExecuteNonQuery()
        End Using
    End Sub

    Shared Sub Insertar(tabla As String, ParamArray valores As Object())
        Ejecutar("INSERT INTO " & tabla & " VALUES (" & String.Join(",", valores.Select(Function(v, i) "@p" & i)) & ")", valores)
    End Sub

    ''' <summary>The plug-in with the document's keys set, and the document's row unless conFila is False.</summary>
    Shared Function Plugin(empresa As String, tipodocto As String, tipo As Long, Optional conFila As Boolean = True) As ILanreVan.IServicesPE
        ' CompletaDocumento and FusionPorComentario check for values from this row, and the
        ' Nothing in it shows as an empty string. "Uno ", "Dos", Nothing and "Cuatro" come out as
        ' "Uno DosCuatro".
        If conFila Then Insertar("documento", empresa, tipodocto, "1", "Glosa", "Uno ", "Dos", Nothing, "Cuatro", "2026-12-31", "R-1", "Contado", "2027-01-15", "555", "IMP1")
        Dim servicio As ILanreVan.IServicesPE = New LanreVan
        servicio.StringSqlConnection = Conexion
        servicio.TEmpresa = empresa
        servicio.TTipodocto = tipodocto
        servicio.ICorrelativo = "1"
        servicio.ITipoDocto = tipo
        Return servicio
    End Function

    ''' <summary>
    ''' The 0 placeholders let a test tell whether the plug-in overwrote FchVenc, GlosaPagos and
    ''' Contacto. The encabezado text is placed after Receptor.
    ''' </summary>
    Shared Function Dte(nodo As String, cuerpo As String, Optional encabezado As String = "") As XmlDocument
        Dim xml As New XmlDocument
        xml.LoadXml("<DTE><" & nodo & "><Encabezado><IdDoc><FchVenc>0</FchVenc><MntPagos><GlosaPagos>0</GlosaPagos></MntPagos></IdDoc><Receptor><Contacto>0</Contacto></Receptor>" & encabezado & "</Encabezado>" & cuerpo & "</" & nodo & "></DTE>")
        Return xml
    End Function

    Shared Function Detalle(nro As String, monto As String) As String
        ' QtyItem is always 2, and PrcItem and MontoItem both get monto.
        Return "<Detalle><NroLinDet>" & nro & "</NroLinDet><NmbItem>Item" & nro & "</NmbItem><DscItem>d</DscItem><QtyItem>2</QtyItem><PrcItem>" & monto & "</PrcItem><MontoItem>" & monto & "</MontoItem></Detalle>"
    End Function

    Shared Function Texto(xml As XmlDocument, ruta As String) As String
        ' A path that matches nothing gives Nothing, and OuterXml then throws, which fails the
        ' test.
        Return xml.SelectSingleNode(ruta).OuterXml
    End Function

    Const Impresora As String = "<Referencia><Impresora /></Referencia>"
    ''' <summary>
    ''' This is the header after completion, filled from the row Plugin inserts: 2027-01-15, Contado
    ''' and 555.
    ''' </summary>
    Const Completado As String = "<Encabezado><IdDoc><FchVenc>2027-01-15</FchVenc><MntPagos><GlosaPagos>Contado</GlosaPagos></MntPagos></IdDoc><Receptor><Contacto>555</Contacto></Receptor></Encabezado>"

    <Fact>
    Public Sub CompletaDocumento()
        Dim xml = Dte("Documento", Detalle("1", "100") & Impresora)
        Assert.True(Plugin("E01", "BOL", 39).CompletarXmlPE(xml))
        Assert.Equal(Completado, Texto(xml, "/DTE/Documento/Encabezado"))
        Assert.Equal("<Impresora>IMP1</Impresora>", Texto(xml, "/DTE/Documento/Referencia/Impresora"))
        Assert.Equal("<NmbItem>Item1</NmbItem>", Texto(xml, "//NmbItem"))
        ' The last child of Documento is expected to be a new Adicional element. For E01 only A1
        ' and A6 get values, while A2 is filled for E11 in NumerosDeLoteDeE11.
        Assert.Equal("<Adicional><NodosA><A1>2026-12-31</A1><A2 /><A3 /><A4 /><A5 /><A6>Glosa</A6></NodosA></Adicional>", Texto(xml, "/DTE/Documento/*[last()]"))
    End Sub

    <Fact>
    Public Sub SinFilaDelProcedimientoQuedaElEncabezado()
        Dim xml = Dte("Documento", "")
        Dim antes = Texto(xml, "//Encabezado")
        ' Without a documento row, the call still succeeds, the header keeps its placeholders and
        ' A1 to A6 are written empty.
        Assert.True(Plugin("E01", "NOF", 33, False).CompletarXmlPE(xml))
        Assert.Equal(antes, Texto(xml, "//Encabezado"))
        Assert.Equal("<NodosA><A1 /><A2 /><A3 /><A4 /><A5 /><A6 /></NodosA>", Texto(xml, "//NodosA"))
    End Sub

    <Fact>
    Public Sub CompletaExportacion()
        Dim xml = Dte("Exportaciones", Detalle("1", "100"))
        Assert.True(Plugin("E02", "EXP", 110).CompletarXmlPE(xml))
        Assert.Equal(Completado, Texto(xml, "/DTE/Exportaciones/Encabezado"))
        ' An Exportaciones root gets the same header and Adicional as Documento.
        Assert.Equal("<A1>2026-12-31</A1>", Texto(xml, "/DTE/Exportaciones/*[last()]/NodosA/A1"))
    End Sub

    <Fact>
    Public Sub NumerosDeLoteDeE11()
        Insertar("documentod", "E11", "FAC", "1", "1", "P1", "L-A", "10", "10", "10")
        Insertar("documentod", "E11", "FAC", "1", "2", "P2", Nothing, "10", "10", "10")
        Dim xml = Dte("Documento", Detalle("2", "10") & Detalle("1", "10"))
        Assert.True(Plugin("E11", "FAC", 33).CompletarXmlPE(xml))
        Dim nombres = xml.SelectNodes("//NmbItem")
        Assert.Equal("Item2 - Lote: ", nombres(0).InnerText)
        Assert.Equal("Item1 - Lote: L-A", nombres(1).InnerText)
        Assert.Equal("R-1", xml.SelectSingleNode("//A2").InnerText)

        Insertar("documentod", "E11", "EXP", "1", "1", "P1", "L-X", "10", "10", "10")
        Dim exportacion = Dte("Exportaciones", Detalle("1", "10"))
        Assert.True(Plugin("E11", "EXP", 110).CompletarXmlPE(exportacion))
        Assert.Equal("Item1 - Lote: L-X", exportacion.SelectSingleNode("/DTE/Exportaciones/Detalle/NmbItem").InnerText)
    End Sub

    <Fact>
    Public Sub PreciosDeBoleta()
        ' Row 1 gives the first line PrcItem 1000 and MontoItem 2001, from 1000.4 and 2000.6
        ' rounded. Row 2 has a price of 0, and its line is expected to keep 2 and 2.
        Insertar("documentod", "E03", "BOL", "1", "1", "P1", Nothing, "1000.4", "2000.6", "2000")
        Insertar("documentod", "E03", "BOL", "1", "2", "P2", Nothing, "0", "50", "50")
        Dim xml = Dte("Documento", Detalle("7", "1") & Detalle("8", "2") & Impresora)
        Assert.True(Plugin("E03", "BOL", 39).CompletarXmlPE(xml))
        Dim lineas = xml.SelectNodes("//Detalle")
        Assert.Equal("1000|2001", lineas(0)("PrcItem").InnerText & "|" & lineas(0)("MontoItem").InnerText)
        Assert.Equal("2|2", lineas(1)("PrcItem").InnerText & "|" & lineas(1)("MontoItem").InnerText)
    End Sub

    <Fact>
    Public Sub ImpuestosDeLicores()
        ' P15 is flagged in the third producto column and P31 in the fourth. With the ILA15
        ' formula at 20.5, 1234 × 0.205 = 252.97 gives 253. P31 has no formula row, and its 31.5
        ' rate gives 1500 × 0.315 = 472.5, expected as 473, so halves round up, not to even.
        Insertar("documentod", "E04", "BOL", "1", "1", "P15", Nothing, "0", "0", "1234")
        Insertar("documentod", "E04", "BOL", "1", "2", "P31", Nothing, "0", "0", "1500")
        Insertar("producto", "E04", "P15", "1", "0")
        Insertar("producto", "E04", "P31", "0", "1")
        Insertar("tipodocumentoformula", "E04", "BOL", "ILA15", "20.5")
        Dim xml = Dte("Documento", Impresora, "<Totales />")
        Assert.True(Plugin("E04", "BOL", 39).CompletarXmlPE(xml))
        Assert.Equal("<Totales><ImptoReten><TipoImp>25</TipoImp><TasaImp>20.5</TasaImp><MontoImp>253</MontoImp></ImptoReten>" &
                     "<ImptoReten><TipoImp>24</TipoImp><TasaImp>31.5</TasaImp><MontoImp>473</MontoImp></ImptoReten></Totales>", Texto(xml, "//Totales"))

        ' ILA15 has no fallback rate: without its formula row no node is written.
        Insertar("documentod", "E04", "BO2", "1", "1", "P15", Nothing, "0", "0", "1234")
        Dim sinTasa = Dte("Documento", Impresora, "<Totales />")
        Assert.True(Plugin("E04", "BO2", 39).CompletarXmlPE(sinTasa))
        Assert.Equal("<Totales />", Texto(sinTasa, "//Totales"))
    End Sub

    <Fact>
    Public Sub FusionPorComentario()
        ' With this row for E05 and FAC, the two lines are merged into the first. Its amount is
        ' 1000 + 2500 = 3500 with QtyItem 1, its DscItem comes from the document row, and the
        ' second Detalle is emptied but stays in place.
        Insertar("gen_tabcod", "E05", "cambio_comentario", "1", "FAC", Nothing)
        Dim xml = Dte("Documento", Detalle("1", "1000") & Detalle("2", "2500"))
        Assert.True(Plugin("E05", "FAC", 33).CompletarXmlPE(xml))
        Dim lineas = xml.SelectNodes("//Detalle")
        Assert.Equal("<Detalle><NroLinDet>1</NroLinDet><NmbItem>Item1</NmbItem><DscItem>Uno DosCuatro</DscItem><QtyItem>1</QtyItem><PrcItem>3500</PrcItem><MontoItem>3500</MontoItem></Detalle>", lineas(0).OuterXml)
        Assert.Equal("<Detalle></Detalle>", lineas(1).OuterXml)
    End Sub

    <Fact>
    Public Sub EmisorAcepta()
        ' The comparison with ACEPTA ignores case. A company without the row, E08, gives False,
        ' and so does an unreachable server, without throwing.
        Insertar("gen_tabcod", "E06", "CONFIG.FE", "FE.EMISORFE", Nothing, "AcEpTa")
        Insertar("gen_tabcod", "E07", "CONFIG.FE", "FE.EMISORFE", Nothing, "OTRO")
        Assert.True(CType(Plugin("E06", "FAC", 33, False), LanreVan).IsEmisorAcepta())
        Assert.False(CType(Plugin("E07", "FAC", 33, False), LanreVan).IsEmisorAcepta())
        Assert.False(CType(Plugin("E08", "FAC", 33, False), LanreVan).IsEmisorAcepta())
        Assert.False(New LanreVan With {.StringSqlConnection = Inalcanzable, .TEmpresa = "E06"}.IsEmisorAcepta())
    End Sub

    <Fact>
    Public Sub LetValueRefEscribeElNodo()
        Dim servicio = CType(Plugin("E09", "FAC", 33), LanreVan)
        Dim xml = Dte("Documento", "<Referencia><RazonRef>r</RazonRef></Referencia><Referencia><RazonRef>r</RazonRef></Referencia>")
        ' With no node given, the value goes to the node at the absolute path.
        servicio.LetValueRef(xml, Nothing, Glosa, "/DTE/Documento/Encabezado/Receptor/Contacto")
        Assert.Equal("Glosa", xml.SelectSingleNode("//Contacto").InnerText)
        Dim referencias = xml.SelectNodes("//Referencia")
        ' With iteracion 2 the value is expected in the second Referencia only, and the first
        ' keeps its r.
        servicio.LetValueRef(xml, referencias(1), Glosa, "/DTE/Documento/Referencia/RazonRef", iteracion:=2)
        Assert.Equal("r|Glosa", referencias(0).InnerText & "|" & referencias(1).InnerText)
        ' Both calls report True, and afterwards FchVenc still holds the 0 that Dte put there, so
        ' neither call wrote to it.
        Assert.True(servicio.LetValueRef(xml, Nothing, Glosa.Replace("glosa", "comentario3"), "//FchVenc"))
        Assert.True(servicio.LetValueRef(xml, Nothing, Glosa & " AND 1=0", "//FchVenc"))
        Assert.Equal("0", xml.SelectSingleNode("//FchVenc").InnerText)
    End Sub

    <Fact>
    Public Sub DocumentoFallido()
        Dim xml = Dte("Documento", "")
        Dim fchVenc = xml.SelectSingleNode("//FchVenc")
        ' Without FchVenc the header can't be completed, and CompletarXmlPE is expected to give
        ' False, not throw.
        fchVenc.ParentNode.RemoveChild(fchVenc)
        ' In a pool of two connections, a call that keeps one, failed or not, starves the next call.
        Dim limitada = Conexion & ";Max Pool Size=2;Connect Timeout=3"
        Dim servicio = Plugin("E10", "FAC", 33)
        servicio.StringSqlConnection = limitada
        Assert.False(servicio.CompletarXmlPE(xml))
        For i = 1 To 2
            servicio = Plugin("E10", "FAC", 33, False)
            servicio.StringSqlConnection = limitada
            ' With a pool of two and a three-second connect timeout, a connection held by the
            ' failed call or by the first of these calls would make a later call time out.
            Assert.True(servicio.CompletarXmlPE(Dte("Documento", "")))
        Next
        servicio = Plugin("E10", "FAC", 33, False)
        servicio.StringSqlConnection = Inalcanzable
        ' An unreachable server also gives False, not an exception.
        Assert.False(servicio.CompletarXmlPE(Dte("Documento", "")))
    End Sub
End Class
