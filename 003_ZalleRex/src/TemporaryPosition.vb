' Wraps a GeoFramework Position with a validity state; a position is usable only while it is both
' valid and exists. The Boolean constructor builds a placeholder with no coordinates, which
' reports either an expired fix or no fix at all. The distance helpers return -1 meters, or an
' empty Distance, instead of measuring from an unusable position. A per-position table stores
' extra location details under string keys.
Imports GeoFramework
Public Class TemporaryPosition
    Inherits Position
    Private valid As Boolean
    Private exists As Boolean
    ''' <summary>
    ''' This is the meters value returned when a position needed for the measurement is not valid.
    ''' </summary>
    Public Shared ReadOnly SE_UNKNOWN_DISTANCE As Integer = -1

    Public Class TemporaryLocInfo
        Public pos As Position
        Public bearing As Azimuth
        Public course As Azimuth
    End Class
    Private GeoCache As Hashtable
    Public Sub AddLocInfo(ByVal key As String, ByVal t As TemporaryLocInfo)
        ' Hashtable.Add throws if the key is already present.
        GeoCache.Add(key, t)
    End Sub

    Public Function GetLocInfo(ByVal key As String) As TemporaryLocInfo
        ' An unknown key returns Nothing.
        Return CType(GeoCache(key), TemporaryLocInfo)
    End Function


    Public Sub New(ByVal pLongLat As String)
        MyBase.New(pLongLat)
        valid = True
        exists = True
        GeoCache = New Hashtable
    End Sub
    Public Sub New(ByVal pPosition As Position)
        MyBase.New(pPosition)
        valid = True
        exists = True
        GeoCache = New Hashtable
    End Sub

    Public Sub New(ByVal pLongitude As String, ByVal pLatitude As String)
        ' The base constructor takes latitude first, so the arguments are swapped here. The en-US
        ' culture fixes "." as the decimal separator whatever the device culture is.
        MyBase.New(pLatitude, pLongitude, New System.Globalization.CultureInfo("en-US"))
        valid = True
        exists = True
        GeoCache = New Hashtable
    End Sub

    ''' <summary>
    ''' True means a fix once existed but has expired, shown as "[Position expired]". False means
    ''' there was never a fix.
    ''' </summary>
    Public Sub New(ByVal pExists As Boolean)
        valid = False
        exists = pExists
        GeoCache = New Hashtable
    End Sub

    Public Function IsValid() As Boolean
        Return (valid And exists)
    End Function

    Public Function DoesExist() As Boolean
        Return exists
    End Function

    Public Overrides Function ToString() As String
        If (valid) Then
            Return MyBase.ToString()
        End If
        If (exists) Then
            Return "[Position expired]"
        End If
        Return "[Never had a fix]"
    End Function

    Public Overloads Function GetValidDistanceInMeters(ByVal pWhere As TemporaryPosition) As Double
        If (IsValid() And pWhere IsNot Nothing) Then
            ' This delegates to the Position overload on pWhere, so both positions must be valid.
            ' If this one is valid and pWhere has expired, pWhere's check fails and the result is
            ' -1.
            Return (pWhere.GetValidDistanceInMeters(CType(Me, Position)))
        End If
        Return SE_UNKNOWN_DISTANCE
    End Function

    Public Overloads Function GetValidDistanceInMeters(ByVal pWhere As Position) As Double
        If (Me.IsValid()) Then
            Return DistanceTo(pWhere).ToMeters().Value
        End If
        Return SE_UNKNOWN_DISTANCE
    End Function

    ''' <summary>
    ''' Only this position's validity is checked here; pWhere's is not.
    ''' </summary>
    Public Function GetValidDistance(ByVal pWhere As TemporaryPosition) As Distance
        If (Me.IsValid()) Then
            Return DistanceTo(pWhere)
        End If
        Return New Distance
    End Function
End Class
