''' <summary>
''' What a worker thread calls on a progress window (FormProgress) while it works: range, text,
''' position, whether the user cancelled, and the end of the work.
''' </summary>
Public Interface IProgressCallback
    Sub Begin(ByVal minimum As Integer, ByVal maximum As Integer)
    Sub Begin()
    Sub SetRange(ByVal minimum As Integer, ByVal maximum As Integer)
    Sub SetText(ByVal text As String)
    Sub Increment(ByVal val As Integer)
    Sub StepTo(ByVal val As Integer)
    ReadOnly Property IsAborting() As Boolean
    Sub EndOfWork()
    Property Parameter() As Object
End Interface
