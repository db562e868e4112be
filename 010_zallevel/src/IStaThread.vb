' Contract for handing actions to a thread through Send, or through Post, which returns an
' awaitable task.
Imports System.Threading.Tasks
Public Interface IStaThread
  Sub Send(action As Action)
  Sub Clear()

  Function Post(action As Action) As Task

End Interface
