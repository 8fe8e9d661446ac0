' Writes timed, levelled lines to one file per day and can also copy them to a database table.
' Every public write goes through WriteLog, which holds SyncRoot while it appends to the file
' named by the line's date and, while saving is on, queues the line. StartSaveLogToDatabase turns
' saving on and starts one background writer. That writer drains the queue under the same lock
' every 500 ms and inserts each batch through DbExecutor. StopSaveLogToDatabase turns saving off
' and waits for the writer to finish.
Namespace DebugLog
    ''' <summary>
    ''' The application log: one file a day in the log folder, each line timed with its level. Once
    ''' StartSaveLogToDatabase is called, each new line also goes to the log table of the remote public
    ''' database, written by a background thread.
    ''' </summary>
    Public Class ApplicationLog
        Private Const LogTableName As String = "AppLog"
        Private Shared ReadOnly SyncRoot As New Object
        Private Shared ReadOnly DbQueue As New Queue(Of Object())
        Private Shared _dirPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
        Private Shared _productName As String = AppDomain.CurrentDomain.FriendlyName
        Private Shared _savingToDb As Boolean
        Private Shared _dbWriter As Thread

        Public Shared Property VendorName As String

        Public Shared Sub InitApplicationLogInfo(dirPath As String, productName As String)
            _dirPath = dirPath
            _productName = productName
        End Sub

        Public Shared Sub WriteInfoLog(msg As String)
            WriteLog("Info", msg, True)
        End Sub

        Public Shared Sub WriteTraceLog(msg As String)
            WriteLog("Trace", msg, True)
        End Sub

        Public Shared Sub WriteWarningLog(msg As String)
            WriteLog("Warning", msg, True)
        End Sub

        Public Shared Sub WriteErrorLog(msg As String)
            WriteLog("Error", msg, True)
        End Sub

        Private Shared Sub WriteLog(logType As String, msg As String, toDatabase As Boolean)
            ' One reading of the clock names both the file and the stamp, so a line timed
            ' 23:59:59.999 stays in that day's file even if it is written after midnight.
            Dim time As DateTime = DateTime.Now
            SyncLock SyncRoot
                Directory.CreateDirectory(_dirPath)
                File.AppendAllText(Path.Combine(_dirPath, $"{time:yyyy-MM-dd}.log"), $"{time:yyyy-MM-dd HH:mm:ss.fff} [{logType}] {msg}{Environment.NewLine}")
                If toDatabase AndAlso _savingToDb Then DbQueue.Enqueue({time, logType, msg})
            End SyncLock
        End Sub

        Public Shared Sub StartSaveLogToDatabase()
            SyncLock SyncRoot
                If _savingToDb Then Return
                _savingToDb = True
                _dbWriter = New Thread(AddressOf SaveLogToDatabase) With {.IsBackground = True}
                _dbWriter.Start()
            End SyncLock
        End Sub

        ''' <summary>Stops queueing new lines, then waits until the writer has saved what is left.</summary>
        Public Shared Sub StopSaveLogToDatabase()
            SyncLock SyncRoot
                _savingToDb = False
            End SyncLock
            ' Joined outside the lock because the writer must take SyncRoot to drain the queue,
            ' and holding it here would block that last drain.
            _dbWriter?.Join()
        End Sub

        Private Shared Sub SaveLogToDatabase()
            Dim running As Boolean = True
            While running
                ' The flag is read before draining, so once a stop is seen the loop drains the
                ' lines queued before it one final time and then ends without sleeping.
                running = _savingToDb
                Dim rows As New List(Of Object())
                SyncLock SyncRoot
                    While DbQueue.Count > 0
                        rows.Add(DbQueue.Dequeue())
                    End While
                End SyncLock
                If rows.Count > 0 Then InsertLogRows(rows)
                If running Then Thread.Sleep(500)
            End While
        End Sub

        Private Shared Sub InsertLogRows(rows As List(Of Object()))
            Dim sql As String = $"insert into `{UtsDb.RemotePublicDb}`.`{LogTableName}` (`VendorName`, `ProductName`, `LogTime`, `LogType`, `LogText`) values (@p0, @p1, @p2, @p3, @p4)"
            Try
                Using db As New Database.DbExecutor(UtsDb.RemoteDbType, UtsDb.RemoteConnString)
                    db.Open()
                    For Each row As Object() In rows
                        db.ExecuteNonQuery(sql, VendorName, _productName, row(0), row(1), row(2))
                    Next
                End Using
            Catch ex As Exception
                ' Written with toDatabase False, so a failing insert never queues its own error
                ' line; rows of the failed batch are not retried.
                WriteLog("Error", $"Save Log To Database Error:{ex.Message}", False)
            End Try
        End Sub
    End Class
End Namespace
