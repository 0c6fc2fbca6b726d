' Stand-in for the game's .NET script host API (not the real one): scripts, their key bindings
' and timers. Each script runs on a thread of its own, where its key presses, ticks and timers
' are delivered; Launch, PressKey and StopAll are the host's side.
Imports System.Threading
Imports System.Windows.Forms

Namespace GTA

    Public Delegate Sub KeyPressDelegate()

    Public Class Script
        Public Event Tick(ByVal sender As Object, ByVal e As EventArgs)
        Public Property Interval As Integer
        Private ReadOnly Bindings As New List(Of KeyValuePair(Of Keys, KeyPressDelegate))
        Private ReadOnly Pressed As New Queue(Of Keys)
        Friend ReadOnly Timers As New List(Of Timer)
        Private LastTick As DateTime = DateTime.Now
        Private Stopping As Boolean
        Private RunningOn As Thread
        <ThreadStatic> Friend Shared Current As Script
        Private Shared ReadOnly Running As New List(Of Script)

        Public Sub New()
            Current = Me
            SyncLock Running
                Running.Add(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return World.ThePlayer
            End Get
        End Property

        Public Sub BindKey(ByVal Key As Keys, ByVal Handler As KeyPressDelegate)
            BindKey(Key, False, False, False, Handler)
        End Sub

        Public Sub BindKey(ByVal Key As Keys, ByVal Shift As Boolean, ByVal Ctrl As Boolean, ByVal Alt As Boolean, ByVal Handler As KeyPressDelegate)
            If Shift Then Key = Key Or Keys.Shift
            If Ctrl Then Key = Key Or Keys.Control
            If Alt Then Key = Key Or Keys.Alt
            SyncLock Bindings
                Bindings.Add(New KeyValuePair(Of Keys, KeyPressDelegate)(Key, Handler))
            End SyncLock
        End Sub

        ''' <summary>The keys bound so far, modifiers included.</summary>
        Public ReadOnly Property BoundKeys As Keys()
            Get
                SyncLock Bindings
                    Return Bindings.Select(Function(B) B.Key).ToArray
                End SyncLock
            End Get
        End Property

        ''' <summary>Pauses the thread of the script that calls it.</summary>
        Public Sub Wait(ByVal Milliseconds As Integer)
            Thread.Sleep(System.Math.Max(0, Milliseconds))
        End Sub

        Public Function Exists(ByVal ObjectToCheck As Room) As Boolean
            Return ObjectToCheck IsNot Nothing
        End Function

        Public Function Exists(ByVal ObjectToCheck As Native.Pointer) As Boolean
            Return ObjectToCheck IsNot Nothing AndAlso ObjectToCheck.Exists
        End Function

        Public Function Exists(ByVal ObjectToCheck As Model) As Boolean
            Return ObjectToCheck.isValid
        End Function

        Public Function Exists(ByVal ObjectToCheck As Blip) As Boolean
            Return ObjectToCheck IsNot Nothing AndAlso ObjectToCheck.Exists
        End Function

        Public Function Exists(ByVal ObjectToCheck As Ped) As Boolean
            Return ObjectToCheck IsNot Nothing AndAlso ObjectToCheck.Exists
        End Function

        Public Function Exists(ByVal ObjectToCheck As Group) As Boolean
            Return ObjectToCheck IsNot Nothing AndAlso ObjectToCheck.Exists
        End Function

        Public Function Exists(ByVal ObjectToCheck As Vehicle) As Boolean
            Return ObjectToCheck IsNot Nothing AndAlso ObjectToCheck.Exists
        End Function

        ''' <summary>Host side: constructs the script on a thread of its own and runs it there.</summary>
        Public Shared Function Launch(ByVal ScriptType As Type) As Script
            Dim Made As Script = Nothing
            Dim Constructed As New ManualResetEvent(False)
            Dim T As New Thread(Sub()
                                    Try
                                        Made = CType(Activator.CreateInstance(ScriptType), Script)
                                    Catch ex As Exception
                                        Report(ScriptType.Name & " could not be constructed", ex)
                                    End Try
                                    If Made IsNot Nothing Then Made.RunningOn = Thread.CurrentThread
                                    Constructed.Set()
                                    If Made IsNot Nothing Then Made.Run()
                                End Sub)
            T.IsBackground = True
            T.SetApartmentState(ApartmentState.STA)
            T.Start()
            Constructed.WaitOne()
            Return Made
        End Function

        ''' <summary>Host side: presses a key, with its modifiers, for every running script.</summary>
        Public Shared Sub PressKey(ByVal Key As Keys)
            For Each S In Scripts
                SyncLock S.Pressed
                    S.Pressed.Enqueue(Key)
                End SyncLock
            Next
        End Sub

        ''' <summary>Host side: stops every script's thread after what it is doing now, and waits for it.</summary>
        Public Shared Sub StopAll()
            Dim All As Script() = Scripts
            SyncLock Running
                Running.Clear()
            End SyncLock
            For Each S In All
                S.Stopping = True
            Next
            For Each S In All
                If S.RunningOn IsNot Nothing AndAlso S.RunningOn IsNot Thread.CurrentThread Then S.RunningOn.Join(10000)
            Next
        End Sub

        Public Shared ReadOnly Property Scripts As Script()
            Get
                SyncLock Running
                    Return Running.ToArray
                End SyncLock
            End Get
        End Property

        Private Sub Run()
            Do Until Stopping
                Dim Key As Keys = Keys.None
                SyncLock Pressed
                    If Pressed.Count > 0 Then Key = Pressed.Dequeue
                End SyncLock
                If Key <> Keys.None Then
                    Dim Handlers As KeyPressDelegate()
                    SyncLock Bindings
                        Handlers = Bindings.Where(Function(B) B.Key = Key).Select(Function(B) B.Value).ToArray
                    End SyncLock
                    For Each H In Handlers
                        Guard(Sub() H())
                    Next
                End If
                If (DateTime.Now - LastTick).TotalMilliseconds >= Interval Then
                    LastTick = DateTime.Now
                    Guard(Sub() RaiseEvent Tick(Me, EventArgs.Empty))
                End If
                Dim Due As Timer()
                SyncLock Timers
                    Due = Timers.ToArray
                End SyncLock
                For Each T In Due
                    Guard(Sub() T.Poll())
                Next
                Thread.Sleep(5)
            Loop
        End Sub

        Private Sub Guard(ByVal Work As Action)
            Try
                Work()
            Catch ex As Exception
                Report(Me.GetType.Name, ex)
            End Try
        End Sub

        Private Shared Sub Report(ByVal Where As String, ByVal ex As Exception)
            If TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            Game.Say("host", "Exception in " & Where & ": " & ex.GetType.Name & ": " & ex.Message)
        End Sub
    End Class

    ''' <summary>Ticks on the thread of the script that made it.</summary>
    Public Class Timer
        Public Event Tick(ByVal sender As Object, ByVal e As EventArgs)
        Public Property Interval As Integer
        Private Running As Boolean
        Private NextDue As DateTime

        Public Sub New(ByVal Interval As Integer, Optional ByVal StartNow As Boolean = False)
            Me.Interval = Interval
            If Script.Current IsNot Nothing Then
                SyncLock Script.Current.Timers
                    Script.Current.Timers.Add(Me)
                End SyncLock
            End If
            If StartNow Then Start()
        End Sub

        Public ReadOnly Property isRunning As Boolean
            Get
                Return Running
            End Get
        End Property

        Public Sub Start()
            NextDue = DateTime.Now.AddMilliseconds(Interval) : Running = True
        End Sub

        Public Sub [Stop]()
            Running = False
        End Sub

        Friend Sub Poll()
            If Not Running OrElse DateTime.Now < NextDue Then Return
            NextDue = DateTime.Now.AddMilliseconds(Interval)
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
