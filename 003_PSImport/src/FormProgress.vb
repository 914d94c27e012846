Partial Public Class FormProgress
    Implements IProgressCallback

    ''' <summary>
    ''' Worker threads wait here until OnLoad has run. After that the window handle exists and
    ''' Invoke can reach it. If the form never loads, this blocks forever.
    ''' </summary>
    Public Sub Begin(ByVal minimum As Integer, ByVal maximum As Integer) Implements IProgressCallback.Begin
        initEvent.WaitOne()
        Me.Invoke(New RangeInvoker(AddressOf DoBegin), minimum, maximum)
    End Sub

    Delegate Sub RangeInvoker(ByVal minimum As Integer, ByVal maximum As Integer)

    ''' <summary>
    ''' Prepare progress dialog for new progress bar range
    ''' </summary>
    ''' <remarks>Must be synchronised since both threads will call this
    ''' method during initialisation</remarks>
    Private Sub DoBegin(ByVal minimum As Integer, ByVal maximum As Integer)
        DoBegin()
        DoSetRange(minimum, maximum)
    End Sub

    ''' <summary>
    ''' Prepare progress dialog for new work task
    ''' </summary>
    ''' <remarks>Must be synchronised since both threads will call this
    ''' method during initialisation</remarks>
    Private Sub DoBegin()
        CancelButton.Enabled = True
        Me.ControlBox = True
    End Sub

    Public Sub Begin() Implements IProgressCallback.Begin
        initEvent.WaitOne()
        Me.Invoke(New MethodInvoker(AddressOf DoBegin))
    End Sub

    Public Sub SetRange(ByVal minimum As Integer, ByVal maximum As Integer) Implements IProgressCallback.SetRange
        initEvent.WaitOne()
        Me.Invoke(New RangeInvoker(AddressOf DoSetRange), minimum, maximum)
    End Sub

    ''' <summary>
    ''' Updates status text
    ''' </summary>
    Public Sub SetText(ByVal text As String) Implements IProgressCallback.SetText
        ' Unlike Begin and SetRange, this does not wait on initEvent. It must therefore be
        ' called only after a Begin overload has returned. Like EndOfWork, it and the steps
        ' below are skipped after OnClosing, when the form may have no handle left.
        If (requiresClose) Then
            Me.Invoke(New SetTextInvoker(AddressOf DoSetText), text)
        End If
    End Sub

    Public Sub Increment(ByVal val As Integer) Implements IProgressCallback.Increment
        If (requiresClose) Then
            Me.Invoke(New IncrementInvoker(AddressOf DoIncrement), val)
        End If
    End Sub

    Public Sub StepTo(ByVal val As Integer) Implements IProgressCallback.StepTo
        If (requiresClose) Then
            Me.Invoke(New StepToInvoker(AddressOf DoStepTo), val)
        End If
    End Sub

    ''' <summary>
    ''' A zero timeout polls without blocking. Once set, the event is never reset, so aborting
    ''' stays true.
    ''' </summary>
    ReadOnly Property IsAborting() As Boolean Implements IProgressCallback.IsAborting
        Get
            Return abortEvent.WaitOne(0, False)
        End Get
    End Property

    ''' <summary>
    ''' Skipped after OnClosing, so that a worker finishing late does not Invoke Close on a form
    ''' that is already closing.
    ''' </summary>
    Public Sub EndOfWork() Implements IProgressCallback.EndOfWork
        If (requiresClose) Then
            Me.Invoke(New MethodInvoker(AddressOf DoEnd))
        End If
    End Sub

    Public Property [Parameter]() As Object Implements IProgressCallback.Parameter
        Get
            Return parameterObject
        End Get
        Set
            parameterObject = Value
        End Set
    End Property

    Dim titleRoot As String = ""
    Dim initEvent As New Threading.ManualResetEvent(False)
    Dim abortEvent As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Cleared by OnClosing once the dialog starts closing for any reason.
    ''' </summary>
    Public requiresClose As Boolean = True
    Dim parameterObject As Object = Nothing

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Delegate Sub IncrementInvoker(ByVal val As Integer)
    Public Delegate Sub StepToInvoker(ByVal val As Integer)
    Public Delegate Sub ParameterInvoker(ByRef parameter As Object)
    Public Delegate Sub SetTextInvoker(ByVal text As String)

    Private Sub DoSetText(ByVal text As String)
        Dim strShort As String = text
        ' Example: a 60-character text shows its first 50 characters plus "...", 53 in all.
        If (text.Length > 50) Then
            strShort = text.Substring(0, 50) + "..."
        End If
        Me.Label.Text = strShort
    End Sub

    Private Sub DoIncrement(ByVal val As Integer)
        Me.ProgressBar.Increment(val)
        UpdateStatusText()
    End Sub

    Private Sub DoStepTo(ByVal val As Integer)
        Me.ProgressBar.Value = val
        UpdateStatusText()
    End Sub

    ''' <summary>
    ''' Value is reset to the new minimum, so a position left over from an earlier run cannot
    ''' fall outside the new range.
    ''' </summary>
    Private Sub DoSetRange(ByVal minimum As Integer, ByVal maximum As Integer)
        ProgressBar.Minimum = minimum
        ProgressBar.Maximum = maximum
        ProgressBar.Value = minimum
        ' The title is captured here and restored by every step or increment.
        titleRoot = Me.Text
    End Sub

    ''' <summary>
    ''' Marks the end of the progress window
    ''' </summary>
    ''' <remarks>Must be synchronous since method may be called by either
    ''' thread</remarks>
    Private Sub DoEnd()
        ' call base class close to avoid recursive attempts to
        ' close
        Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' centring to parent must not be performed on a
        ' separate thread to the creator, otherwise it interrupts
        ' the windows message pump
        ' and deadlocks
        CenterToParent()

        ' hide control box until meaningful time to close
        ControlBox = False

        ' Set last, so workers start calling only after the dialog is centred and its control
        ' box is hidden.
        initEvent.Set()
    End Sub

    ''' <summary>
    ''' Trap window closing event and abort worker if necessary
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As ComponentModel.CancelEventArgs)
        ' Cleared before aborting, so the worker's EndOfWork does not try to close the form a
        ' second time, nor its text and steps reach a closed form.
        requiresClose = False
        ' The worker sees the abort only at its next IsAborting check.
        AbortWork()

        MyBase.OnClosing(e)
    End Sub

    Private Sub UpdateStatusText()
        Me.Text = titleRoot
    End Sub

    Private Sub AbortWork()
        abortEvent.Set()
    End Sub
End Class
