Imports System
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Plays a wave sound from a file path or from bytes held in memory. Each constructor sets only one
''' of the two sources.
''' </summary>
Public Class WAVPlayer

    ' Play a wave file using the WCE_PlaySound PInvoke.

    ' Various Playsound APIs

    Dim m_fileName As String
    Dim m_soundBytes As Byte()
    Dim m_soundPin As GCHandle

    Public Sub New(ByVal fileName As String)
        m_fileName = fileName
    End Sub

    Public Sub New(ByVal stream As Stream)
        ReDim m_soundBytes(stream.Length)
        stream.Read(m_soundBytes, 0, stream.Length)
        m_soundPin = GCHandle.Alloc(m_soundBytes, GCHandleType.Pinned)
    End Sub

    Protected Overrides Sub Finalize()
        If m_soundPin.IsAllocated Then m_soundPin.Free()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' A file name takes precedence. Otherwise the buffered bytes are passed with SND_MEMORY.
    ''' SND_ASYNC lets the call return while the sound is still playing, so the bytes stay pinned
    ''' for the player's life.
    ''' </summary>
    Public Sub Play()
        If Not m_fileName Is Nothing Then
            WCE_PlaySound(m_fileName, System.IntPtr.Zero, Flags.SND_ASYNC Or Flags.SND_FILENAME)
        Else
            WCE_PlaySoundBytes(m_soundBytes, System.IntPtr.Zero, Flags.SND_ASYNC Or Flags.SND_MEMORY)
        End If
    End Sub

    ''' <summary>
    ''' Both imports bind the same native PlaySound export. The second one takes a byte buffer for
    ''' in-memory sounds.
    ''' </summary>
    <DllImport("CoreDll.dll", EntryPoint:="PlaySound", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
      Public Shared Function WCE_PlaySound( _
      <MarshalAs(UnmanagedType.LPWStr)> ByVal szSound As String, _
      ByVal hMod As IntPtr, _
      ByVal flags As Int32 _
      ) As Int32
    End Function

    <DllImport("CoreDll.dll", EntryPoint:="PlaySound", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
      Public Shared Function WCE_PlaySoundBytes( _
       ByVal szSound As Byte(), _
       ByVal hMod As IntPtr, _
       ByVal flags As Int32 _
      ) As Int32
    End Function

    ''' <summary>
    ''' These are native PlaySound flag bits and can be combined with Or.
    ''' </summary>
    Private Enum Flags

        SND_SYNC = &H0            ' play synchronously (default) 
        SND_ASYNC = &H1           ' play asynchronously 
        SND_NODEFAULT = &H2       ' silence not default, if sound not found 
        SND_MEMORY = &H4          ' pszSound points to a memory file 
        SND_LOOP = &H8            ' loop the sound until next sndPlaySound 
        SND_NOSTOP = &H10         ' don't stop any currently playing sound 
        SND_NOWAIT = &H2000       ' don't wait if the driver is busy 
        SND_ALIAS = &H10000       ' name is a registry alias 
        SND_ALIAS_ID = &H110000   ' alias is a predefined id 
        SND_FILENAME = &H20000    ' name is file name 
        SND_RESOURCE = &H40004    ' name is resource name or atom 

    End Enum

End Class
