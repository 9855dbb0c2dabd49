' Keeps per-gauge readout settings in a shared dictionary keyed by the ReadoutId attribute, lazily
' loaded from the "Readouts" settings category on the first getter call. Loading deserializes each
' child element of the category root, links it to its element and save document, and initializes
' it, then publishes the finished dictionary. Each instance groups alarm limits, software limits,
' unit information, auxiliary visibility and graph preferences.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.Logging

Public Class GlobalReadoutSettings
    Inherits AConcreteSetting

    Private Shared Readouts As Dictionary(Of PLCDefinitions.GAUGEDEFINITIONS, GlobalReadoutSettings)
    Private Shared Sub DeserializeReadouts()
        If XMLSettingsLibrary.HasSettingsCategory("Readouts") Then
            ' A duplicate ReadoutId makes Add throw here, before the shared field is touched.
            Dim loaded As New Dictionary(Of PLCDefinitions.GAUGEDEFINITIONS, GlobalReadoutSettings)
            Dim CategoricalSettingsSaveDocument As XMLSettingsLibrary.XDocumentSaveExtension = XMLSettingsLibrary.GetSettingsCategory("Readouts")

            For Each _rootNode As XElement In CategoricalSettingsSaveDocument.Document.Root.Elements()
                Dim ser As New XmlSerializer(GetType(GlobalReadoutSettings))
                Dim c As GlobalReadoutSettings = DirectCast(ser.Deserialize(_rootNode.CreateReader()), GlobalReadoutSettings)
                loaded.Add(c.ReadoutId, c)
                ' RootNode and SaveDoc come from the category document rather than the XML
                ' payload, so they are set after deserialization and before Initialize.
                c.RootNode = _rootNode
                c.SaveDoc = CategoricalSettingsSaveDocument
                c.Initialize()
            Next
            ' Assigned only once every readout has loaded, so a failure is retried on next use.
            Readouts = loaded
        Else
            BuildDefaultSettings()
        End If
    End Sub
    Public Shared Function GetReadoutSettings() As GlobalReadoutSettings()
        If Readouts Is Nothing Then 'Deserialize on first access
            DeserializeReadouts()
        End If
        Return Readouts.Values.ToArray()
    End Function
    Public Shared Function GetReadoutSetting(id As PLCDefinitions.GAUGEDEFINITIONS) As GlobalReadoutSettings
        If Readouts Is Nothing Then 'Deserialize on first access
            DeserializeReadouts()
        End If
        ' An id absent from the loaded entries throws KeyNotFoundException.
        Return Readouts(id)
    End Function

    Public Shared Function GetReadoutSetting(id As HardwareComponentIdentifier) As GlobalReadoutSettings
        ' The component's UniqueID is cast to a gauge identifier, so it must follow the
        ' GAUGEDEFINITIONS numbering.
        Return GetReadoutSetting(CType(id.UniqueID, PLCDefinitions.GAUGEDEFINITIONS))
    End Function

    Private Shared Function BuildDefaultSetting(id As PLCDefinitions.GAUGEDEFINITIONS) As XElement
        Dim GSet As New GlobalReadoutSettings(id)
        GSet.Save()
        Readouts.Add(id, GSet)
        Return GSet.RootNode
    End Function
    Public Shared Sub BuildDefaultSettings()

    End Sub


    <XmlAttribute()>
    Public Property ReadoutId As PLCDefinitions.GAUGEDEFINITIONS

    Public Property AlarmLimits As SettingsAlarmLimits
    Public Property SoftwareLimits As SettingsSoftwareLimits
    Public Property UnitInformation As SettingsUnitInformation
    Public Property AuxiliaryVisibility As SettingsAuxVisiblity
    Public Property GraphPreferences As SettingsGraphPreferences = New SettingsGraphPreferences()

    ''' <summary>
    ''' Kept out of the XML because each child is already serialized through its own property; the
    ''' array order is fixed.
    ''' </summary>
    <XmlIgnore>
    Public Overrides ReadOnly Property Settings As ASetting()
        Get
            Return {AlarmLimits, SoftwareLimits, UnitInformation, AuxiliaryVisibility, GraphPreferences}
        End Get
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Creates fresh child settings for one gauge; GraphPreferences keeps its declared default.
    ''' </summary>
    Private Sub New(id As PLCDefinitions.GAUGEDEFINITIONS)
        ReadoutId = id
        AlarmLimits = New SettingsAlarmLimits()
        SoftwareLimits = New SettingsSoftwareLimits()
        UnitInformation = New SettingsUnitInformation(New HardwareComponentIdentifier(PLCDefinitions.PLCHARDWARETYPE.CONTROLS, id))
        AuxiliaryVisibility = New SettingsAuxVisiblity()
    End Sub

End Class
