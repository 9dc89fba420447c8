Option Strict Off
Option Explicit On

''' <summary>
''' Stand-in for the AXiS 64 device, not the device itself: it serves its end of a
''' pseudo-terminal (the path given as its first argument; the program's COMn is the other end)
''' and answers Form1's frames from what it receives: mode, ACK/NAK and each block's CRC. A second
''' argument names a one-byte command it leaves unanswered, as a device that missed it.
''' </summary>
Module Axis64

    ' Read and written through two streams: one shared stream would send back what it read.
    Private lineIn, lineOut As FileStream
    Private programmeMode As Boolean
    Private blockCrc(127) As Integer
    Private unanswered As Integer = -1

    Sub Main(ByVal args() As String)
        lineIn = New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        lineOut = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        If args.Length > 1 Then unanswered = CInt(args(1))
        For b As Integer = 0 To 127
            blockCrc(b) = &HFFFF
        Next
        Do
            Dim payload As String = ReadFrame()
            If payload <> "" Then Answer(payload)
        Loop
    End Sub

    ''' <summary>Reads one frame; gives its payload, or "" when its length or checksum is wrong.</summary>
    Private Function ReadFrame() As String
        Dim b As Integer
        Do
            b = NextByte()
        Loop Until b = 1
        Dim length As Integer = NextByte()
        Dim sum As Integer = 1 + length
        Dim payload As String = ""
        If length < 4 Then Return ""
        For n As Integer = 1 To length - 3
            b = NextByte()
            sum += b
            payload &= Chr(b)
        Next
        If NextByte() <> (sum And 127) Then Return ""
        Return payload
    End Function

    Private Function NextByte() As Integer
        Dim b As Integer = -1
        Try
            b = lineIn.ReadByte()
        Catch ex As IOException
        End Try
        If b < 0 Then End ' the line has closed
        Return b
    End Function

    Private Sub Answer(ByVal payload As String)
        Dim cmd As Integer = Asc(payload)
        If cmd = unanswered And Len(payload) = 1 Then Return
        If Len(payload) > 1 Then
            If cmd Mod 16 = 0 AndAlso cmd <= 64 AndAlso RecordOk(Mid(payload, 2)) Then
                AddToCrc(cmd, Mid(payload, 2))
                Reply(Chr(&HC))
            Else
                Reply(Chr(&H3))
            End If
            Return
        End If
        Select Case cmd
            Case 75 ' K
                programmeMode = True
            Case 74 ' J
                programmeMode = False
            Case 72 ' H
                Reply(Chr(If(programmeMode, &HF, &HE)))
            Case 9, 25, 41, 57, 73 ' a block's address + 9
                Reply(Chr(&H4) & String.Format("{0:X4}", blockCrc(cmd - 9)))
                blockCrc(cmd - 9) = &HFFFF
        End Select
    End Sub

    ''' <summary>A hex record's last two digits are the two's complement of the sum of the bytes before them.</summary>
    Private Function RecordOk(ByVal record As String) As Boolean
        record = Trim(record)
        If Len(record) < 3 Or Len(record) Mod 2 = 0 Then Return False
        Dim sum As Integer = 0
        For n As Integer = 2 To Len(record) - 1 Step 2
            sum += CInt("&H" & Mid(record, n, 2))
        Next
        Return (sum And 255) = 0
    End Function

    ''' <summary>CRC-16, reflected polynomial &amp;H8408, over the 16 data bytes in characters 10 to 41.</summary>
    Private Sub AddToCrc(ByVal block As Integer, ByVal record As String)
        Dim crc As Integer = blockCrc(block)
        For k As Integer = 0 To 15
            crc = crc Xor CInt("&H" & Mid(record, k * 2 + 10, 2))
            For n As Integer = 0 To 7
                If (crc And 1) = 1 Then
                    crc = (crc >> 1) Xor &H8408
                Else
                    crc >>= 1
                End If
            Next
        Next
        blockCrc(block) = crc
    End Sub

    Private Sub Reply(ByVal body As String)
        Dim frame As String = Chr(1) & Chr(Len(body) + 3) & body
        Dim sum As Integer = 0
        For Each c As Char In frame
            sum += Asc(c)
        Next
        frame &= Chr(sum And 127)
        Dim bytes(Len(frame) - 1) As Byte
        For n As Integer = 0 To Len(frame) - 1
            bytes(n) = CByte(Asc(frame(n)))
        Next
        lineOut.Write(bytes, 0, bytes.Length)
        lineOut.Flush()
    End Sub

End Module
