Option Strict Off
Option Explicit On

''' <summary>
''' The program's serial port: "COM" and a number, opened over System.IO.Ports.SerialPort.
''' </summary>
Public Class Rs232

    Public Enum DataParity
        Parity_Even = Parity.Even
    End Enum

    Public Enum DataStopBit
        StopBit_1 = StopBits.One
    End Enum

    Private mPort As SerialPort
    Private mInput As Byte() = New Byte() {}

    ' Read gives up after this many milliseconds without a byte, which ends each reply.
    Private Const ReadTimeoutMs As Integer = 100

    Public Sub Open(ByVal port As Integer, ByVal baud As Integer, ByVal dataBits As Integer, ByVal parity As DataParity, ByVal stopBit As DataStopBit, ByVal bufferSize As Integer)
        Dim p As New SerialPort("COM" & port, baud, CType(parity, Parity), dataBits, CType(stopBit, StopBits))
        p.ReadBufferSize = bufferSize
        p.WriteBufferSize = bufferSize
        p.ReadTimeout = ReadTimeoutMs
        p.Open()
        mPort = p
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return mPort IsNot Nothing AndAlso mPort.IsOpen
        End Get
    End Property

    Public Sub Close()
        If mPort IsNot Nothing Then
            mPort.Close()
            mPort = Nothing
        End If
    End Sub

    ''' <summary>Sends every character of data as one byte.</summary>
    Public Sub Write(ByVal data As String)
        Dim buf(data.Length - 1) As Byte
        For i As Integer = 0 To data.Length - 1
            buf(i) = CByte(AscW(data(i)) And &HFF)
        Next
        mPort.Write(buf, 0, buf.Length)
    End Sub

    ''' <summary>Reads up to count bytes into InputStream; -1 when none arrive in time.</summary>
    Public Function Read(ByVal count As Integer) As Integer
        Dim buf(count - 1) As Byte
        Dim n As Integer
        Try
            n = mPort.Read(buf, 0, count)
        Catch ex As TimeoutException
            Return -1
        End Try
        ReDim Preserve buf(n - 1)
        mInput = buf
        Return n
    End Function

    Public ReadOnly Property InputStream() As Byte()
        Get
            Return mInput
        End Get
    End Property

End Class
