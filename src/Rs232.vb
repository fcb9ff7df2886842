Imports System.IO.Ports

''' <summary>
''' The serial port that Sony777ES drives the player through, built on SerialPort. One SerialPort
''' serves every Open and Close of this object, so a port left open is the one the next command
''' uses: opening it again leaves it as it is.
''' </summary>
Public Class Rs232

#Region "Declare Global Variables"
    Dim m_SerialPort As New SerialPort          'The one port object of this Rs232
#End Region

#Region "Enumerations"
    Public Enum DataParity
        Parity_None = Parity.None
    End Enum

    Public Enum DataStopBit
        StopBit_1 = StopBits.One
    End Enum
#End Region

#Region "Open / Close"

    ''' <summary>
    ''' Opens port N under the name "COM" and N. On Linux that name is a path relative to the
    ''' working folder. Does nothing when it is open already, and throws when it can't be opened.
    ''' </summary>
    Public Sub Open(ByVal intPort As Integer, ByVal intBaudRate As Integer, ByVal intDataBits As Integer, ByVal enmParity As DataParity, ByVal enmStopBit As DataStopBit, ByVal intBufferSize As Integer)
        If m_SerialPort.IsOpen Then Exit Sub
        m_SerialPort.PortName = "COM" & intPort
        m_SerialPort.BaudRate = intBaudRate
        m_SerialPort.DataBits = intDataBits
        m_SerialPort.Parity = enmParity
        m_SerialPort.StopBits = enmStopBit
        m_SerialPort.ReadBufferSize = intBufferSize
        m_SerialPort.WriteBufferSize = intBufferSize
        m_SerialPort.Open()
    End Sub

    Public Sub Close()
        m_SerialPort.Close()
    End Sub

#End Region

#Region "Write / Read"

    ''' <summary>
    ''' Sends the whole array.
    ''' </summary>
    Public Sub Write(ByVal bytData As Byte())
        m_SerialPort.Write(bytData, 0, bytData.Length)
    End Sub

    ''' <summary>
    ''' Reads intCount bytes, or with 0 every byte until the line goes quiet. Waits about a
    ''' second for the first byte and returns an empty array when none comes.
    ''' </summary>
    Public Function ReadBytes(ByVal intCount As Integer) As Byte()
        Dim lstBytes As New List(Of Byte)

        m_SerialPort.ReadTimeout = 1000
        Do
            Try
                lstBytes.Add(m_SerialPort.ReadByte())
            Catch ex As TimeoutException
                Exit Do
            End Try
            'The line counts as quiet after 100 ms without a byte
            m_SerialPort.ReadTimeout = 100
        Loop Until lstBytes.Count = intCount

        Return lstBytes.ToArray()
    End Function

#End Region

End Class
