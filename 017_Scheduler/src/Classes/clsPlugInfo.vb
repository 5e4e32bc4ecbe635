' Describes one plugin: its file, name, version, capability and access numbers, registration,
' optional COM port (off, COM1), instance support, ID and last error.
Namespace Classes
    Public Class clsPlugInfo
        Public FileName As String
        Public PluginName As String
        Public Capabilities As Integer
        Public AccessLevel As Integer
        Public RegistrationStatus As String
        Public PlugVersion As String
        Public ProgID As String
        Public HSCOMPort As Boolean = False
        Public PortName As String = "COM1"
        Public SupportsMultipleInstances As Boolean
        Public SupportsMultipleInstancesSingleEXE As Boolean
        Public InstanceName As String = ""
        Public HSOwned As Boolean         'True if registered to Homeseer
        Public ID As String = ""
        Public LastError As String = ""
    End Class
End Namespace
