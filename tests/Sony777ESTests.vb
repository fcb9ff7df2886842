Imports Xunit

''' <summary>
''' Starts the stand-in player once, on COM9 in the tests' working folder.
''' </summary>
Public Class PlayerFixture
    Implements IDisposable

    ''' <summary>
    ''' One Player serves every test of the class, so its public state (Power, Disc, Frames and the
    ''' two flags) carries over from test to test; tests that depend on a value set it first or
    ''' compare against a count read before the call.
    ''' </summary>
    Public ReadOnly Player As New Sony777ESPlayer.Player()

    Public Sub New()
        ' Start needs socat and DiscTexts.tsv beside the assembly, and it waits until both links
        ' exist in the working folder, so that Sony777ES can open "COM9" there.
        Player.Start(9)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the player's end makes the pending ReadByte in Serve throw while the port is
        ' closed, which ends its thread; SIGTERM then lets socat remove its links.
        Player.Stop()
    End Sub
End Class

''' <summary>
''' One test per command of Sony777ES, then the rules they rest on. Each command crosses the serial
''' line to the stand-in, and the tests run one at a time.
''' </summary>
Public Class Sony777ESTests
    Implements IClassFixture(Of PlayerFixture)

    ''' <summary>
    ''' Must match the 9 given to Start in PlayerFixture, since the port is opened under the name
    ''' "COM" and this number.
    ''' </summary>
    Const intPort As Integer = 9
    Dim m_Player As Sony777ESPlayer.Player
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own Sony777ES
    ''' while sharing the one Player.
    ''' </summary>
    Dim m_Sony As New Sony777ES()

    Public Sub New(ByVal objFixture As PlayerFixture)
        m_Player = objFixture.Player
    End Sub

#Region "Commands"

    <Fact>
    Public Sub Test_Initialize_Command_Sends_Start_Frame()
        ' Frames counts only frames that reached Take_Frame, so a rise of exactly one shows a
        ' single valid frame was taken.
        Dim intFrames As Integer = m_Player.Frames

        Assert.True(m_Sony.Test_Initialize_Command(intPort))
        Assert.Equal(intFrames + 1, m_Player.Frames)
        Assert.Equal(1, m_Player.Power)
        'The next command on the same object runs on the port left open, and closes it
        Assert.True(m_Sony.Stop_Command(intPort))
    End Sub

    <Fact>
    Public Sub Power_Command_Sets_Power()
        Assert.True(m_Sony.Power_Command(intPort, 0))
        Assert.Equal(0, m_Player.Power)
    End Sub

    <Fact>
    Public Sub LoadDisc_Command_Selects_Disc_Track_And_Chapter()
        Assert.True(m_Sony.LoadDisc_Command(intPort, 237, 12, 4))
        ' The player reads each number as four BCD digits, high byte first; for example, bytes 02
        ' 37 give 0*1000 + 2*100 + 3*10 + 7 = 237.
        Assert.Equal({1, 237, 12, 4}, {m_Player.Power, m_Player.Disc, m_Player.Track, m_Player.Chapter})

        'A disc outside 0-400 is refused before any frame is sent
        Dim intFrames As Integer = m_Player.Frames
        Assert.False(m_Sony.LoadDisc_Command(intPort, 401, 1, 1))
        Assert.Equal(intFrames, m_Player.Frames)
    End Sub

    <Theory>
    <InlineData("Play_Command", &H12)>
    <InlineData("Stop_Command", &H14)>
    <InlineData("Pause_Command", &H13)>
    <InlineData("Up_Cursor_Command", &H15)>
    <InlineData("Down_Cursor_Command", &H19)>
    <InlineData("Left_Cursor_Command", &H16)>
    <InlineData("Right_Cursor_Command", &H18)>
    <InlineData("Enter_Command", &H17)>
    <InlineData("Top_Menu_Command", &H1A)>
    <InlineData("Menu_Command", &H1B)>
    <InlineData("Return_Command", &H1C)>
    <InlineData("Audio_Command", &HD)>
    <InlineData("Subtitle_Command", &HE)>
    <InlineData("Angle_Command", &HF)>
    <InlineData("Time_Text_Command", &H1D)>
    <InlineData("Previous_Command", &H10)>
    <InlineData("Next_Command", &H11)>
    <InlineData("Fwd_Scan_Command", &H21)>
    <InlineData("Rev_Scan_Command", &H20)>
    <InlineData("Clear_Command", &H22)>
    <InlineData("Key_0_Command", &H0)>
    <InlineData("Key_1_Command", &H1)>
    <InlineData("Key_2_Command", &H2)>
    <InlineData("Key_3_Command", &H3)>
    <InlineData("Key_4_Command", &H4)>
    <InlineData("Key_5_Command", &H5)>
    <InlineData("Key_6_Command", &H6)>
    <InlineData("Key_7_Command", &H7)>
    <InlineData("Key_8_Command", &H8)>
    <InlineData("Key_9_Command", &H9)>
    <InlineData("Disc_Plus_Command", &HA)>
    <InlineData("Disc_Minus_Command", &HB)>
    <InlineData("Folder_Command", &HC)>
    <InlineData("One_All_Discs_Command", &H1E)>
    <InlineData("Test_Command", &H3F)>
    Public Sub Key_Command_Sends_Its_Code(ByVal strCommand As String, ByVal intCode As Integer)
        ' Resetting LastKey stops a code left by an earlier test from passing; only frames with N
        ' = 2 that are not one of the request codes set it.
        m_Player.LastKey = -1

        ' CallByName calls the command by its name with the port as the only argument, and CBool
        ' turns its Object result back into a Boolean.
        Assert.True(CBool(CallByName(m_Sony, strCommand, CallType.Method, intPort)))
        Assert.Equal(intCode, m_Player.LastKey)
    End Sub

    <Theory>
    <InlineData(1, "Blue Harbour")>
    <InlineData(2, "The Harbour Nights Orchestra")>
    <InlineData(3, "Chapter One: Arrival")>
    <InlineData(7, "Blue Harbour")>
    Public Sub Get_Disc_Text_Command_Reads_Text_Of_Type(ByVal intType As Integer, ByVal strText As String)
        'A type other than 1-3 asks for the same text as type 1
        m_Player.Disc = 12

        ' The player pads or cuts the text to 48 ASCII characters, so the expected text is padded
        ' to 48 as well.
        Assert.Equal(strText.PadRight(48), m_Sony.Get_Disc_Text_Command(intPort, intType))
        ' The player sends text only while Broadcast is on, so a good read followed by Broadcast
        ' being false shows broadcast was switched on and then off again.
        Assert.False(m_Player.Broadcast)
    End Sub

    <Fact>
    Public Sub Get_Disc_Number_Command_Reads_Current_Disc()
        m_Player.Disc = 58

        ' The player sends Disc Mod 100 as two ASCII digits, so 58 comes back whole; a disc above
        ' 99 would lose its hundreds.
        Assert.Equal(58, m_Sony.Get_Disc_Number_Command(intPort))
        Assert.False(m_Player.Broadcast)
    End Sub

#End Region

#Region "Failure Path"

    <Fact>
    Public Sub Commands_Fail_When_Player_Does_Not_Answer_FD()
        ' With Failing set, Serve answers 00 to every frame, valid or not, so no command ever gets
        ' its FD.
        m_Player.Failing = True
        Try
            Assert.False(m_Sony.Play_Command(intPort))
            Assert.Equal("Player failed to initialize!", m_Sony.Get_Disc_Text_Command(intPort, 1))
            Assert.Equal(-1, m_Sony.Get_Disc_Number_Command(intPort))
        Finally
            ' Clearing the flag in Finally keeps the shared player from failing later tests when
            ' an assertion throws.
            m_Player.Failing = False
        End Try
    End Sub

    <Fact>
    Public Sub Requests_Fail_When_Player_Sends_No_Data_Frame()
        ' With Mute set, each frame is still answered FD, but no data frame ever follows.
        m_Player.Mute = True
        Try
            Assert.Equal("Player failed to initialize!", m_Sony.Get_Disc_Text_Command(intPort, 1))
            Assert.Equal(-1, m_Sony.Get_Disc_Number_Command(intPort))
            ' Shows broadcast is switched off again even when the read fails.
            Assert.False(m_Player.Broadcast)
        Finally
            m_Player.Mute = False
        End Try
    End Sub

#End Region

End Class
