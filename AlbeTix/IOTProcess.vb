Imports System.Runtime.InteropServices

''' <summary>
''' IOTProcessV2 repeats these four members and adds StatusMessage under its own Guid, because
''' adding a member here would change a published COM interface.
''' </summary>
<Guid("B0633327-9D4F-42A7-A825-58AAC91F50FA")> Public Interface IOTProcess
   Function ProcessIsPending() As Boolean
   Sub Cancel()
   ReadOnly Property ProcessResult() As Object
   ''' <summary>
   ''' A Short percentage. IOTProcessV2 documents its range as 0 to 100.
   ''' </summary>
   ReadOnly Property PercentDone() As Short
End Interface
''' <summary>
''' V2 does not inherit IOTProcess, so an object that implements only V2 cannot be passed where
''' IOTProcess is expected.
''' </summary>
<Guid("6276195F-55E3-47BC-8195-92BD7C25DF31")> Public Interface IOTProcessV2
   'This interface is used to notify when long tasks have either completed or have been canceled.
   '- To determine if task has completed or not, call the ProcessIsPending. If false, the process either completed successfully or did not complete successfully.
   'To get the results of the processes, call ProcessResult. Your process should return a collection of items, either in unicode or a xml file sitting in a temp file.
   'If an error was encountered, raise the error. Your process will always return an error code if it did not complete successfully.
   '- To query the progress of the task, call the PercentDone property. This is an integer value indicating how much of the process has completed (0 to 100 percent)
   'Skip this if you do not have a long task.
   '- To cancel the process, call the Cancel function. Your Cancel implementation should stop any processing and set the PercentDone to 100%
   Function ProcessIsPending() As Boolean
   Sub Cancel()
   ReadOnly Property ProcessResult() As Object
   ReadOnly Property PercentDone() As Short
   ReadOnly Property StatusMessage() As String
End Interface
