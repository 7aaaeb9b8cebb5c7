Imports System.Xml

''' <summary>
''' Does the ERP host's part: sets the document's keys on the plug-in, completes the DTE file and
''' prints the result and the completed XML.
''' Arguments: connection string, empresa, tipodocto, correlativo, SII type, DTE file.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim servicio As ILanreVan.IServicesPE = New LanreVan.LanreVan
        servicio.StringSqlConnection = args(0)
        servicio.TEmpresa = args(1)
        servicio.TTipodocto = args(2)
        servicio.ICorrelativo = args(3)
        servicio.ITipoDocto = CLng(args(4))
        Dim dte As New XmlDocument
        dte.Load(args(5))
        Console.WriteLine(servicio.CompletarXmlPE(dte))
        Console.WriteLine(dte.OuterXml)
    End Sub
End Module
