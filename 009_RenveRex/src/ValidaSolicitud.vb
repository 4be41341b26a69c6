Imports ElraZo
Imports PrisaDex
Imports System.Xml.XPath
Imports System.Web
Imports System.Xml
Imports System.IO
Imports System.Web.OutputCacheModule
Imports wnvhtmltopdf
Imports System.Xml.Serialization
Imports wnvpdfmerge
Imports System.Configuration
Imports System.Security.Cryptography.X509Certificates

Public Class ValidaSolicitud
    ''' <summary>
    ''' Read once per instance from pathBase, and used as the folder for ConfigValidaCausales.xml.
    ''' </summary>
    Dim isPath As String
    Public Sub New()
        isPath = ConfigurationManager.AppSettings("pathBase")
    End Sub
    ''' <summary>
    ''' Returns True when there is nothing to check. That covers a missing request or causal list, a
    ''' missing config file, and no SUBESTADOS rule matching the transition from EstadoA to Estado.
    ''' When a rule matches, it returns False if any causal is ACTIVO. For example, with a rule for
    ''' A to B, one causal " activo " gives False. Any exception also gives False.
    ''' </summary>
    Public Function validaCuasales(ByVal ioSolicitud As Solicitud) As Boolean
        Try
            If ioSolicitud Is Nothing OrElse ioSolicitud.Causales Is Nothing Then Return True
            Dim bSinCausaleAct As Boolean = True
            Dim xArchivoConfig As XmlDocument

            xArchivoConfig = New XmlDocument
            If File.Exists(isPath & "/ConfigValidaCausales.xml") Then
                xArchivoConfig.Load(isPath & "/ConfigValidaCausales.xml")
            Else
                Return True
            End If
            If xArchivoConfig.SelectSingleNode("/RESPUESTA/SUBESTADOS[@DESTINO='" + ioSolicitud.Estado + "' and @ANTERIOR='" + ioSolicitud.EstadoA + "']") Is Nothing Then
                Return True
            End If
            For Each loCausale As Causales In ioSolicitud.Causales
                ' Case and surrounding spaces are ignored when matching ACTIVO.
                If loCausale.Estado.ToUpper.Trim = "ACTIVO" Then
                    bSinCausaleAct = False
                End If
            Next
            Return bSinCausaleAct
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
