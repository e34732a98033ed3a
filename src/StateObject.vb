' Groups a socket, byte buffer, string builder and history text as public fields.
Imports System.Net.Sockets
Imports System.Text

Public Class StateObject

    Public workSocket As Socket = Nothing
    ''' <summary>
    ''' Left Nothing until something assigns it.
    ''' </summary>
    Public buffer As Byte()
    Public sb As New StringBuilder
    Public history As String
End Class
