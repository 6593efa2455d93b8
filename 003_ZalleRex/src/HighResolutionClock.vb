''' <summary>
''' Millisecond stopwatch built on the CoreDll performance counter.
''' </summary>
Public Class HighResolutionClock

  Private Declare Function QueryPerformanceFrequency Lib "CoreDll.dll" (ByRef lpFrequency As Long) As Integer
  Private Declare Function QueryPerformanceCounter Lib "CoreDll.dll" (ByRef lpPerformanceCount As Long) As Integer

  Private StopWatchT0 As Long = 0

  Shared Function isSupported() As Boolean
      Dim hf As Long = 0
      Return ((QueryPerformanceFrequency(hf)) <> 0)
  End Function

  Shared Function getFrequency() As Long
      Dim prf As Long = 0
      QueryPerformanceFrequency(prf)
      Return prf
  End Function

  Shared Function getUptimeMsecs() As Long
      Dim res As Long = 0
      Dim prf As Long = 0
      QueryPerformanceFrequency(prf)
      QueryPerformanceCounter(res)
      ' "/" divides as Double before CLng rounds. For example, a counter of 3,000,000 at 1,000,000
      ' Hz gives 3000 ms.
      Return CLng(res * 1000 / prf)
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

  ''' <summary>
  ''' A start taken at uptime 0 reads as not running.
  ''' </summary>
  Function IsRunning() As Boolean
      Return (StopWatchT0 > 0)
  End Function

End Class
