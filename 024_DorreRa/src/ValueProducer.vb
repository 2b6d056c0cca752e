''' <summary>
''' A function that produces a value of T. The timer window invokes one (returning a constant) through the dispatcher
''' at background priority, so that the dispatcher works through its queue before the daybook grid is reloaded.
''' </summary>
Public Delegate Function ValueProducer(Of T)() As T
