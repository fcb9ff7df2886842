' Stand-in for the DVD changer, a device that is not rebuilt here. It plays the player on one end
' of a pseudo-terminal pair made by socat, so every frame of the library crosses a serial line.
Imports System.IO
Imports System.IO.Ports
Imports System.Text

''' <summary>
''' Serves the player's end of the line and keeps the state that the frames set, for the
''' stand-in program and for the tests, which run it in-process.
''' </summary>
Public Class Player

#Region "Declare Global Variables"
    Public Power As Integer = 0                 'Last power byte set
    Public Broadcast As Boolean = False         'Broadcast mode (true = on/false = off)
    Public Disc As Integer = 1                  'Current disc
    Public Track As Integer = 1                 'Current track
    Public Chapter As Integer = 1               'Current chapter
    Public LastKey As Integer = -1              'Code of the last single-key frame
    Public Frames As Integer = 0                'Count of valid frames taken
    Public Failing As Boolean = False           'Set only by a test's own call: answer 00, never FD
    Public Mute As Boolean = False              'Set only by a test's own call: answer FD, never a data frame

    Dim m_Texts As New Dictionary(Of String, String)  'Disc texts by disc and type byte, e.g. "12 10"
    Dim m_Socat As Process                      'The socat that makes the pseudo-terminal pair
    Dim m_Port As SerialPort                    'The player's own end of the pair
#End Region

#Region "Start / Stop"

    ''' <summary>
    ''' Links port N as "COM" and N in the working folder, opens the other end at 9600 8N1 and
    ''' serves it on a background thread.
    ''' </summary>
    Public Sub Start(ByVal intPort As Integer)
        Dim strLink As String = "COM" & intPort & "-player"

        For Each strLine As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "DiscTexts.tsv"))
            Dim strFields() As String = strLine.Split(vbTab)
            If Not strLine.StartsWith("#") Then m_Texts(CInt(strFields(0)) & " " & strFields(1)) = strFields(2)
        Next

        m_Socat = Process.Start("socat", "pty,rawer,link=COM" & intPort & " pty,rawer,link=" & strLink)
        While Not File.Exists(strLink) OrElse Not File.Exists("COM" & intPort)
            Threading.Thread.Sleep(50)
        End While

        m_Port = New SerialPort(strLink, 9600, Parity.None, 8, StopBits.One)
        m_Port.Open()
        Dim thrServe As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        thrServe.Start()
    End Sub

    ''' <summary>
    ''' Closes the player's end and ends socat with SIGTERM, so that it removes its links.
    ''' </summary>
    Public Sub [Stop]()
        m_Port.Close()
        Process.Start("kill", CStr(m_Socat.Id)).WaitForExit()
        m_Socat.WaitForExit()
    End Sub

#End Region

#Region "Serve Frames"

    ''' <summary>
    ''' Reads frames (02, N, N data bytes, checksum) until the port is closed, skipping bytes
    ''' before a 02. A frame is valid when N, the data and the checksum add up to 0 modulo 256.
    ''' </summary>
    Private Sub Serve()
        Try
            Do
                If m_Port.ReadByte() = &H2 Then
                    Dim intCount As Integer = m_Port.ReadByte()
                    Dim bytFrame(intCount + 2) As Byte
                    Dim intSum As Integer = intCount
                    bytFrame(0) = &H2
                    bytFrame(1) = intCount
                    For intIndex As Integer = 2 To intCount + 2
                        bytFrame(intIndex) = m_Port.ReadByte()
                        intSum = intSum + bytFrame(intIndex)
                    Next

                    Dim bytReply() As Byte = {&H0}
                    If intSum Mod 256 = 0 And Not Failing Then bytReply = Take_Frame(bytFrame)
                    m_Port.Write(bytReply, 0, bytReply.Length)
                End If
            Loop
        Catch ex As Exception When Not m_Port.IsOpen
            'Stop closed the port
        End Try
    End Sub

    ''' <summary>
    ''' Sets the state that a valid frame asks for, prints one line for it and returns the reply:
    ''' FD, or a data frame for a text or disc number request while broadcast is on and not muted.
    ''' </summary>
    Private Function Take_Frame(ByVal bytFrame As Byte()) As Byte()
        Dim bytReply() As Byte = {&HFD}
        Dim strLine As String

        If bytFrame(2) <> &HD0 Then Return {&H0}
        Select Case bytFrame(3)
            Case &H60
                Power = bytFrame(4)
                strLine = "power " & bytFrame(4).ToString("X2")
            Case &H62
                Broadcast = (bytFrame(4) = 1)
                strLine = "broadcast " & If(Broadcast, "on", "off")
            Case &H4A
                Disc = From_Bcd(bytFrame(4), bytFrame(5))
                Track = From_Bcd(bytFrame(6), bytFrame(7))
                Chapter = From_Bcd(bytFrame(8), bytFrame(9))
                strLine = "disc " & Disc & " track " & Track & " chapter " & Chapter
            Case &H90
                'The type byte is frame index 10; the reply echoes the 10 data bytes, then the text
                Dim strText As String = m_Texts.GetValueOrDefault(Disc & " " & bytFrame(10).ToString("X2"), "")
                strLine = "text " & bytFrame(10).ToString("X2")
                If Broadcast And Not Mute Then bytReply = Data_Frame(bytFrame.Skip(2).Take(10).Concat(Encoding.ASCII.GetBytes(strText.PadRight(48).Substring(0, 48))))
            Case &H82
                strLine = "disc number"
                If Broadcast And Not Mute Then bytReply = Data_Frame(New Byte() {&HD0, &H82, &H0}.Concat(Encoding.ASCII.GetBytes((Disc Mod 100).ToString("00"))))
            Case Else
                If bytFrame(1) <> 2 Then Return {&H0}
                LastKey = bytFrame(3)
                If LastKey = &HA Then Disc = Disc + 1
                If LastKey = &HB Then Disc = Disc - 1
                strLine = "key " & bytFrame(3).ToString("X2")
        End Select

        Frames = Frames + 1
        Console.WriteLine(strLine)
        Return bytReply
    End Function

    ''' <summary>
    ''' Frames the data as 02, N, data, checksum.
    ''' </summary>
    Private Function Data_Frame(ByVal bytData As IEnumerable(Of Byte)) As Byte()
        Dim lstFrame As New List(Of Byte) From {&H2, bytData.Count}
        lstFrame.AddRange(bytData)
        lstFrame.Add(0 - lstFrame.Skip(1).Sum(Function(b) CInt(b)))
        Return lstFrame.ToArray()
    End Function

    ''' <summary>
    ''' Reads four BCD digits, high byte first.
    ''' </summary>
    Private Function From_Bcd(ByVal bytHigh As Byte, ByVal bytLow As Byte) As Integer
        Return (bytHigh >> 4) * 1000 + (bytHigh And &HF) * 100 + (bytLow >> 4) * 10 + (bytLow And &HF)
    End Function

#End Region

End Class
