' Stand-in for the Windows Scripting Runtime's FileSystemObject (COM, ProgId
' Scripting.FileSystemObject), which this machine lacks. Only the members the code calls; the
' file work is done by System.IO.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    Public Enum IOMode
        ForAppending = 8
    End Enum

    ''' <summary>Format of OpenTextFile (TristateFalse: ASCII); the text written here is the callers' plain lines either way.</summary>
    Public Enum Tristate
        TristateFalse = 0
    End Enum

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        ''' <summary>Opens a text file for appending; Create makes a missing file.</summary>
        Public Function OpenTextFile(ByVal FileName As String, ByVal IOMode As IOMode, Optional ByVal Create As Boolean = False, Optional ByVal Format As Tristate = Tristate.TristateFalse) As TextStream
            If Not Create AndAlso Not File.Exists(FileName) Then Throw New FileNotFoundException(FileName)
            Return New TextStream(New StreamWriter(FileName, True))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly oEscritor As StreamWriter

        Friend Sub New(ByVal oEscritor As StreamWriter)
            Me.oEscritor = oEscritor
        End Sub

        Public Sub WriteLine(Optional ByVal Text As String = "")
            oEscritor.Write(Text & vbCrLf)
        End Sub

        Public Sub Close()
            oEscritor.Dispose()
        End Sub
    End Class

End Namespace
