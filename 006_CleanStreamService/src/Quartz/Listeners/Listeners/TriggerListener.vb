' Logs every trigger event that Quartz reports (firing, the veto check, misfire and completion)
' through a log4net logger passed in at construction, and never changes scheduling. Each callback
' builds a message from the listener name, the local time and the trigger key, sends it through
' the shared Write helper at Info level, and returns a task that is already complete.
Imports Quartz

Namespace Quartz.Listeners.Listeners
    Friend Class TriggerListener
        Implements ITriggerListener

        Public logger As log4net.ILog

        ''' <summary>
        ''' Relies on logger being set, so the listener must not be built with Nothing.
        ''' </summary>
        Private Sub Write(ByVal text As String, ByVal ParamArray args() As Object)
            logger.InfoFormat(text, args)
        End Sub

        Public Sub New(logger As log4net.ILog)
            Me.logger = logger
        End Sub

        Public ReadOnly Property Name As String Implements ITriggerListener.Name
            Get
                ' This fixed name opens every logged message.
                Return "GlobalTriggerListener"
            End Get
        End Property

        Public Function TriggerFired(trigger As ITrigger, context As IJobExecutionContext, Optional cancellationToken As System.Threading.CancellationToken = Nothing) As System.Threading.Tasks.Task Implements ITriggerListener.TriggerFired
            Write("{0} -- {1} -- Trigger ({2}) was fired", Name, DateTime.Now, trigger.Key)
            Return System.Threading.Tasks.Task.CompletedTask
        End Function

        Public Function VetoJobExecution(trigger As ITrigger, context As IJobExecutionContext, Optional cancellationToken As System.Threading.CancellationToken = Nothing) As System.Threading.Tasks.Task(Of Boolean) Implements ITriggerListener.VetoJobExecution
            Write("{0} -- {1} -- Trigger ({2}) is not going to veto the job ({3})", Name, DateTime.Now, trigger.Key, context.JobDetail.Key)
            ' Answering False means this listener never stops a job from running.
            Return System.Threading.Tasks.Task.FromResult(False)
        End Function

        Public Function TriggerMisfired(trigger As ITrigger, Optional cancellationToken As System.Threading.CancellationToken = Nothing) As System.Threading.Tasks.Task Implements ITriggerListener.TriggerMisfired
            Write("{0} -- {1} -- Trigger ({2}) was misfired", Name, DateTime.Now, trigger.Key)
            Return System.Threading.Tasks.Task.CompletedTask
        End Function

        ''' <summary>
        ''' The scheduler instruction is received but not included in the log line.
        ''' </summary>
        Public Function TriggerComplete(trigger As ITrigger, context As IJobExecutionContext, triggerInstructionCode As SchedulerInstruction, Optional cancellationToken As System.Threading.CancellationToken = Nothing) As System.Threading.Tasks.Task Implements ITriggerListener.TriggerComplete
            Write("{0} -- {1} -- Trigger ({2}) completed", Name, DateTime.Now, trigger.Key)
            Return System.Threading.Tasks.Task.CompletedTask
        End Function

    End Class
End Namespace
