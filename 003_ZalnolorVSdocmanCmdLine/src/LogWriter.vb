Imports System.IO
Imports System.Timers

''' <summary>
''' Polls the temp file the add-in writes to and echoes new text to the console.
''' </summary>
Public Class LogWriter
    Private logTimer As Timer
    Private fs As FileStream
    Private sr As StreamReader
    Private m_tmpLogFile As String
    Private processingTick As Boolean = False

    Public ReadOnly Property tmpLogFile() As String
        Get
            Return m_tmpLogFile
        End Get
    End Property


    Public Sub New()
        m_tmpLogFile = Path.GetTempFileName

        ' FileShare.ReadWrite lets the add-in write while this reader stays open. The reader keeps
        ' its position, so each read returns only the new text.
        fs = New FileStream(tmpLogFile, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
    End Sub


    Friend Sub startLogging()
        logTimer = New Timer
        ' Polls once a second; Elapsed fires on a thread-pool thread.
        logTimer.Interval = 1000
        AddHandler logTimer.Elapsed, AddressOf Me.timerTick
        logTimer.Start()
    End Sub


    Friend Sub stopLogging()
        Try
            ' The timer is not started when the add-in was not found.
            If logTimer IsNot Nothing Then logTimer.Stop()
            ' A last read picks up text written after the final tick. Stop does not wait for a
            ' tick that is still reading, so the lock keeps the close from meeting it.
            SyncLock sr
                checkLogFile()
                sr.Close()
                fs.Close()
            End SyncLock
            File.Delete(tmpLogFile)
        Catch ex As Exception
        End Try
    End Sub


    Private Sub timerTick(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Try
            ' Skips a tick while the previous read is still running.
            If Me.processingTick Then
                Exit Sub
            End If

            Me.processingTick = True
            SyncLock sr
                checkLogFile()
            End SyncLock
        Catch ex As Exception
        End Try

        Me.processingTick = False
    End Sub


    Private Sub checkLogFile()
        Dim logText As String

        Try
            logText = sr.ReadToEnd

            Console.Write(logText)
        Catch ex As Exception
        End Try
    End Sub

End Class
