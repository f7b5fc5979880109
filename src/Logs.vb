Option Compare Text
Option Explicit On
Option Strict On

Imports System.Threading
Imports System.Windows.Forms.Application

Public Class Logs

    Private thrLogs As Thread
    Private blnCloseLogs As Boolean

    ''' <summary>
    ''' Sets flag requesting closure for exit
    ''' </summary>
    ''' 
    Public Sub Close()

        blnCloseLogs = True

    End Sub

    ''' <summary>
    ''' Initiates thread on polling cycle
    ''' </summary>
    ''' 
    Public Sub New()

        'Instantiate and start thread on timer cycle

        thrLogs = New Thread(AddressOf OnPoll)

        thrLogs.Name = "Logs"
        thrLogs.Start()

    End Sub

    ''' <summary>
    ''' Polls the log queue and writes each entry until signalled to close
    ''' </summary>
    ''' 
    Private Sub OnPoll()

        Do

            Do Until Globals.queLogs.Count > 0

                If blnCloseLogs Then Exit Sub

                Thread.Sleep(100)

            Loop

            'Dequeue event information
            Dim strMessage As String = Globals.queLogs.Dequeue.ToString
            Dim strType As String
            Dim strFilename As String

            Select Case strMessage.Chars(0)
                Case "A"c
                    strType = " "
                Case "B"c
                    strType = " Exceptions "
                Case "C"c
                    strType = " Event Trace "
                Case "D"c
                    strType = " Command Trace "
                Case "E"c
                    strType = " Unhandled Exceptions "
                Case Else
                    Exit Sub
            End Select

            strFilename = strLogDirectory & ProductName & strType & Format(DateTime.UtcNow, "yyyyMMdd") & ".log"

            strMessage = strMessage.Substring(1).Trim

            If strMessage = "BLANK" Then
                strMessage = "      " & vbCrLf
            Else
                strMessage = TimestampEx() & " " & strMessage & vbCrLf
            End If

            Try
                My.Computer.FileSystem.WriteAllText(strFilename, strMessage, True)
            Catch
            End Try

            Thread.Sleep(100)

        Loop

    End Sub

End Class
