' Drives a Sony 777ES player over a serial port by building short binary frames and sending them
' through one shared Rs232 object. Every frame starts with &H2, holds a count N at index 1, then
' &HD0, a command byte and any data bytes. Send_Player_Command or Send_For_Response_Command writes
' a checksum at index N+2 and sends the frame up to ten times until a reply arrives. Most public
' commands follow the same order: Initialize_Player opens the port and sends the
' start-communication frame, the command frame is sent, then Close_Player releases the port. The
' two query methods wrap that cycle between Set_Broadcast_Mode calls that switch the mode to 1 and
' back to 0, and they read fixed positions of the reply as ASCII.
Imports System.Math
Imports System.IO.Ports

Public Class Sony777ES

#Region "Declare Global Variables"
    ''' <summary>
    ''' The single port object shared by every method. Each public command opens it in
    ''' Initialize_Player and closes it again, so two commands running at the same time on one
    ''' instance would be using the same port.
    ''' </summary>
    Dim m_CommPort As New Rs232                 'Communication port object
    Dim m_IsModemFound As Boolean = False       'Status of the serial port (true = found/false = not found)
    Dim m_ModemPort As Integer = 0              'Current Com port used 
#End Region

#Region "Initialize Player"

    'START COMMUNICATION
    'On Send: Start communication for real time / DT_Start = 0x1C
    'On Receive: Identify a 777ES player / DT_Start = 0x06
    '            Error status code of the player / DT_Start = 0xFD
    Dim byt_Initialize() As Byte = {&H2, &H3, &HD0, &H60, &H1, &HCC, &H0}

#End Region

    ''' <summary>
    ''' Key code bytes. Each is placed at index 3 of a frame, right after &amp;HD0, by the matching
    ''' public command. The numeric keys 0 to 9 use codes equal to the digit.
    ''' </summary>
    Dim byt_Numeric_Key_0 As Byte = &H0
    Dim byt_Numeric_Key_1 As Byte = &H1
    Dim byt_Numeric_Key_2 As Byte = &H2
    Dim byt_Numeric_Key_3 As Byte = &H3
    Dim byt_Numeric_Key_4 As Byte = &H4
    Dim byt_Numeric_Key_5 As Byte = &H5
    Dim byt_Numeric_Key_6 As Byte = &H6
    Dim byt_Numeric_Key_7 As Byte = &H7
    Dim byt_Numeric_Key_8 As Byte = &H8
    Dim byt_Numeric_Key_9 As Byte = &H9
    Dim byt_Disc_Plus As Byte = &HA
    Dim byt_Disc_Minus As Byte = &HB
    Dim byt_Folder As Byte = &HC
    Dim byt_Audio As Byte = &HD
    Dim byt_Subtitle As Byte = &HE
    Dim byt_Angle As Byte = &HF
    Dim byt_Previous As Byte = &H10
    Dim byt_Next As Byte = &H11
    Dim byt_Play As Byte = &H12
    Dim byt_Pause As Byte = &H13
    Dim byt_Stop As Byte = &H14
    Dim byt_Cursor_Up As Byte = &H15
    Dim byt_Cursor_Left As Byte = &H16
    Dim byt_Enter As Byte = &H17
    Dim byt_Cursor_Right As Byte = &H18
    Dim byt_Cursor_Down As Byte = &H19
    Dim byt_Top_Menu As Byte = &H1A
    Dim byt_Menu As Byte = &H1B
    Dim byt_Return As Byte = &H1C
    Dim byt_Time_Text As Byte = &H1D
    Dim byt_One_All_Discs As Byte = &H1E
    Dim byt_Rev_Scan_Slow As Byte = &H20
    Dim byt_Fwd_Scan_Slow As Byte = &H21
    Dim byt_Clear As Byte = &H22
    ''' <summary>
    ''' Disc_Direct_Set, Power_Set and Broadcast_Mode_Set are sent with data bytes after them, so
    ''' their frames have N greater than 2: three two-byte BCD numbers, one power byte and one mode
    ''' byte respectively.
    ''' </summary>
    Dim byt_Setup_Lock_Set As Byte = &H44
    Dim byt_Disc_Direct_Set As Byte = &H4A
    Dim byt_Power_Set As Byte = &H60
    Dim byt_Broadcast_Mode_Set As Byte = &H62

#Region "Functions"

#Region "Send Sony Player Commands"

    ''' <summary>
    ''' Adds the checksum to a command frame and sends it until the player answers. The caller's
    ''' array is changed in place: the byte at index N+2, where N is byt_Command(1), is overwritten
    ''' with the checksum, so each frame literal reserves a placeholder byte there. For the shared
    ''' field byt_Initialize, that rewrite lands in the field itself on every call. Returns True at
    ''' the first reply whose first byte is FD, and False after ten attempts.
    ''' </summary>
    Private Function Send_Player_Command(ByVal byt_Command As Byte()) As Boolean
        'Send 8 bytes to the player for a response
        'For example, start communication command is 8 bytes
        'Each command that is sent following the initial start communication command can return
        'all the information that is needed from the player.
        Dim Retry As Integer = 0
        Dim bytChecksum As Byte = 0
        Dim intByteCount As Integer = 0

        'Loop through the number of bytes of data
        'Add the data together for the check sum total
        For intByteCount = 0 To byt_Command(1)
            ' Sums indices 1 through N+1: the count byte, &HD0, the command byte and every data
            ' byte, leaving out the leading &H2. For the play frame {&H2, &H2, &HD0, &H12, &H0}, N
            ' is 2, so indices 1, 2 and 3 are summed and the result goes to index 4, the last one.
            bytChecksum = bytChecksum + byt_Command(intByteCount + 1)
        Next

        'Subtract the check sum total from 0
        'This will be the checksum byte that the player uses to confirm the 
        'data was received properly
        bytChecksum = 0 - bytChecksum

        'Update the appropriate checksum in the byt_Command byte array
        byt_Command(byt_Command(1) + 2) = bytChecksum

        ' Each attempt resends the whole frame. A player that acted on a frame but whose reply did
        ' not start with FD receives the same frame again on the next pass.
        While Retry < 10

            'Execute the command
            m_CommPort.Write(byt_Command)
            ' Only a reply whose first byte is FD counts as success. Any other first byte,
            ' or no reply at all, counts as a failed attempt.
            Dim Response() As Byte = m_CommPort.ReadBytes(0)
            'If the player responded appropriately
            'return command send status as true
            If Response.Length > 0 AndAlso Response(0) = &HFD Then
                Return True
            End If
            Retry = Retry + 1
        End While

        ' Reached after ten attempts with no FD reply. The caller gets False rather than an
        ' exception.
        Return False
    End Function

    ''' <summary>
    ''' Packs a decimal number into BCD, one decimal digit per four-bit nibble. It peels off
    ''' thousands, hundreds, tens and units and weights them by 4096, 256, 16 and 1. For 1234: x = 1
    ''' adds 4096, x = 2 adds 512, x = 3 adds 48, and 4 is added last, giving 4660, which is
    ''' &amp;H1234.
    ''' </summary>
    Private Function bcd(ByVal value As Integer) As Integer
        Dim x As Integer
        Dim result As Integer = 0

        ' Values above 9999 are brought down to four digits by subtracting 9999 repeatedly. So
        ' 10005 becomes 6, and 20000 becomes 2.
        While value > 9999
            value = value - 9999
        End While

        ' Math.Floor drops the fraction of the Double quotient before that digit is removed from
        ' value. For example, 1234 / 1000 = 1.234 gives x = 1 and leaves 234.
        x = Math.Floor(value / 1000)
        value = value - (x * 1000)
        result = result + (4096 * x)

        x = Math.Floor(value / 100)
        value = value - (x * 100)
        result = result + (256 * x)

        x = Math.Floor(value / 10)
        value = value - (x * 10)
        result = result + (16 * x)

        result = result + value

        Return result
    End Function

#End Region

#Region "Send Sony Player Commands For Response"

    ''' <summary>
    ''' Uses the same framing, checksum placement and ten-attempt loop as Send_Player_Command. Here
    ''' success is a reply whose first byte is &amp;H2, and the reply array itself is returned.
    ''' After ten failed attempts the function ends without a Return, so the caller receives
    ''' Nothing, which both query methods test for.
    ''' </summary>
    Private Function Send_For_Response_Command(ByVal byt_Command As Byte()) As Byte()
        'Send 8 bytes to the player for a response
        'For example, start communication command is 8 bytes
        'Each command that is sent following the initial start communication command can return
        'all the information that is needed from the player. The response bytes vary from 
        'command to command therefore the system needs to study the mode of the player
        'to determine how many bytes will be sent as response
        Dim Retry As Integer = 0

        Dim bytChecksum As Byte = 0
        Dim intByteCount As Integer = 0
        'Loop through the number of bytes of data
        'Add the data together for the check sum total
        For intByteCount = 0 To byt_Command(1)
            ' Same index range as in Send_Player_Command: indices 1 through N+1 are summed, and
            ' the result is stored at index N+2.
            bytChecksum = bytChecksum + byt_Command(intByteCount + 1)
        Next

        'Subtract the check sum total from 0
        'This will be the checksum byte that the player uses to confirm the 
        'data was received properly
        bytChecksum = 0 - bytChecksum

        'Update the appropriate checksum in the byt_Command byte array
        byt_Command(byt_Command(1) + 2) = bytChecksum

        While Retry < 10

            'Execute the command
            m_CommPort.Write(byt_Command)

            'Determine the number of bytes to read from the command
            Dim Response() As Byte = m_CommPort.ReadBytes(0)

            'If the player responded appropriately
            'return command send status as true
            If Response.Length > 0 AndAlso Response(0) = &H2 Then
                ' Only the first byte of the reply is checked here. Callers read fixed positions
                ' from it.
                Return Response
            End If
            Retry = Retry + 1
        End While

    End Function

#End Region

#Region "Initialize Player"

#Region "Open Port / Start Communication"

    ''' <summary>
    ''' Opens the numbered port and sends the start-communication frame through Send_Player_Command.
    ''' Returns True only when the port opened and the player answered that frame with FD. On an
    ''' unanswered handshake the port is still open when False comes back, which is why callers run
    ''' Close_Player on that branch as well.
    ''' </summary>
    Private Function Initialize_Player(ByVal intCommPort As Integer) As Boolean

        '1. Open the appropriate COM port

        Try
            ' The port runs at 9600 baud with 8 data bits, no parity and one stop bit. A port
            ' that cannot be opened is reported like a failed handshake.
            m_CommPort.Open(intCommPort, 9600, 8, Rs232.DataParity.Parity_None, Rs232.DataStopBit.StopBit_1, 4096)
        Catch ex As Exception
            Return False
        End Try

        '2. Start Communication / Identify player and Report Status
        If Send_Player_Command(byt_Initialize) = True Then
            Return True
        End If

        Return False
    End Function

#Region "Close Player / Stop Communication"
    ''' <summary>
    ''' Releases the shared port so the next Initialize_Player can open it again. It has no Return
    ''' statement, so it returns False; every caller ignores that value.
    ''' </summary>
    Private Function Close_Player() As Boolean

        '2. Close the appropriate COM port
        m_CommPort.Close()

    End Function
#End Region

#End Region

#End Region

    ''' <summary>
    ''' Sets the player's broadcast mode in its own open, handshake, send and close cycle. The
    ''' intCommPort argument is only passed on to Initialize_Player. Returns True only when both the
    ''' handshake and the mode frame got an FD reply.
    ''' </summary>
    Private Function Set_Broadcast_Mode(ByVal intCommPort As Integer, ByVal intMode As Integer) As Boolean
        Dim byt_Broadcast() As Byte
        Dim byt_Broadcast_Status As Byte

        ' Only 1 maps to status &H1. A value of 0, 2 or anything else sends &H0.
        If intMode = 1 Then
            byt_Broadcast_Status = &H1
        Else
            byt_Broadcast_Status = &H0
        End If

        ' N is 3 and the checksum is written over the trailing &HCA.
        byt_Broadcast = New Byte() {&H2, &H3, &HD0, byt_Broadcast_Mode_Set, byt_Broadcast_Status, &HCA}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Broadcast) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            ' Reached both when Open threw and when the handshake went unanswered. In the second
            ' case the port is open, and this close releases it.
            Close_Player()
            Return False
        End If
    End Function

#End Region

#Region "Command & Status Functions"

#Region "System Functions"

    ''' <summary>
    ''' Runs only the open and handshake steps and reports whether the player answered. No command
    ''' frame follows.
    ''' </summary>
    Public Function Test_Initialize_Command(ByVal intCommPort As Integer) As Boolean
        If Initialize_Player(intCommPort) Then
            Return True
        End If

        Return False
    End Function

#Region "System Control - Normal"

    ''' <summary>
    ''' Powers the player with Power_Command(&amp;H1), waits 20 seconds, then sends a disc-direct
    ''' frame. The frame holds disc, track and chapter as BCD, two bytes each, high byte first. For
    ''' disc 12, track 5 and chapter 3, the BCD values are &amp;H12, &amp;H5 and &amp;H3, so bytes 4
    ''' to 9 are &amp;H0, &amp;H12, &amp;H0, &amp;H5, &amp;H0, &amp;H3.
    ''' </summary>
    Public Function LoadDisc_Command(ByVal intCommPort As Integer, ByVal intDisc As Integer, ByVal intTrack As Integer, ByVal intChapter As Integer) As Boolean
        Dim byt_LoadDisc() As Byte
        Dim intBCDTrack As Integer
        Dim intBCDChapter As Integer
        Dim intBCDDisc As Integer

        intBCDTrack = bcd(intTrack)
        intBCDChapter = bcd(intChapter)
        intBCDDisc = bcd(intDisc)

        ' Disc must lie between 0 and 400 inclusive. Outside that range, Return Nothing in a
        ' Boolean function yields False before the port is touched. Track and chapter are not
        ' range-checked.
        If intDisc > 400 Or intDisc < 0 Then
            Return Nothing
        End If

        ' N is 9, so indices 1 to 10 are summed and the trailing &H0 at index 11 takes the
        ' checksum. Index 10 stays &H0 as a data byte.
        byt_LoadDisc = New Byte() {&H2, &H9, &HD0, byt_Disc_Direct_Set, intBCDDisc >> 8, intBCDDisc, intBCDTrack >> 8, intBCDTrack, intBCDChapter >> 8, intBCDChapter, &H0, &H0}

        ' Power_Command opens, handshakes, sends and closes on its own. Its result is ignored, so
        ' the load is attempted even if powering on failed.
        Call Power_Command(intCommPort, &H1)
        ' Sleep blocks the calling thread for 20000 ms before the second open. A UI thread calling
        ' this method stays unresponsive for that time.
        Threading.Thread.Sleep(20000)
        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_LoadDisc) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function
#End Region

#End Region

#Region "Deck Operations"

    ''' <summary>
    ''' Sends the play key byte &amp;H12 in a two-byte frame (N = 2) after the handshake; the final
    ''' &amp;H0 is the checksum slot. Returns True only if both the handshake and the key frame were
    ''' answered with FD. The port is closed on every path.
    ''' </summary>
    Public Function Play_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Play() As Byte

        ' Me.byt_Play names the class field, because the local array declared above has the same
        ' name and hides it.
        byt_Play = New Byte() {&H2, &H2, &HD0, Me.byt_Play, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Play) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle as Play_Command, with the stop key byte &amp;H14.
    ''' </summary>
    Public Function Stop_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Stop() As Byte

        byt_Stop = New Byte() {&H2, &H2, &HD0, Me.byt_Stop, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Stop) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle as Play_Command, with the pause key byte &amp;H13.
    ''' </summary>
    Public Function Pause_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Pause() As Byte

        byt_Pause = New Byte() {&H2, &H2, &HD0, Me.byt_Pause, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Pause) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

#End Region

#Region "Cursor Commands"
    ''' <summary>
    ''' Sends the cursor-up byte &amp;H15 in a two-byte frame. The result is True only when both the
    ''' handshake and this frame got FD replies.
    ''' </summary>
    Public Function Up_Cursor_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Cursor_Up() As Byte

        byt_Cursor_Up = New Byte() {&H2, &H2, &HD0, Me.byt_Cursor_Up, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Cursor_Up) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the cursor-down byte &amp;H19.
    ''' </summary>
    Public Function Down_Cursor_Command(ByVal intCommPort As Integer) As Boolean
        Dim byt_Cursor_Down() As Byte

        byt_Cursor_Down = New Byte() {&H2, &H2, &HD0, Me.byt_Cursor_Down, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Cursor_Down) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the cursor-left byte &amp;H16.
    ''' </summary>
    Public Function Left_Cursor_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Cursor_Left() As Byte

        byt_Cursor_Left = New Byte() {&H2, &H2, &HD0, Me.byt_Cursor_Left, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Cursor_Left) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the cursor-right byte &amp;H18.
    ''' </summary>
    Public Function Right_Cursor_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Cursor_Right() As Byte

        byt_Cursor_Right = New Byte() {&H2, &H2, &HD0, Me.byt_Cursor_Right, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Cursor_Right) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the enter byte &amp;H17.
    ''' </summary>
    Public Function Enter_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Enter() As Byte

        byt_Enter = New Byte() {&H2, &H2, &HD0, Me.byt_Enter, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Enter) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the top menu byte &amp;H1A.
    ''' </summary>
    Public Function Top_Menu_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Top_Menu() As Byte

        byt_Top_Menu = New Byte() {&H2, &H2, &HD0, Me.byt_Top_Menu, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Top_Menu) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the menu byte &amp;H1B.
    ''' </summary>
    Public Function Menu_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Menu() As Byte

        byt_Menu = New Byte() {&H2, &H2, &HD0, Me.byt_Menu, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Menu) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

#End Region

#Region "Track Functions"

    ''' <summary>
    ''' Sends the audio key byte &amp;HD after the handshake and closes the port whatever the
    ''' outcome.
    ''' </summary>
    Public Function Audio_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Audio() As Byte

        byt_Audio = New Byte() {&H2, &H2, &HD0, Me.byt_Audio, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Audio) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with the subtitle byte &amp;HE.
    ''' </summary>
    Public Function Subtitle_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Subtitle() As Byte

        byt_Subtitle = New Byte() {&H2, &H2, &HD0, Me.byt_Subtitle, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Subtitle) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the angle byte &amp;HF.
    ''' </summary>
    Public Function Angle_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Angle() As Byte

        byt_Angle = New Byte() {&H2, &H2, &HD0, Me.byt_Angle, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Angle) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

#End Region

#Region "Key Operations"

    ''' <summary>
    ''' Same cycle with the previous key byte &amp;H10.
    ''' </summary>
    Public Function Previous_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Previous() As Byte

        byt_Previous = New Byte() {&H2, &H2, &HD0, Me.byt_Previous, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Previous) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with the next key byte &amp;H11.
    ''' </summary>
    Public Function Next_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Next() As Byte

        byt_Next = New Byte() {&H2, &H2, &HD0, Me.byt_Next, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Next) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with the return key byte &amp;H1C.
    ''' </summary>
    Public Function Return_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Return() As Byte

        byt_Return = New Byte() {&H2, &H2, &HD0, Me.byt_Return, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Return) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with the time/text byte &amp;H1D.
    ''' </summary>
    Public Function Time_Text_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Time_Text() As Byte

        byt_Time_Text = New Byte() {&H2, &H2, &HD0, Me.byt_Time_Text, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Time_Text) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

#End Region

#Region "Scan Commands"

    ''' <summary>
    ''' Same cycle with the forward slow scan byte &amp;H21.
    ''' </summary>
    Public Function Fwd_Scan_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Fwd_Scan_Slow() As Byte

        byt_Fwd_Scan_Slow = New Byte() {&H2, &H2, &HD0, Me.byt_Fwd_Scan_Slow, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Fwd_Scan_Slow) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with the reverse slow scan byte &amp;H20.
    ''' </summary>
    Public Function Rev_Scan_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Rev_Scan_Slow() As Byte

        byt_Rev_Scan_Slow = New Byte() {&H2, &H2, &HD0, Me.byt_Rev_Scan_Slow, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Rev_Scan_Slow) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

#End Region

#Region "Key Operations"

    ''' <summary>
    ''' Same cycle with the clear byte &amp;H22.
    ''' </summary>
    Public Function Clear_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Clear() As Byte

        byt_Clear = New Byte() {&H2, &H2, &HD0, Me.byt_Clear, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Clear) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends numeric key 0, whose code byte is &amp;H0. The key fields are used without Me. because
    ''' the local array names differ from them. The frame's last byte is still the checksum slot.
    ''' </summary>
    Public Function Key_0_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key0() As Byte

        byt_Key0 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_0, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key0) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H1.
    ''' </summary>
    Public Function Key_1_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key1() As Byte

        byt_Key1 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_1, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key1) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H2.
    ''' </summary>
    Public Function Key_2_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key2() As Byte

        byt_Key2 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_2, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key2) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H3.
    ''' </summary>
    Public Function Key_3_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key3() As Byte

        byt_Key3 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_3, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key3) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H4.
    ''' </summary>
    Public Function Key_4_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key4() As Byte

        byt_Key4 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_4, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key4) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H5.
    ''' </summary>
    Public Function Key_5_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key5() As Byte

        byt_Key5 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_5, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key5) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H6.
    ''' </summary>
    Public Function Key_6_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key6() As Byte

        byt_Key6 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_6, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key6) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H7.
    ''' </summary>
    Public Function Key_7_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key7() As Byte

        byt_Key7 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_7, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key7) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H8.
    ''' </summary>
    Public Function Key_8_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key8() As Byte

        byt_Key8 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_8, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key8) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with numeric key byte &amp;H9.
    ''' </summary>
    Public Function Key_9_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Key9() As Byte

        byt_Key9 = New Byte() {&H2, &H2, &HD0, byt_Numeric_Key_9, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Key9) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the disc plus byte &amp;HA.
    ''' </summary>
    Public Function Disc_Plus_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Disc_Plus() As Byte

        byt_Disc_Plus = New Byte() {&H2, &H2, &HD0, Me.byt_Disc_Plus, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Disc_Plus) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

    ''' <summary>
    ''' Same cycle with the disc minus byte &amp;HB.
    ''' </summary>
    Public Function Disc_Minus_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Disc_Minus() As Byte

        byt_Disc_Minus = New Byte() {&H2, &H2, &HD0, Me.byt_Disc_Minus, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Disc_Minus) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same cycle with the folder byte &amp;HC.
    ''' </summary>
    Public Function Folder_Command(ByVal intCommPort As Integer) As Boolean

        Dim byt_Folder() As Byte

        byt_Folder = New Byte() {&H2, &H2, &HD0, Me.byt_Folder, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Folder) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

#End Region

#Region "Change One/All Discs Mode"

    ''' <summary>
    ''' Same cycle with the one/all discs byte &amp;H1E.
    ''' </summary>
    Public Function One_All_Discs_Command(ByVal intCommPort As Integer) As Boolean
        Dim byt_One_All_Discs() As Byte

        byt_One_All_Discs = New Byte() {&H2, &H2, &HD0, Me.byt_One_All_Discs, &H0}
        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_One_All_Discs) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If


    End Function

#End Region

    ''' <summary>
    ''' Uses the same two-byte frame with the fixed command byte &amp;H3F, which matches none of the
    ''' named key fields. Reports whether the handshake and that frame both got an FD reply.
    ''' </summary>
    Public Function Test_Command(ByVal intCommPort As Integer) As Boolean

        Dim bytTest() As Byte

        bytTest = New Byte() {&H2, &H2, &HD0, &H3F, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(bytTest) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends a power frame with N = 3 whose data byte is intPower as given; the trailing &amp;H0 is
    ''' the checksum slot. LoadDisc_Command calls this with &amp;H1. intPower is stored in a Byte
    ''' array element, so it has to fit between 0 and 255.
    ''' </summary>
    Public Function Power_Command(ByVal intCommPort As Integer, ByVal intPower As Integer) As Boolean
        Dim byt_Power() As Byte

        byt_Power = New Byte() {&H2, &H3, &HD0, byt_Power_Set, intPower, &H0}

        If Initialize_Player(intCommPort) Then
            If Send_Player_Command(byt_Power) Then
                Close_Player()
                Return True
            Else
                Close_Player()
                Return False
            End If
        Else
            Close_Player()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads disc text from the player. Broadcast mode is set to 1, a new session sends a query
    ''' frame through Send_For_Response_Command, and reply bytes 12 through 59 are decoded as ASCII.
    ''' The port is then closed and broadcast mode set back to 0. Each Set_Broadcast_Mode call runs
    ''' its own full open and close, so one call of this method opens the port three times.
    ''' </summary>
    Public Function Get_Disc_Text_Command(ByVal intCommPort As Integer, ByVal intType As Integer) As String
        Dim byt_Get_Disc_Text() As Byte
        Dim byt_Response() As Byte
        Dim byt_Bytes() As Byte
        Dim byt_Type As Byte
        Dim intArrayCounter As Integer
        Dim intResponseIndex As Integer
        Dim ascii As New System.Text.ASCIIEncoding()
        Dim intMode As Integer
        Dim strDiscText As String


        ' intType 1, 2 and 3 select type bytes &H0, &H1 and &H10. Any other value leaves byt_Type
        ' at its default 0, the same as type 1.
        If intType = 1 Then
            byt_Type = &H0
        ElseIf intType = 2 Then
            byt_Type = &H1
        ElseIf intType = 3 Then
            byt_Type = &H10
        End If
        ' N is &HA (10), so indices 1 to 11 are summed and the trailing &H41 at index 12 is
        ' overwritten with the checksum. The type byte sits at index 10.
        byt_Get_Disc_Text = New Byte() {&H2, &HA, &HD0, &H90, &H0, &H0, &H0, &H0, &H11, &H44, byt_Type, &H0, &H41}

        intArrayCounter = 0
        ' Text starts at reply index 12. The loop copies up to but not including index 60, 48
        ' bytes in all, so a reply shorter than 60 bytes makes the copy throw.
        intResponseIndex = 12

        intMode = 1
        ' The result is ignored, so the query is still sent if the mode switch failed.
        Call Set_Broadcast_Mode(intCommPort, intMode)
        If Initialize_Player(intCommPort) Then
            byt_Response = Send_For_Response_Command(byt_Get_Disc_Text)
        End If
        ' byt_Response is still Nothing when Initialize_Player failed, because the query is then
        ' never sent. It is also Nothing when all ten query attempts failed.
        If byt_Response IsNot Nothing Then

            While intResponseIndex < 60
                ' ReDim Preserve grows the buffer by one element per pass and keeps the earlier
                ' bytes, so it ends holding exactly the copied bytes.
                ReDim Preserve byt_Bytes(intArrayCounter)
                byt_Bytes(intArrayCounter) = byt_Response(intResponseIndex)
                intArrayCounter = intArrayCounter + 1
                intResponseIndex = intResponseIndex + 1
            End While

            ' All 48 bytes are decoded with no trimming, so any zero bytes in that range become
            ' characters in the string. Bytes above 127 come out as '?' under ASCIIEncoding.
            strDiscText = ascii.GetString(byt_Bytes)
        Else
            ' A failed handshake, or no reply starting with 02, is returned as this text instead
            ' of an exception. Callers can tell it apart only by comparing strings.
            strDiscText = "Player failed to initialize!"
        End If

        ' Closed before the mode reset, because Set_Broadcast_Mode opens the same shared port
        ' object again.
        Call Close_Player()
        intMode = 0
        ' Runs on both the success and the failure path, so mode 0 is requested even when the
        ' query failed.
        Call Set_Broadcast_Mode(intCommPort, intMode)

        Return strDiscText
    End Function


    ''' <summary>
    ''' Asks the player for the current disc number. It uses the same mode-1, query, close, mode-0
    ''' sequence as Get_Disc_Text_Command and returns the number read from two reply bytes.
    ''' </summary>
    Public Function Get_Disc_Number_Command(ByVal intCommPort As Integer) As Integer
        Dim byt_Get_Disc_Number() As Byte
        Dim byt_Response() As Byte
        Dim byt_Bytes() As Byte
        Dim intArrayCounter As Integer
        Dim intResponseIndex As Integer
        Dim ascii As New System.Text.ASCIIEncoding()
        Dim intMode As Integer
        Dim intDisc As Integer

        ' N is 2, so the checksum replaces the trailing &HAC at index 4.
        byt_Get_Disc_Number = New Byte() {&H2, &H2, &HD0, &H82, &HAC}

        intArrayCounter = 0
        ' Only reply indices 5 and 6 are copied. A reply of fewer than 7 bytes makes the copy
        ' throw.
        intResponseIndex = 5

        intMode = 1
        Call Set_Broadcast_Mode(intCommPort, intMode)
        If Initialize_Player(intCommPort) Then
            byt_Response = Send_For_Response_Command(byt_Get_Disc_Number)
        End If
        If byt_Response IsNot Nothing Then
            While intResponseIndex < 7
                ReDim Preserve byt_Bytes(intArrayCounter)
                byt_Bytes(intArrayCounter) = byt_Response(intResponseIndex)
                intArrayCounter = intArrayCounter + 1
                intResponseIndex = intResponseIndex + 1
            End While
            ' The two bytes are decoded as ASCII and parsed by CInt, so the characters "0" and "7"
            ' give 7. Text that is not a number makes CInt throw.
            intDisc = CInt(ascii.GetString(byt_Bytes))
        Else
            ' A failed handshake, or no reply starting with 02, is returned as -1
            intDisc = -1
        End If
        ' Same close-then-reset order as in Get_Disc_Text_Command, because Set_Broadcast_Mode
        ' reopens the shared port.
        Call Close_Player()
        intMode = 0
        Call Set_Broadcast_Mode(intCommPort, intMode)
        Return intDisc
    End Function

#End Region

End Class
