Imports System.Text
Imports Rebex

''' <summary>
''' Log writer for the Rebex Pop3 / Smtp objects: raises ETrace with every protocol line and block of data.
''' </summary>
Friend Class oclVBLannetraLogwriterEvent
    Implements ILogWriter

    Public Event ETrace(ByVal strData As String)

    Public Property Level() As LogLevel Implements ILogWriter.Level

    Public Sub Write(ByVal level As LogLevel, ByVal objectType As Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String) Implements ILogWriter.Write
        RaiseEvent ETrace("*** " & message & vbCrLf)
    End Sub

    Public Sub Write(ByVal level As LogLevel, ByVal objectType As Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String, ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) Implements ILogWriter.Write
        RaiseEvent ETrace(Encoding.ASCII.GetString(buffer, offset, length))
    End Sub
End Class
