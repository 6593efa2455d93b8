''' <summary>
''' Observer contract whose implementers receive a single parameterless NotifyMediaAvailable
''' callback carrying no data.
''' </summary>
Public Interface IMediaLoadObserver

    Sub NotifyMediaAvailable()

End Interface
