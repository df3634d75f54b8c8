''' <summary>
''' Describes the computer and operating system where an instrumented call ran.
''' </summary>
Public Interface IMachineInfo
    ReadOnly Property OSName As String
    ReadOnly Property ComputerName As String
    ReadOnly Property PLatform As String
    ReadOnly Property OSVersion As String
End Interface
