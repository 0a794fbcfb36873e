' Writes timestamped lines to a log file made for each run, keeping only lines at or above a
' minimum level. The constructor adds a trailing backslash to the directory, creates the directory
' if it is missing, and opens a new file named from the prefix and the start time. If any of that
' fails, the writer stays unset and WriteLine does nothing without error. Dispose flushes and
' closes the writer.
Option Strict On
Option Explicit On

Imports System.IO
Public Class Logger
    Implements IDisposable

    Private fWriter As StreamWriter
    Private logLevel As LogLevelEnum
    Public ReadOnly Property GetLogLevel() As LogLevelEnum
        Get
            Return logLevel
        End Get
    End Property
    Private loggingDirectory As String
    Public ReadOnly Property GetLoggingDirectory() As String
        Get
            Return loggingDirectory
        End Get
    End Property
    Public Enum LogLevelEnum
        LL_VERBOSE = 0
        LL_DEBUG
        LL_WARNING
        LL_ERROR
    End Enum
    Public Sub WriteLine(ByVal line As String, ByVal level As LogLevelEnum)
        ' Levels compare by enum order, so the default threshold LL_ERROR passes only LL_ERROR
        ' lines, while LL_VERBOSE passes every line.
        If Not IsNothing(fWriter) AndAlso level >= logLevel Then
            line = line.Insert(0, DateTime.Now.ToString("ddd MMM dd,yyyy  hh:mm:ss:fff tt") & " :  ")
            fWriter.WriteLine(line)
            ' Flushing after each line keeps the file complete even if Dispose is never called.
            fWriter.Flush()
        End If
    End Sub
    ''' <summary>
    ''' An empty or Nothing logDir skips all setup, leaving no writer and no directory.
    ''' </summary>
    Public Sub New(ByVal logDir As String, Optional ByVal logPrefix As String = "", Optional ByVal loglevel As LogLevelEnum = LogLevelEnum.LL_ERROR)
        If Not IsNothing(logDir) AndAlso logDir <> vbNullString Then
            Me.logLevel = loglevel

            If Not logDir.EndsWith("\") Then
                logDir &= "\"
            End If
            Me.loggingDirectory = logDir

            If Not Directory.Exists(logDir) Then
                Try
                    Directory.CreateDirectory(logDir)
                Catch ex As Exception
                    'don't let this hang up the rest of things 
                End Try
            End If

            ' Checked again because the creation attempt above may have failed.
            If Directory.Exists(logDir) Then
                Try
                    ' The stamp has one-second resolution, so two loggers with the same prefix
                    ' started in the same second target one file, and CreateText truncates it.
                    fWriter = File.CreateText(logDir & logPrefix & DateTime.Now.ToString("MM_dd_yyyy_HH_mm_ss") & ".djp")
                Catch ex As Exception
                    'don't let this hang up the rest of things 
                End Try
            End If
        End If
    End Sub
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(Me.fWriter) Then
                    Me.fWriter.Flush()
                    Me.fWriter.Close()
                    Me.fWriter = Nothing
                End If
            End If

        End If
        ' The object is marked disposed even when disposing is False, so later calls skip the
        ' cleanup.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
