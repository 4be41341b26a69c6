Imports System.Xml
Imports ElraZo

''' <summary>
''' StorageCloud as RenveRex's Storage builds it when TipoEjecucion is not 1, against azurite's blob
''' service (tools/services/start.sh starts it with the container "sistema").
''' </summary>
Public Class StorageCloudTests

    <Fact>
    Public Sub PutXML_StoresTheDocumentAsABlob_AndGetXMLReadsItBack()
        Dim oStorage As ABSStorage = New StorageCloud("sistema", "http://127.0.0.1:10000/devstoreaccount1")
        Dim sRuta As String = "docs\" & Guid.NewGuid().ToString("N") & ".xml"
        Dim xDocumento As New XmlDocument
        xDocumento.LoadXml("<NOTA Id=""7"">Saldo 150</NOTA>")
        Dim sURL As String = ""

        Assert.False(oStorage.existe(sRuta, sURL))
        oStorage.putXML(xDocumento, sRuta, sURL)
        Assert.Equal("http://127.0.0.1:10000/devstoreaccount1/sistema/" & sRuta.Replace("\", "/"), sURL)
        Assert.True(oStorage.existe(sRuta, sURL))
        Assert.Equal("Saldo 150", oStorage.getXML(sRuta, sURL).SelectSingleNode("/NOTA[@Id='7']").InnerText)
    End Sub

End Class
