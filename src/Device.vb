' Represents a configured device with named string properties and an on/off state, both mirrored
' into shared request-processor responses. IsOn sets or clears the device's bit in the status
' devices mask. Each property change rewrites the device's comma-joined value entry. The
' constructor works out the device's slot from the configured device mask and builds the
' properties from parallel title and default arrays. It then registers the names in the get-config
' response and writes the initial values.
Imports System.ComponentModel


Public Class Device
    Inherits AHardwareComponent

    Public Class DeviceProperty

        Friend pValue As String = String.Empty
        Public ReadOnly Property PropertyName As String

        Public Property PropertyValue As String
            Get
                Return pValue
            End Get
            Set(value As String)
                ' Only a changed value makes the parent rebuild its whole comma-joined value
                ' string.
                If value <> pValue Then
                    pValue = value
                    Parent.PopulateSystemStatusInformation()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Index of the item within an array
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly ArrayIndex As Integer

        Friend Property Parent As Device

        Friend Sub New(ByVal pName As String, ByVal pVal As String, dev As Device)
            _PropertyName = pName
            pValue = pVal
            Parent = dev


        End Sub


    End Class

    ''' <summary>
    ''' Starts False, and the setter ignores unchanged values, so setting False first writes nothing
    ''' to the devices mask.
    ''' </summary>
    Private _isOn As Boolean

    Public ReadOnly Property DeviceId As PLCDefinitions.DEVICEDEFINITIONS
        Get
            Return CType(ComponentIdentifer.UniqueID, PLCDefinitions.DEVICEDEFINITIONS)
        End Get
    End Property

    Public Property FriendlyName As String
    Public Property DeviceProperties As DeviceProperty()
    Private Shared SystemStatusResponse As RP_SystemStatus

    Public Property IsOn As Boolean
        Get
            Return _isOn
        End Get
        Set(value As Boolean)
            If value <> _isOn Then
                _isOn = value
                UpdateOnOff()
            End If
        End Set
    End Property


    Private Sub UpdateOnOff()
        If (IsOn) Then
            ' DeviceId is used as a bit flag, so Or adds and And Not removes only this device's
            ' bit.
            SystemStatusResponse.Devices = SystemStatusResponse.Devices Or DeviceId
        Else
            SystemStatusResponse.Devices = SystemStatusResponse.Devices And Not DeviceId
        End If
    End Sub

    Private Property SystemStatusIndex As UInt32

    Public Sub New(ByVal uId As PLCDefinitions.DEVICEDEFINITIONS, ByVal fName As String, ByVal devicePropertyTitles As String(), ByVal devicePropertyDefaults As String())
        MyBase.New(New HardwareComponentIdentifier(PLCDefinitions.PLCHARDWARETYPE.DEVICES, uId))
        FriendlyName = fName


        '' Figure out what index we want to set this thing to.
        Dim bFlagIndex As Integer = 1
        Dim bValIndex As Integer = 0
        ' Counts the enabled device bits below this one. With DeviceConfig binary 0110 and uId 8,
        ' bits 2 and 4 are counted, giving index 2. The loop ends only if uId is a single bit.
        While bFlagIndex <> CType(uId, Int32)
            If ((GlobalDataManager.DeviceConfig And bFlagIndex) <> 0) Then
                bValIndex += 1
            End If
            bFlagIndex = bFlagIndex << 1
        End While
        SystemStatusIndex = bValIndex

        If (SystemStatusResponse Is Nothing) Then
            SystemStatusResponse = CType(GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.GET_STATUS), RP_SystemStatus)
        End If

        ' The array is sized from the titles, so the defaults array needs at least as many entries
        ' or the indexing below throws.
        DeviceProperties = New DeviceProperty(devicePropertyTitles.Length - 1) {}
        Dim dpSetIndex As Int32 = 0
        For Each propName As String In devicePropertyTitles
            DeviceProperties(dpSetIndex) = New DeviceProperty(propName, devicePropertyDefaults(dpSetIndex), Me)
            dpSetIndex += 1
        Next
        PopulateGetConfigInformation(CType(GlobalDataManager.GlobalProcessors(PLCDefinitions.PLCREQUESTTYPE.GET_CONFIG), RP_GetConfig))
        ' Property constructors store defaults directly into pValue without going through the
        ' setter, so this call is what first publishes the default values.
        PopulateSystemStatusInformation()
    End Sub

    Private Sub PopulateGetConfigInformation(ByVal config As RP_GetConfig)
        Dim properties = From dProp In DeviceProperties Select dProp.PropertyName
        config.DeviceConfig = config.DeviceConfig Or DeviceId
        ' The names are joined in the same order as the values later written by
        ' PopulateSystemStatusInformation, so both entries line up position by position.
        config.DeviceProperties(SystemStatusIndex) = String.Join(",", properties.ToArray())
    End Sub

    Friend Sub PopulateSystemStatusInformation()
        Dim properties = From dProp In DeviceProperties Select dProp.PropertyValue
        SystemStatusResponse.DevicePropertyValues(SystemStatusIndex) = String.Join(",", properties.ToArray())
    End Sub
End Class
