Imports System.Xml
Imports ElraZo

''' <summary>
''' StorageCloud as RenveRex's Storage builds it when TipoEjecucion is not 1, against azurite's blob
''' service (tools/services/start.sh starts it with the container "sistema"): its blobs and its blob
''' folders.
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

    ' A blob folder is only the common start of its blobs' names: it exists while it holds one, and
    ' deleting it deletes them.
    <Fact>
    Public Sub CloudFolder_ExistsWithItsBlobsAndDeletingItDeletesThem()
        Dim oStorage As ABSStorage = New StorageCloud("sistema", "http://127.0.0.1:10000/devstoreaccount1")
        Dim sCarpeta As String = "docs/" & Guid.NewGuid().ToString("N")
        Dim xDocumento As New XmlDocument
        xDocumento.LoadXml("<NOTA>Saldo 150</NOTA>")
        Dim sURL As String = ""
        oStorage.putXML(xDocumento, sCarpeta & "/nota.xml", sURL)

        Assert.True(oStorage.existeDirectorio(sCarpeta, sURL))
        Assert.True(oStorage.delDirectory(sCarpeta, sURL))
        Assert.False(oStorage.existe(sCarpeta & "/nota.xml", sURL))
    End Sub

End Class
