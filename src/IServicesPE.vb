Imports System.Xml

Namespace Global.ILanreVan
    ''' <summary>
    ''' The contract through which the ERP calls the plug-in: it sets the document's keys and the
    ''' connection string, then calls CompletarXmlPE.
    ''' </summary>
    Public Interface IServicesPE
        Function CompletarXmlPE(ByRef XMLDOCUMENTO As XmlDocument) As Boolean
        Property ICorrelativo As String
        Property IdSetPruebas As String
        Property INroDocto As String
        Property ITipoDocto As Long
        Property OnDebug As Boolean
        Property StringSqlConnection As String
        Property TEmpresa As String
        Property TTipodocto As String
    End Interface
End Namespace
