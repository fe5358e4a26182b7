' Supports a keyboard-lock trigger tool. TriggerCodes maps text commands to turning Caps, Num or
' Scroll Lock on or off. TrialSession meters running time against a 300-minute limit kept in a
' protected file on disk, committing usage ahead of time in 15-second steps. TriggerPoller uses a
' UI timer to read one command at a time from a configured source and raises it as an event. The
' poller raises only the raw text and never calls TryResolve or the trial session itself. Both the
' session and the poller refuse work after Dispose.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
''' <summary>
''' Six codes, kept as On/Off pairs per key; the defaults already pass Validate.
''' </summary>
Friend NotInheritable Class TriggerCodes
    Public Property CapsOn As String = "line1on"
    Public Property CapsOff As String = "line1off"
    Public Property NumOn As String = "line2on"
    Public Property NumOff As String = "line2off"
    Public Property ScrollOn As String = "line3on"
    Public Property ScrollOff As String = "line3off"

    ''' <summary>
    ''' The order is fixed as pairs, (CapsOn, CapsOff), (NumOn, NumOff), (ScrollOn, ScrollOff), and
    ''' TryResolve's index arithmetic depends on it.
    ''' </summary>
    Public Function Values() As String()
        Return New String() {CapsOn, CapsOff, NumOn, NumOff, ScrollOn, ScrollOff}
    End Function

    ''' <summary>
    ''' Throws on the first bad code. Each code must be 1–40 of the allowed characters and must not
    ''' be a reserved word. Duplicates are compared case-insensitively, so "Line1On" and "line1on"
    ''' clash.
    ''' </summary>
    Public Sub Validate()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each code In Values()
            If code Is Nothing OrElse Not Regex.IsMatch(code, "\A[A-Za-z0-9_-]{1,40}\z") Then Throw New ArgumentException("Each trigger code must have 1–40 letters, numbers, underscores or hyphens.")
            If New String() {"idle", "iddle", "lockpc", "unlockpc"}.Contains(code.ToLowerInvariant()) Then Throw New ArgumentException("The codes idle, iddle, lockpc and unlockpc are reserved.")
            If Not seen.Add(code) Then Throw New ArgumentException("Use a different code for each action. Uppercase and lowercase count as the same code.")
        Next
    End Sub

    ''' <summary>
    ''' Matches the trimmed command case-insensitively against the six codes. The index divided by 2
    ''' picks the key, and an even index means on. For example, "line2off" is index 3, so 3\2=1
    ''' gives NumLock and 3 Mod 2=1 gives off. On no match, key and turnOn are left unchanged.
    ''' </summary>
    Public Function TryResolve(command As String, ByRef key As KeyboardLock, ByRef turnOn As Boolean) As Boolean
        If command Is Nothing Then Return False
        Dim codes = Values()
        For i = 0 To codes.Length - 1
            If String.Equals(command.Trim(), codes(i), StringComparison.OrdinalIgnoreCase) Then
                key = New KeyboardLock() {KeyboardLock.CapsLock, KeyboardLock.NumLock, KeyboardLock.ScrollLock}(i \ 2)
                turnOn = i Mod 2 = 0
                Return True
            End If
        Next
        Return False
    End Function
End Class

''' <summary>
''' Tracks used trial time. _baseline holds seconds already used before the current run. _reserved
''' is the amount already written to disk, and it never trails the live total by the time the write
''' happens.
''' </summary>
Friend NotInheritable Class TrialSession
    Implements IDisposable

    ''' <summary>
    ''' 300 minutes, which is 18000 seconds.
    ''' </summary>
    Public Const LimitSeconds As Double = 300 * 60
    Private ReadOnly _clock As New Stopwatch()
    Private _started As Boolean
    ''' <summary>
    ''' The clock reading when the current run began, so ElapsedSeconds counts only this run.
    ''' </summary>
    Private _startOffset As Double
    Private ReadOnly _elapsed As Func(Of Double)
    Private ReadOnly _protect, _unprotect As Func(Of Byte(), Byte())
    Private ReadOnly _path As String
    Private _lock As FileStream
    Private _baseline, _reserved As Double
    Private _failed, _disposed As Boolean
    Public Property FailureReason As String = ""

    ''' <summary>
    ''' Every failure here, including a missing folder, a held lock, an oversized or unreadable
    ''' record, or a value outside 0..LimitSeconds, marks the session failed instead of throwing.
    ''' After that, Start returns False and Remaining is zero.
    ''' </summary>
    Public Sub New(Optional folder As String = Nothing, Optional elapsed As Func(Of Double) = Nothing, Optional protect As Func(Of Byte(), Byte()) = Nothing, Optional unprotect As Func(Of Byte(), Byte()) = Nothing, Optional startImmediately As Boolean = True)
        _elapsed = If(elapsed, New Func(Of Double)(Function() _clock.Elapsed.TotalSeconds))
        _protect = If(protect, New Func(Of Byte(), Byte())(AddressOf WindowsDpapi.Protect))
        _unprotect = If(unprotect, New Func(Of Byte(), Byte())(AddressOf WindowsDpapi.Unprotect))
        Dim folderPath = If(folder, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HSSPPrime", "Usage"))
        _path = Path.Combine(folderPath, "trial.dat")
        Try
            Directory.CreateDirectory(folderPath)
            ' The lock file is held with FileShare.None until Dispose, so a second instance fails
            ' on this line.
            _lock = New FileStream(_path & ".lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            ' Falls back to the backup copy only when the main file is absent.
            Dim read = If(File.Exists(_path), _path, _path & ".bak")
            If File.Exists(read) Then
                If New FileInfo(read).Length > 65536 Then Throw New InvalidDataException("Usage record is too large.")
                Dim record = JsonSerializer.Deserialize(Of TrialRecord)(_unprotect(File.ReadAllBytes(read)))
                If record Is Nothing OrElse record.Version <> 1 OrElse Double.IsNaN(record.ReservedSeconds) OrElse Double.IsInfinity(record.ReservedSeconds) OrElse record.ReservedSeconds < 0 OrElse record.ReservedSeconds > LimitSeconds Then Throw New InvalidDataException("Invalid usage record.")
                _baseline = record.ReservedSeconds
            End If
            ' Reserved starts equal to the baseline, so the first EnsureAllowed after Start writes
            ' the next 15-second step.
            _reserved = _baseline
            If startImmediately Then Start()
        Catch ex As Exception
            Fail("Usage record unavailable. Close any other HSSP instance. If this continues, contact support. " & ex.Message)
        End Try
    End Sub

    Public ReadOnly Property HasStarted As Boolean
        Get
            Return _started
        End Get
    End Property

    ''' <summary>
    ''' Commits a reservation first, then counts the whole reserved amount as used. A pause after 7
    ''' seconds therefore charges 15.
    ''' </summary>
    Public Sub Pause()
        If _started AndAlso Not _failed AndAlso Not _disposed AndAlso EnsureAllowed() Then
            _baseline = _reserved
            _started = False
            _clock.Stop()
        End If
    End Sub

    Public Function Start() As Boolean
        If _failed OrElse _disposed Then Return False
        If Not _started Then
            ' The default clock keeps its total across pauses, so the offset is taken at each
            ' Start.
            _startOffset = _elapsed()
            _clock.Start()
            _started = True
        End If
        Return EnsureAllowed()
    End Function

    Private ReadOnly Property ElapsedSeconds As Double
        Get
            If Not _started Then Return 0
            Return Math.Max(0, _elapsed() - _startOffset)
        End Get
    End Property

    Public ReadOnly Property Remaining As TimeSpan
        Get
            If _failed OrElse _disposed Then Return TimeSpan.Zero
            Return TimeSpan.FromSeconds(Math.Max(0, LimitSeconds - _baseline - ElapsedSeconds))
        End Get
    End Property

    ''' <summary>
    ''' Once live usage reaches the reserved amount, reserves up to the next 15-second boundary past
    ''' the baseline and saves it before returning. For example, with baseline 100 and 37 s elapsed,
    ''' seconds=137 and next15=100+(2+1)*15=145. Returns False at the limit or when saving fails; a
    ''' failed save marks the session failed for good.
    ''' </summary>
    Public Function EnsureAllowed() As Boolean
        If _failed OrElse _disposed OrElse Not _started Then Return False
        Try
            Dim seconds = Math.Min(LimitSeconds, _baseline + ElapsedSeconds)
            If seconds >= _reserved Then
                Dim next15 = Math.Min(LimitSeconds, _baseline + (Math.Floor((seconds - _baseline) / 15) + 1) * 15)
                If next15 > _reserved Then
                    Save(next15)
                    _reserved = next15
                End If
            End If
            Return seconds < LimitSeconds
        Catch ex As Exception
            Fail("Usage could not be saved. Controls paused to preserve your trial record. " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the record to a flushed temporary file, swaps it into place, then refreshes the
    ''' backup. A crash mid-write therefore leaves the previous main file or the backup readable.
    ''' </summary>
    Private Sub Save(seconds As Double)
        Dim bytes = _protect(JsonSerializer.SerializeToUtf8Bytes(New TrialRecord() With {.ReservedSeconds = seconds}))
        Dim staging = _path & ".tmp"
        Using stream As New FileStream(staging, FileMode.Create, FileAccess.Write, FileShare.None) : stream.Write(bytes, 0, bytes.Length) : stream.Flush(True) : End Using
        If File.Exists(_path) Then File.Replace(staging, _path, Nothing) Else File.Move(staging, _path)
        File.Copy(_path, _path & ".bak", True)
    End Sub

    Private Sub Fail(reason As String)
        _failed = True
        FailureReason = reason
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        _clock.Stop()
        If _lock IsNot Nothing Then _lock.Dispose()
    End Sub
End Class

''' <summary>
''' Polls a trigger source every 3 seconds on the UI timer and backs off after failures. A
''' generation counter discards results from ticks that began before the latest Start, Stop,
''' Configure or Dispose.
''' </summary>
Friend NotInheritable Class TriggerPoller
    Implements IDisposable

    Public Const DefaultUrl As String = "https://triggers.example/automation/2r.txt"
    Private _source As New TriggerSource()
    ''' <summary>
    ''' Shared by all pollers. Redirects are not followed, and each request is bounded to 8 seconds.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(8)}
    Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 3000}
    Private ReadOnly _cancellation As New CancellationTokenSource()
    Private _busy, _disposed As Boolean
    Private _generation, _failures As Integer

    ''' <summary>
    ''' Validates the source, stops polling, and copies Kind and Location, so later edits to the
    ''' caller's object have no effect. Start must be called again afterwards.
    ''' </summary>
    Public Sub Configure(source As TriggerSource)
        source.Validate(False)
        [Stop]()
        _source = New TriggerSource() With {.Kind = source.Kind, .Location = source.Location}
    End Sub

    Public Property VerifySession As Func(Of Task(Of Boolean))
    Public Event CommandReceived(command As String)
    Public Event StatusChanged(status As String, isError As Boolean)

    Public Sub New()
        AddHandler _timer.Tick, AddressOf TimerTick
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _timer.Enabled
        End Get
    End Property

    Public Sub Start()
        If _disposed Then Throw New ObjectDisposedException(NameOf(TriggerPoller))
        If Not _timer.Enabled Then
            _generation += 1
            _failures = 0
            _timer.Interval = 3000
            _timer.Start()
            RaiseEvent StatusChanged("Trigger polling enabled (every 3 seconds).", False)
        End If
    End Sub

    Public Sub [Stop]()
        _generation += 1
        _timer.Stop()
        RaiseEvent StatusChanged("Trigger polling is off.", False)
    End Sub

    ''' <summary>
    ''' A tick's result counts only if the poller is undisposed and still running under the same
    ''' generation the tick captured.
    ''' </summary>
    Private Function StillCurrent(generation As Integer) As Boolean
        Return Not _disposed AndAlso _timer.Enabled AndAlso generation = _generation
    End Function

    ''' <summary>
    ''' Doubles the interval per consecutive failure, with the count capped at 5 and the interval
    ''' capped at 60 s. That gives 6, 12, 24, 48, then 60 seconds (3000*32=96000 is capped).
    ''' </summary>
    Private Sub RetryLater(message As String)
        _failures = Math.Min(5, _failures + 1)
        _timer.Interval = Math.Min(60000, CInt(3000 * Math.Pow(2, _failures)))
        RaiseEvent StatusChanged(message & " Retry in " & CInt(_timer.Interval / 1000).ToString() & " seconds.", True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        _generation += 1
        _timer.Stop()
        _timer.Dispose()
        _cancellation.Cancel()
        _cancellation.Dispose()
    End Sub

    ''' <summary>
    ''' _busy stops ticks from overlapping while an await is pending. The generation is captured
    ''' before any await so that stale results are dropped.
    ''' </summary>
    Private Async Sub TimerTick(sender As Object, e As EventArgs)
        If _busy OrElse _disposed Then Return
        _busy = True
        Dim generation = _generation
        Using request = CancellationTokenSource.CreateLinkedTokenSource(_cancellation.Token)
            ' Cancels when the poller is disposed or after 8 seconds. Either case reaches the
            ' OperationCanceledException handler.
            request.CancelAfter(TimeSpan.FromSeconds(8))
            Try
                If VerifySession IsNot Nothing AndAlso Not Await VerifySession.Invoke() Then
                    If StillCurrent(generation) Then RetryLater("Website login could not be verified. Commands paused; checking again.")
                    Return
                End If
                If Not StillCurrent(generation) Then Return
                ' A local copy, so a Configure during the read cannot change which source is
                ' reported.
                Dim source = _source
                Dim command = Await source.ReadCommandAsync(Client, request.Token)
                If Not StillCurrent(generation) Then Return
                ' A successful read resets the backoff to the 3-second interval.
                _failures = 0
                _timer.Interval = 3000
                RaiseEvent StatusChanged((If(source.Kind = "Local", "Local", "Web") & " trigger file checked " & DateTime.Now.ToString("HH:mm:ss")), False)
                ' An empty result means no command and raises nothing. Any non-empty text is
                ' raised as is.
                If command.Length > 0 Then RaiseEvent CommandReceived(command)
            Catch ex As OperationCanceledException
                If StillCurrent(generation) Then RetryLater("Trigger request timed out.")
            Catch ex As Exception
                If StillCurrent(generation) Then RetryLater("Trigger file unavailable: " & ex.Message)
            Finally
                _busy = False
            End Try
        End Using
    End Sub
End Class
