''' <summary>
''' Values are captured once in the constructor and exposed read-only. They are plain strings taken
''' from the environment and My.Computer.Info.
''' </summary>
Friend Class Machine
    Implements IMachineInfo

    Private _computerName As String = String.Empty
    Private _OSName As String = String.Empty
    Private _OsVersion As String = String.Empty
    Private _Platform As String = String.Empty

    Public Sub New(ByVal computerName As String, ByVal osName As String, ByVal osVersion As String, ByVal platform As String)
        _computerName = computerName
        _OSName = osName
        _OsVersion = osVersion
        _Platform = platform
    End Sub

    Public ReadOnly Property ComputerName As String Implements IMachineInfo.ComputerName
        Get
            Return _computerName
        End Get
    End Property

    Public ReadOnly Property OSName As String Implements IMachineInfo.OSName
        Get
            Return _OSName
        End Get
    End Property

    Public ReadOnly Property OSVersion As String Implements IMachineInfo.OSVersion
        Get
            Return _OsVersion
        End Get
    End Property

    Public ReadOnly Property PLatform As String Implements IMachineInfo.PLatform
        Get
            Return _Platform
        End Get
    End Property
End Class
