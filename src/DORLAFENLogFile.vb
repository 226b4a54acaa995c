' Appends text to the file named by FileName and keeps one FileStream open across writes. Setting
' a different FileName closes the current stream and opens the new file in append mode. LogString
' reopens the stream when it is missing, such as after LogClose, after LogReset or after a failed
' open. The Flush variants write and then close, so each call reaches the file on its own.
' LogReset closes the stream and deletes the file. Every I/O failure is caught, and a message box
' is shown unless IgnoreWriteErrors is set.
Imports System.IO

Friend Class DORLAFENLogFile
    ''' <summary>
    ''' An empty name turns logging off, and LogString returns at once.
    ''' </summary>
    Private m_FileName As String = ""
    Private MyStream As System.IO.FileStream = Nothing

    ''' <summary>
    ''' Only hides the message boxes; exceptions are swallowed whether it is set or not.
    ''' </summary>
    Public IgnoreWriteErrors As Boolean = False

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get

        Set(ByVal value As String)
            ' Assigning the same name does nothing, so an open stream stays open.
            If m_FileName <> value Then
                If Not IsNothing(MyStream) Then
                    ' Close current log file if needed
                    Try
                        MyStream.Close()
                        MyStream.Dispose()
                        MyStream = Nothing
                    Catch ex As Exception
                        If Not IgnoreWriteErrors Then
                            MsgBox("Error closing log file : """ & m_FileName & """", _
                                   MsgBoxStyle.Critical, "APLogFile Class")
                        End If
                    End Try
                End If
                ' The new name is stored even when closing the old stream failed.
                m_FileName = value

                If m_FileName.Length > 0 Then
                    ' Try to open the new log file
                    Try
                        ' Append creates a missing file and positions at its end, so earlier log
                        ' content is kept.
                        MyStream = New FileStream(m_FileName, FileMode.Append, FileAccess.Write)
                    Catch ex As Exception
                        If Not IgnoreWriteErrors Then
                            MsgBox("Could not open log file : """ & m_FileName & """", _
                                   MsgBoxStyle.Critical, "APLogFile Class")
                        End If
                    End Try
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Logs "A" to current log file
    ''' </summary>
    ''' <param name="A"></param>
    ''' <remarks></remarks>
    Public Sub LogString(ByRef A As String)
        If m_FileName = "" Then Exit Sub

        ' Reopens lazily after LogClose, LogReset or a failed open, using the same append mode as
        ' the FileName setter.
        If IsNothing(MyStream) Then
            Try
                MyStream = New FileStream(m_FileName, FileMode.Append, FileAccess.Write)
            Catch ex As Exception
                If Not IgnoreWriteErrors Then
                    MsgBox("Could not open log file : """ & m_FileName & """", _
                           MsgBoxStyle.Critical, "APLogFile Class")
                End If
            End Try
        End If
        ' The bytes depend on the platform's default encoding, not a fixed one.
        Dim FileOpenByteBuffer As Byte() = System.Text.Encoding.Default.GetBytes(A)
        Try
            ' If the open above failed, MyStream is still Nothing, so this Write throws and ends
            ' up in the Catch below.
            MyStream.Write(FileOpenByteBuffer, 0, FileOpenByteBuffer.Length)
        Catch ex As Exception
            If Not IgnoreWriteErrors Then
                MsgBox("Error writing to log file : """ & m_FileName & """", _
                       MsgBoxStyle.Critical, "APLogFile Class")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Logs "A" and close file
    ''' </summary>
    ''' <param name="A"></param>
    ''' <remarks></remarks>
    Public Sub LogStringFlush(ByRef A As String)
        ' Closing after the write pushes the bytes to disk, and the next LogString reopens the
        ' file.
        LogString(A)
        LogClose()
    End Sub

    ''' <summary>
    ''' Logs "A" and then a RETURN to current log file
    ''' </summary>
    ''' <param name="A"></param>
    ''' <remarks></remarks>
    Public Sub LogStringLN(ByRef A As String)
        LogString(A & vbCrLf)
    End Sub

    ''' <summary>
    ''' Logs "A" and then a RETURN to current log file, and close the file
    ''' </summary>
    ''' <param name="A"></param>
    ''' <remarks></remarks>
    Public Sub LogStringLNFlush(ByRef A As String)
        LogString(A & vbCrLf)
        LogClose()
    End Sub

    ''' <summary>
    ''' Close the current log file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LogClose()
        If Not IsNothing(MyStream) Then
            ' Unlike in LogReset, a failure while closing here is not caught and reaches the
            ' caller.
            MyStream.Close()
            MyStream.Dispose()
            MyStream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Close and Delete the log file and reset
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LogReset()
        If Not IsNothing(MyStream) Then
            Try
                MyStream.Close()
                MyStream.Dispose()
                MyStream = Nothing
            Catch ex As Exception
                If Not IgnoreWriteErrors Then
                    MsgBox("Error closing log file : """ & m_FileName & """", _
                           MsgBoxStyle.Critical, "APLogFile Class")
                End If
            End Try
        End If
        ' The name is kept, so the next LogString recreates the file, empty, through append mode.
        If m_FileName <> "" Then
            If File.Exists(m_FileName) Then
                Try
                    ' The stream was closed above first, which releases its handle on the file
                    ' before the delete.
                    File.Delete(m_FileName)
                Catch ex As Exception
                    If Not IgnoreWriteErrors Then
                        MsgBox("Error Resetting to zero length log file : """ & m_FileName & """", _
                               MsgBoxStyle.Critical, "APLogFile Class")
                    End If
                End Try
            End If
        End If

    End Sub
End Class
