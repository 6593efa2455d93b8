''' <summary>
''' Contract for a unit of work, run through one parameterless Execute call that returns nothing.
''' </summary>
Public Interface IJob

    Sub Execute()

End Interface
