''' <summary>
''' Device settings keyed by a device identifier, exposing an empty child-settings array.
''' </summary>
Public Class GlobalDeviceSettings
    Inherits AConcreteSetting

    Public Property DeviceId As PLCDefinitions.DEVICEDEFINITIONS

    Public Overrides ReadOnly Property Settings As ASetting()
        Get
            Return {}
        End Get
    End Property
End Class
