' Wraps one System.IO.Ports.SerialPort so that callers set its line settings through pass-through
' properties, open it, write text and get each received line back through the ReceiveData event.
' The constructor ties the port's DataReceived event to ReadData, which reads one line ending in
' NewLine and raises it again. OpenPort and ClosePort keep mb_PortOpen in step with the port, and
' ReadData skips incoming data while that flag is False. Errors from opening, closing and writing
' get the failing method's name in Source and are thrown on to the caller.
Option Strict On
Option Explicit On

Imports System.IO.Ports
Public Class SerialIO
    Private ms_module As String = "SerialIO."
    Private mo_Port As New SerialPort
    Private mb_Auto As Boolean = False
    ''' <summary>
    ''' Only OpenPort and ClosePort set this. ReadData checks it, so data that arrives before a
    ''' successful open or after a close is not read.
    ''' </summary>
    Private mb_PortOpen As Boolean = False
    Private ms_RepeatCommand As String = Chr(6) & ControlChars.Cr

    ''' <summary>
    ''' This is raised from ReadData on the thread SerialPort uses for DataReceived, not the
    ''' caller's thread, so UI handlers must marshal back to their own thread.
    ''' </summary>
    Public Event ReceiveData(ByVal ReadData As String)

    Public Sub New()
        'Define an event handler.
        AddHandler mo_Port.DataReceived, AddressOf ReadData
    End Sub

    Public Property PortName() As String
        Get
            Return mo_Port.PortName
        End Get
        Set(ByVal vs_Port As String)
            mo_Port.PortName = vs_Port
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return mo_Port.BaudRate
        End Get
        Set(ByVal Baud As Integer)
            mo_Port.BaudRate = Baud
        End Set
    End Property

    Public Property Parity() As Parity
        Get
            Return mo_Port.Parity
        End Get
        Set(ByVal vs_Parity As Parity)
            mo_Port.Parity = vs_Parity
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return mo_Port.DataBits
        End Get
        Set(ByVal Data As Integer)
            mo_Port.DataBits = Data
        End Set
    End Property

    Public Property StopBits() As StopBits
        Get
            Return mo_Port.StopBits
        End Get
        Set(ByVal Stop_Bit As StopBits)
            mo_Port.StopBits = Stop_Bit
        End Set
    End Property

    Public Property HandShake() As Handshake
        Get
            Return mo_Port.Handshake
        End Get
        Set(ByVal Hand_Shake As Handshake)
            mo_Port.Handshake = Hand_Shake
        End Set
    End Property

    Public Property ReadTimeOut() As Integer
        Get
            Return mo_Port.ReadTimeout
        End Get
        Set(ByVal Read_Time_Out As Integer)
            mo_Port.ReadTimeout = Read_Time_Out
        End Set
    End Property

    Public Property WriteTimeOut() As Integer
        Get
            Return mo_Port.WriteTimeout
        End Get
        Set(ByVal Write_TimeOut As Integer)
            mo_Port.WriteTimeout = Write_TimeOut
        End Set
    End Property

    ''' <summary>
    ''' ReadData's ReadLine waits for this string, so it must match the device's line terminator or
    ''' each read runs until ReadTimeOut.
    ''' </summary>
    Public Property NewLine() As String
        Get
            Return mo_Port.NewLine
        End Get
        Set(ByVal Data As String)
            mo_Port.NewLine = Data
        End Set
    End Property

    ''' <summary>
    ''' This is held by the class, not by the port, and starts as Chr(6) followed by a carriage
    ''' return.
    ''' </summary>
    Public Property RepeatCommand() As String
        Get
            Return ms_RepeatCommand
        End Get
        Set(ByVal Data As String)
            ms_RepeatCommand = Data
        End Set
    End Property

    Public Sub OpenPort()
        Try
            mo_Port.Open()
            ' This is set only after Open returns, so a failed open leaves the flag False and
            ' ReadData keeps ignoring events.
            mb_PortOpen = True
        Catch ex As Exception
            mb_PortOpen = False
            ex.Source = "OpenPort"
            Throw ex
        Finally
        End Try
    End Sub

    Public Sub ClosePort()
        Try
            mo_Port.Close()
            mb_PortOpen = False
        Catch ex As Exception
            ex.Source = "ClosePort"
            Throw ex
        Finally
        End Try
    End Sub

    Public Sub WriteData(ByVal vs_Data As String)
        'For details on SerialPort.write() method in the documentation of MSDNLibrary 
        'SerialPort class property and method list part
        Try
            ' Write sends the text as it is and does not append NewLine, so callers add any
            ' terminator the device expects.
            mo_Port.Write(vs_Data)
        Catch ex As Exception
            ex.Source = "WriteData"
            Throw ex
        Finally
        End Try
    End Sub

    Private Sub ReadData(ByVal Sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Dim ls_ReadData As String
        Try
            If mb_PortOpen = False Then Exit Sub
            ' This blocks until NewLine arrives or ReadTimeOut elapses, and it takes one line per
            ' event.
            ls_ReadData = mo_Port.ReadLine
            RaiseEvent ReceiveData(ls_ReadData)

        Catch ex As TimeoutException
            ex.Source = "ReadData"
            ' Not rethrown: nothing can catch it on this worker thread, so it would end the process.
            ' The part of the line read so far stays buffered, and the next DataReceived reads it.
        Finally
        End Try
    End Sub

End Class
