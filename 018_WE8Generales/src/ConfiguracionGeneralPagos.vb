Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Configuracion general de pagos de la empresa, tal como la lee RNGeneral.serializarClase para el
''' proceso "CONFIGURACIONGENERALPAGOS". Ningun llamador lee aun sus valores, asi que solo tiene
''' su elemento raiz.
''' </summary>
<Serializable()>
<XmlRoot("ConfiguracionGeneralPagos")>
<DataContract()>
Public Class ConfiguracionGeneralPagos

End Class
