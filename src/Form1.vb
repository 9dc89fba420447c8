' Drives a firmware upgrade of a serial-attached device from a Windows form: the user opens a COM
' port, picks a folder holding three HEX files, switches the device into programming mode and
' streams each file line by line. All serial traffic goes through send_packet, which frames a
' payload with a start byte, a length byte and a 7-bit checksum, and through get_packet, which
' reads the waiting bytes and checks the same framing. Timer1_Tick is a state machine keyed by
' tfunc. Button handlers set tfunc, address and myfile and start the timer, and each state
' re-enables the timer only when another step should follow. After each file, the CRC the device
' reports is compared with one computed from the file, and address drops by 16 to choose the next
' file.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Windows

Public Class Form1

    ''' <summary>
    ''' Entry point: runs the form on a single-threaded apartment thread, which Windows Forms needs
    ''' for dialogs such as FolderBrowserDialog1.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Declarations "
    ''' <summary>
    ''' Serial port wrapper used for every send and receive; cmdOpen_Click opens it and
    ''' cmdExit_Click closes it.
    ''' </summary>
    Dim oCP As New Rs232
    ''' <summary>
    ''' Running byte sum shared by send_packet and get_packet; only its low 7 bits go on the wire.
    ''' </summary>
    Private csum As Integer
    Private txdata As String
    Private rxdata As String
    ''' <summary>
    ''' Unframed copy of the last payload sent, so Timer1_Tick can resend the same data after a NAK
    ''' or a missing reply.
    ''' </summary>
    Private txsav As String
    Private txdspdata As String
    Private pktid As Integer
    ''' <summary>
    ''' Current state of the Timer1_Tick state machine: 40, 41 and 44 query the mode, and 10 to 13
    ''' transfer and verify a file.
    ''' </summary>
    Private tfunc As Integer = 0
    Private rxbyte As Byte
    Private txbyte As Byte
    ''' <summary>
    ''' Set to 1 by get_packet only when the last reply passed the start, length and checksum
    ''' checks.
    ''' </summary>
    Private pktOK As Byte
    Private pgmmode As Byte
    ''' <summary>
    ''' Becomes 1 once cmdUpgrade_Click has found all three HEX files; cmdStart_Click refuses to
    ''' start while it is 0.
    ''' </summary>
    Private startenable As Integer
    Private dbug As Integer
    Private fpath As String
    Private hexfile As String
    Private myfile As String
    Private filemask As String
    Private pgmpass As Integer
    Private crc As Integer
    ''' <summary>
    ''' Command byte base for the file being sent. It starts at 64 and drops by 16 after each
    ''' verified file, which also selects the next file.
    ''' </summary>
    Private address As Integer
    Private cfile As String
    Private fkfile As String
    Private kfile As String
    ''' <summary>
    ''' crc1 holds the CRC text the device reports and crc2 holds the file CRC as four zero-padded
    ''' hex digits; a file passes only when they match exactly.
    ''' </summary>
    Private crc1 As String
    Private crc2 As String

#End Region

    ''' <summary>
    ''' FileClose() with no arguments closes every file opened with FileOpen, including file 1 if a
    ''' transfer was interrupted.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        'Remember to close all opened files, and to close your port.
        'otherwise you'll have problem
        FileClose()
        oCP.Close()
        End
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        address = 64
    End Sub


    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click
        '/////////////////////////////////////////////////////////////////////////////////////
        '// Initialize Comm Ports
        '/////////////////////////////////////////////////////////////////////////////////////
        Dim ComNum As Integer

        ' Takes the text from the fourth character on, so "COM3" gives 3; Val returns 0 if nothing
        ' numeric follows.
        ComNum = Val(Mid(comboPort.Text, 4)) 'Get the port number

        If oCP.IsOpen Then oCP.Close() 'Close any open port

        Try
            ' Opens at 57600 baud with 7 data bits, even parity and 1 stop bit. The programming
            ' buttons are enabled only if this call succeeds.
            oCP.Open(ComNum, 57600, 7, Rs232.DataParity.Parity_Even, Rs232.DataStopBit.StopBit_1, 4096)
            cmdPgm.Enabled = True
            cmdNorm.Enabled = True
            txtTerm.AppendText(comboPort.Text & " open" & Chr(10))
            FileClose()

        Catch ex As Exception
            MessageBox.Show("Unable to open Comm" & Str(ComNum))
        End Try
    End Sub

    Private Sub comboPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles comboPort.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Frames txdata as start byte 1, a length byte that counts the whole packet, the payload, and
    ''' the low 7 bits of the sum of all earlier bytes. For payload "H" (72): length 4, sum
    ''' 1+4+72=77, so the bytes sent are 1, 4, 72, 77.
    ''' </summary>
    Sub send_packet()
        Dim n As Integer
        Dim m As Integer
        csum = 0
        m = Len(txdata)
        txsav = txdata
        txdata = Chr(1) & Chr(m + 3) & txdata
        'code to calculate checksum
        For n = 1 To m + 2
            csum += Asc(Mid(txdata, n, 1))
        Next
        txdata = txdata & Chr(csum And 127)
        oCP.Write(txdata)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim k As Integer
        Dim m As Byte
        Dim n As Integer
        Dim j As Integer
        Dim mydata As String

        mydata = ""
        ' Stopping the timer here makes each state run once per tick; a state that does not
        ' re-enable it ends the sequence.
        Timer1.Enabled = False
        ' Default spacing between steps; states 44 and 12 override it.
        Timer1.Interval = 50
        Select Case tfunc
            ' Queries the device mode after cmdPgm_Click, then reads the reply on the next tick.
            Case 40
                txdata = Chr(72)
                send_packet()
                tfunc = 41
                Timer1.Enabled = True
            Case 41
                get_packet()
                If pktOK = 1 Then
                    ' The low four bits of the third byte carry the reply code: &HE means normal
                    ' operation and &HF means programming mode.
                    k = Asc(Mid(rxdata, 3, 1)) And &HF
                    Select Case k
                        Case &HE
                            txtTerm.AppendText("AXiS 64 Normal Operation" + Chr(&HA))
                        Case &HF
                            txtTerm.AppendText("AXiS 64 Programme Mode" + Chr(&HA))
                            ' Programming mode unlocks cmdStart, which begins the file transfer.
                            pgmmode = 1
                            cmdStart.Enabled = True
                        Case Else
                            txtTerm.AppendText("Unknown Response" + Chr(&HA))
                    End Select
                Else
                    MessageBox.Show("Failed to communicate with AXiS 64")
                End If
            ' Sends the same query as state 40 but waits 2.5 s before reading the reply.
            Case 44
                txdata = Chr(72)
                send_packet()
                tfunc = 41
                Timer1.Interval = 2500
                Timer1.Enabled = True
            ' Opens the current HEX file as file number 1, which stays open across ticks until
            ' state 11 reaches the end line. The first line is read here but never sent.
            Case 10
                FileOpen(1, myfile, OpenMode.Input)
                txdata = LineInput(1)
                txtTerm.Text = "Open File " & myfile + Chr(&HA)
                txtResult.AppendText(myfile + Chr(&HA))
                tfunc = 11
                Timer1.Enabled = True
            Case 11
                txdata = LineInput(1)
                ' A line whose fourth character is "7" ends the file. The device is then sent
                ' address+9 (73 for the first file), and state 13 reads its CRC.
                If Mid(txdata, 4, 1) = "7" Then
                    FileClose(1)
                    txtTerm.AppendText(" End " + Chr(&HA))
                    txdata = Chr(address + 9)
                    send_packet()
                    tfunc = 13
                    Timer1.Enabled = True
                Else
                    'Display Data Packet
                    txdspdata = Mid(txdata, 1, 9) & "--------------------------------" & Mid(txdata, 41, 2)
                    ' The echo shows characters 1-9 and 41-42 of the line, with dashes in place of
                    ' the characters between them.
                    txtTerm.AppendText(txdspdata)
                    ' The data line is sent as text prefixed by the address byte, for example
                    ' Chr(64) for the first file.
                    txdata = Chr(address) & txdata
                    send_packet()
                    tfunc = 12
                    Timer1.Enabled = True
                End If
            Case 12
                get_packet()
                ' Replies are polled every 10 ms while data lines are flowing.
                Timer1.Interval = 10
                If pktOK = 1 Then
                    'extract the pucmd from the byte
                    k = Asc(Mid(rxdata, 3, 1)) And &HF
                    ' An ACK (&HC) moves on to the next line. Any other code, or no valid packet,
                    ' resends txsav and stays in state 12 with no retry limit.
                    If k = &HC Then ' program ACK message
                        txtTerm.AppendText(" - ACK" & Chr(10))
                        tfunc = 11
                        Timer1.Enabled = True
                    Else
                        txtTerm.AppendText(" - NAK" & Chr(10))
                        txdata = txsav
                        send_packet() 'resend the same data packet
                        tfunc = 12
                        Timer1.Enabled = True
                    End If
                Else
                    txtTerm.AppendText(" - No Response" & Chr(10))
                    txdata = txsav
                    send_packet() 'resend the same data packet
                    tfunc = 12
                    Timer1.Enabled = True
                End If
            Case 13
                get_packet()
                ' Cleared so that a missing or unrecognised reply can never match the file CRC.
                crc1 = ""
                If pktOK = 1 Then
                    'extract the pucmd from the byte
                    k = Asc(Mid(rxdata, 3, 1)) And &HF
                    If k = &H4 Then
                        ' Reply code 4 carries the device CRC as four characters starting at byte
                        ' 4.
                        crc1 = Mid(rxdata, 4, 4)
                        txtResult.AppendText("AXiS 64 CRC - " & crc1 & "    ")
                    End If
                End If
                ' Rereads the same file and skips its first line, so the CRC covers exactly the
                ' lines that states 11 and 12 sent.
                FileOpen(1, myfile, OpenMode.Input)
                txdata = LineInput(1) 'just to retrieve the first data line
                ' Starts the CRC at &HFFFF; no final XOR is applied.
                crc = &HFFFF
                Do
                    txdata = LineInput(1)
                    If Mid(txdata, 4, 1) = "7" Then
                        FileClose(1)
                        crc2 = Hex$(crc).PadLeft(4, "0"c)
                        txtResult.AppendText("File CRC - " & Hex$(crc))
                        If crc1 = crc2 Then
                            txtResult.AppendText(Space(30) & "PASS" + Chr(&HA))
                        Else
                            txtResult.AppendText(Space(30) & "FAIL" + Chr(&HA))
                            MessageBox.Show("Checksum Error. Please re-start the progamme sequence")
                            Timer1.Enabled = False
                            Exit Sub
                        End If
                        ' Stepping the address selects the next file: 48 gives the mfunc file, and
                        ' 32, 16 and 0 give the mkey file. Any other value, such as -16 after four
                        ' steps from 64, ends the upgrade.
                        address = address - 16
                        Select Case address
                            Case 48
                                myfile = fpath & "\" & fkfile
                                Timer1.Enabled = True
                                tfunc = 10
                                Exit Sub
                            Case 32
                                myfile = fpath & "\" & kfile
                                Timer1.Enabled = True
                                tfunc = 10
                                Exit Sub
                            Case 16
                                myfile = fpath & "\" & kfile
                                Timer1.Enabled = True
                                tfunc = 10
                                Exit Sub
                            Case 0
                                myfile = fpath & "\" & kfile
                                Timer1.Enabled = True
                                tfunc = 10
                                Exit Sub
                            Case Else
                                txtTerm.AppendText("Firmware Upgrade Complete" + Chr(&HA))
                                cmdNorm.Enabled = True
                                Exit Sub
                        End Select
                    Else
                        'calculate the CRC on the data received
                        For k = 0 To 15
                            ' Takes 16 bytes as hex pairs from character 10 onward, that is,
                            ' characters 10-41 of the line.
                            mydata = Mid(txdata, (k * 2) + 10, 2)
                            m = Val("&H" & mydata)
                            ' Bitwise CRC, least significant bit first, with the reflected
                            ' polynomial &H8408. Example from crc=&HFFFF and byte 1: bit 0 gives
                            ' j=0, so crc becomes &H7FFF; bit 1 gives j=1, so crc becomes &H3FFF
                            ' Xor &H8408 = &HBBF7.
                            For n = 0 To 7
                                j = crc Xor m
                                j = j And &H1
                                ' Int(x/2) floors the halved value, so for these non-negative
                                ' values it acts as a right shift by one bit.
                                crc = Int(crc / 2)
                                If j = 1 Then
                                    crc = crc Xor &H8408
                                End If
                                m = Int(m / 2)
                            Next
                        Next
                        crc = crc And &HFFFF
                    End If
                Loop
        End Select
    End Sub

    ''' <summary>
    ''' Reads all waiting bytes and sets pktOK to 1 only if the first byte is 1, the second equals
    ''' the received length, and the last equals the low 7 bits of the sum of every earlier byte. An
    ''' empty or partial read fails the first or second check, so callers treat it as no response.
    ''' </summary>
    Sub get_packet()
        Dim n As Integer
        Dim m As Integer

        pktOK = 0
        getdata()
        m = Len(rxdata)
        'sync pattern
        If Mid(rxdata, 1, 1) <> Chr(1) Then
            Exit Sub
        End If
        'packet length
        If Asc(Mid(rxdata, 2, 1)) <> m Then
            Exit Sub
        End If
        'checksum validation
        csum = 0
        For n = 1 To m - 1
            csum += Asc(Mid(rxdata, n, 1))
        Next
        csum = csum And 127
        If csum = Asc(Mid(rxdata, m, 1)) Then
            pktOK = 1
        End If
    End Sub

    ''' <summary>
    ''' Collects bytes one at a time until Read returns -1. Any exception ends the read and keeps
    ''' the bytes gathered so far in rxdata.
    ''' </summary>
    Sub getdata()
        Dim lReadCount As Integer

        rxdata = ""
        Try
            lReadCount = oCP.Read(1) 'Read from the port

            While (lReadCount <> -1)
                rxbyte = oCP.InputStream(0)
                rxdata = rxdata + Chr(rxbyte)
                lReadCount = oCP.Read(1)
            End While
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FolderBrowserDialog1_HelpRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderBrowserDialog1.HelpRequest

    End Sub


    ''' <summary>
    ''' Asks for the release folder and checks for a file matching each of mcon*.hex, mfunc*.hex and
    ''' mkey*.hex. Dir returns the first match's name or an empty string, and startenable becomes 1
    ''' only when all three are found.
    ''' </summary>
    Private Sub cmdUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpgrade.Click
        startenable = 0
        FolderBrowserDialog1.Description = "Please select the folder containing the firmware release"
        FolderBrowserDialog1.ShowDialog()
        fpath = FolderBrowserDialog1.SelectedPath
        txtTerm.AppendText("Firmware Location - " & fpath & Chr(&HA))
        cfile = Dir(fpath + "\" + "mcon*.hex")
        If (cfile = "") Then
            MessageBox.Show("HEX file MCONx_x.HEX not found")
            Exit Sub
        End If
        fkfile = Dir(fpath + "\" + "mfunc*.hex")
        If (fkfile = "") Then
            MessageBox.Show("HEX file MFUNCx_x.HEX not found")
            Exit Sub
        End If
        kfile = Dir(fpath + "\" + "mkey*.hex")
        If (kfile = "") Then
            MessageBox.Show("HEX file MKEYx_x.HEX not found")
            Exit Sub
        End If
        startenable = 1
    End Sub

    ''' <summary>
    ''' Sends command 75 and resets address to 64; after one second, state 40 queries the device
    ''' mode.
    ''' </summary>
    Private Sub cmdPgm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPgm.Click

        FileClose()
        txdata = Chr(75)
        send_packet()
        address = 64
        tfunc = 40
        Timer1.Interval = 1000
        Timer1.Enabled = True
    End Sub

    Private Sub lblPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPort.Click

    End Sub

    ''' <summary>
    ''' Sends command 74, and state 44 then queries the mode. The start and stop buttons are
    ''' disabled so that no transfer can run meanwhile.
    ''' </summary>
    Private Sub cmdNorm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNorm.Click
        FileClose()
        address = 40
        cmdStart.Enabled = False
        cmdStop.Enabled = False
        txdata = Chr(74)
        send_packet()
        tfunc = 44
        Timer1.Enabled = True
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Begins with the mcon file at address 64. cmdNorm stays disabled until state 13 reports the
    ''' upgrade complete.
    ''' </summary>
    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click
        If startenable = 0 Then
            MessageBox.Show("Please select Firmware Location")
            Timer1.Enabled = False
            Exit Sub
        End If
        tfunc = 10
        myfile = fpath & "\" & cfile
        Timer1.Enabled = True
        address = 64
        cmdNorm.Enabled = False
        cmdStop.Enabled = True

    End Sub

    Private Sub txtTerm_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTerm.TextChanged

    End Sub

    ''' <summary>
    ''' Stops the state machine at its current step and closes any open HEX file.
    ''' </summary>
    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        FileClose()
        Timer1.Enabled = False
        txtResult.AppendText("Cancelled by User" + Chr(&HA))
    End Sub

End Class
