Imports System.Text
Imports Rebex

''' <summary>
''' Log writer for the Rebex Pop3 / Smtp objects: appends a cleartext trace (commands, responses, data
''' decoded as ASCII) to a file. Never throws; the last write error is kept in P_strErrMsg.
''' </summary>
Friend Class oclVBLannetraLogwriterClear
    Implements ILogWriter

    Private mstrTraceFile As String
    Private mfPop3 As Boolean
    Private mstrErrMsg As String = String.Empty

    ''' <param name="strTraceFile">trace file (appended to)</param>
    ''' <param name="fPop3">True for a POP3 trace: the password of the PASS command is masked</param>
    Public Sub New(ByVal strTraceFile As String, ByVal fPop3 As Boolean)
        mstrTraceFile = strTraceFile
        mfPop3 = fPop3
    End Sub

    Public ReadOnly Property P_strErrMsg() As String
        Get
            Return mstrErrMsg
        End Get
    End Property

    Public Property Level() As LogLevel Implements ILogWriter.Level

    Public Sub Write(ByVal level As LogLevel, ByVal objectType As Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String) Implements ILogWriter.Write
        WriteLine("*** " & message)
    End Sub

    Public Sub Write(ByVal level As LogLevel, ByVal objectType As Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String, ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) Implements ILogWriter.Write
        Dim strData As String = Encoding.ASCII.GetString(buffer, offset, length)
        If mfPop3 AndAlso strData.StartsWith("PASS ", StringComparison.OrdinalIgnoreCase) Then strData = "PASS **********"
        WriteLine(message & ": " & strData.TrimEnd(ControlChars.Cr, ControlChars.Lf))
    End Sub

    Private Sub WriteLine(ByVal strLine As String)
        Try
            IO.File.AppendAllText(mstrTraceFile, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", DateTime.Now, strLine, vbCrLf))
        Catch ex As Exception
            mstrErrMsg = ex.Message
        End Try
    End Sub
End Class
