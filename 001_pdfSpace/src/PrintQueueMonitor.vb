Imports System.Windows.Threading

Namespace Global.MelriraNet.Monitors

    ''' <summary>
    ''' 印刷ジョブの状態. The bit values are those of the print queue's own job status, so a
    ''' queue status converts to it directly.
    ''' </summary>
    <Flags()> _
    Public Enum PrintJobStatus
        None = 0
        Paused = &H1
        [Error] = &H2
        Deleting = &H4
        Spooling = &H8
        Printing = &H10
        Offline = &H20
        PaperOut = &H40
        Printed = &H80
        Deleted = &H100
        Blocked = &H200
        UserIntervention = &H400
        Restarted = &H800
        Completed = &H1000
        Retained = &H2000
    End Enum

    ''' <summary>
    ''' 状態が変わった印刷ジョブ
    ''' </summary>
    Public Class PrintJobChangeEventArgs
        Inherits EventArgs

        Private ReadOnly _jobid As Integer
        Private ReadOnly _jobname As String
        Private ReadOnly _jobstatus As PrintJobStatus

        Public Sub New(ByVal intJobID As Integer, ByVal strJobName As String, ByVal enmJobStatus As PrintJobStatus)
            _jobid = intJobID
            _jobname = strJobName
            _jobstatus = enmJobStatus
        End Sub

        ReadOnly Property JobID() As Integer
            Get
                Return _jobid
            End Get
        End Property

        ReadOnly Property JobName() As String
            Get
                Return _jobname
            End Get
        End Property

        ReadOnly Property JobStatus() As PrintJobStatus
            Get
                Return _jobstatus
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the jobs of one printer's queue by polling it on a DispatcherTimer, so the event is
    ''' raised on the thread that created the monitor.
    ''' </summary>
    Public Class PrintQueueMonitor

        ''' <summary>
        ''' Raised once for each job whose status changed since the last poll, including a new job
        ''' and a job that left the queue.
        ''' </summary>
        Public Event OnJobStatusChange(ByVal Sender As Object, ByVal e As PrintJobChangeEventArgs)

        ' ポーリング間隔(ミリ秒)
        Private Const intPollMiliTime As Integer = 500

        Private objQueue As System.Printing.PrintQueue
        Private WithEvents tmrPoll As DispatcherTimer
        ' Jobs seen at the last poll, by job id.
        Private dicJobs As New Dictionary(Of Integer, PrintJobChangeEventArgs)

        ''' <param name="strServer">"" for the local print server, else \\server</param>
        ''' <param name="strPrinter">the printer name as installed (\\server\queue for a network printer)</param>
        Public Sub New(ByVal strServer As String, ByVal strPrinter As String)
            Dim objServer As System.Printing.PrintServer
            If strServer = "" Then
                objServer = New System.Printing.LocalPrintServer()
                objQueue = objServer.GetPrintQueue(strPrinter)
            Else
                ' A server's queues are named without the \\server\ prefix.
                objServer = New System.Printing.PrintServer(strServer)
                objQueue = objServer.GetPrintQueue(strPrinter.Substring(strServer.Length + 1))
            End If

            tmrPoll = New DispatcherTimer(DispatcherPriority.Normal)
            tmrPoll.Interval = TimeSpan.FromMilliseconds(intPollMiliTime)
            tmrPoll.Start()
        End Sub

        ''' <summary>
        ''' 監視終了. No event is raised after it.
        ''' </summary>
        Public Sub [Stop]()
            tmrPoll.Stop()
            objQueue.Dispose()
        End Sub

        Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrPoll.Tick
            Dim dicNow As New Dictionary(Of Integer, PrintJobChangeEventArgs)
            Dim objLast As PrintJobChangeEventArgs = Nothing

            objQueue.Refresh()
            For Each objJob As System.Printing.PrintSystemJobInfo In objQueue.GetPrintJobInfoCollection()
                dicNow(objJob.JobIdentifier) = New PrintJobChangeEventArgs(objJob.JobIdentifier, objJob.Name, CType(objJob.JobStatus, PrintJobStatus))
            Next

            ' 新しいジョブと状態が変わったジョブ
            For Each objNow As PrintJobChangeEventArgs In dicNow.Values
                If dicJobs.TryGetValue(objNow.JobID, objLast) = False OrElse objLast.JobStatus <> objNow.JobStatus Then
                    RaiseEvent OnJobStatusChange(Me, objNow)
                End If
            Next

            ' A job that left the queue is done with spooling, so it is reported without that bit.
            For Each objGone As PrintJobChangeEventArgs In dicJobs.Values
                If dicNow.ContainsKey(objGone.JobID) = False Then
                    RaiseEvent OnJobStatusChange(Me, New PrintJobChangeEventArgs(objGone.JobID, objGone.JobName, objGone.JobStatus And Not PrintJobStatus.Spooling))
                End If
            Next

            dicJobs = dicNow
        End Sub

    End Class

End Namespace
