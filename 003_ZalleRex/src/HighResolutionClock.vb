''' <summary>
''' Millisecond stopwatch built on the performance counter from CoreDll.dll. getUptimeMsecs computes
''' counter × 1000 / frequency, so 2,000,000 ticks at 1,000,000 per second give 2000 ms. Each
''' instance records a start in its constructor or in StartWatch, and ReadWatch returns the
''' milliseconds since then. Check isSupported first, because a zero frequency makes the conversion
''' throw.
''' </summary>
Public Class HighResolutionClock

  Private Declare Function QueryPerformanceFrequency Lib "CoreDll.dll" (ByRef lpFrequency As Long) As Integer
  Private Declare Function QueryPerformanceCounter Lib "CoreDll.dll" (ByRef lpPerformanceCount As Long) As Integer

  Private StopWatchT0 As Long = 0

  Shared Function isSupported() As Boolean
      Dim frequency As Long = 0
      Return ((QueryPerformanceFrequency(frequency)) <> 0)
  End Function

  Shared Function getFrequency() As Long
      Dim frequency As Long = 0
      QueryPerformanceFrequency(frequency)
      Return frequency
  End Function

  Shared Function getUptimeMsecs() As Long
      Dim counter As Long = 0
      Dim frequency As Long = 0
      QueryPerformanceFrequency(frequency)
      QueryPerformanceCounter(counter)
      Return CLng(counter * 1000 / frequency)
  End Function

  Sub New()
      StartWatch()
  End Sub

  Sub StartWatch()
      StopWatchT0 = getUptimeMsecs()
  End Sub

  Function ReadWatch() As Long
      Return (getUptimeMsecs() - StopWatchT0)
  End Function

  Function IsRunning() As Boolean
      Return (StopWatchT0 > 0)
  End Function

End Class
