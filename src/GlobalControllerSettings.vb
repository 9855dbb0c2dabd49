' Keeps per-controller settings, one instance per control identifier, lazily loaded from the
' "Controls" settings category into a shared dictionary keyed by the ControllerId attribute.
' Either getter loads the dictionary on first use. Each child element of the category root is
' deserialized, registered, linked to its element and save document, and initialized. Each
' instance groups alarm limits, software limits, unit information, a special range slider, disable
' flags and graph preferences, which Settings exposes as one array.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.Logging

Public Class GlobalControllerSettings
    Inherits AConcreteSetting

    Private Shared Controllers As Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, GlobalControllerSettings)
    Private Shared Sub DeSerializeControllers()
        If XMLSettingsLibrary.HasSettingsCategory("Controls") Then
            Controllers = New Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, GlobalControllerSettings)
            Dim CategoricalSettingsSaveDocument As XMLSettingsLibrary.XDocumentSaveExtension = XMLSettingsLibrary.GetSettingsCategory("Controls")

            ' A new XmlSerializer is built for each element. Each element must carry a distinct
            ' ControllerId, or Dictionary.Add throws.
            For Each _rootNode As XElement In CategoricalSettingsSaveDocument.Document.Root.Elements()
                Dim ser As New XmlSerializer(GetType(GlobalControllerSettings))
                Dim c As GlobalControllerSettings = DirectCast(ser.Deserialize(_rootNode.CreateReader()), GlobalControllerSettings)
                Controllers.Add(c.ControllerId, c)
                ' These links are attached after deserialization because they are not stored in
                ' the XML, and Initialize comes last.
                c.RootNode = _rootNode
                c.SaveDoc = CategoricalSettingsSaveDocument
                c.Initialize()
            Next
        Else
            BuildDefaultSettings()
        End If
    End Sub
    Public Shared Function GetControllerSettings() As GlobalControllerSettings()
        If Controllers Is Nothing Then 'Deserialize on first access
            DeSerializeControllers()
        End If
        Return Controllers.Values.ToArray()
    End Function
    Public Shared Function GetControllerSetting(id As PLCDefinitions.CONTROLSDEFINITIONS) As GlobalControllerSettings
        If Controllers Is Nothing Then 'Deserialize on first access
            DeSerializeControllers()
        End If
        ' Throws KeyNotFoundException when the id was not loaded.
        Return Controllers(id)
    End Function

    Public Shared Function GetControllerSetting(id As HardwareComponentIdentifier) As GlobalControllerSettings
        ' UniqueID is cast straight to a control identifier, so components must use the
        ' CONTROLSDEFINITIONS numbering.
        Return GetControllerSetting(CType(id.UniqueID, PLCDefinitions.CONTROLSDEFINITIONS))
    End Function


    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds a fresh instance for one control, with its unit information tied to the same id as a
    ''' CONTROLS component. GraphPreferences is not set here and keeps its declared default.
    ''' </summary>
    Private Sub New(id As PLCDefinitions.CONTROLSDEFINITIONS)
        ControllerId = id
        AlarmLimits = New SettingsAlarmLimits()
        SoftwareLimits = New SettingsSoftwareLimits()
        UnitInformation = New SettingsUnitInformation(New HardwareComponentIdentifier(PLCDefinitions.PLCHARDWARETYPE.CONTROLS, id))
        SettingSpecialRange = New SettingsSpecialRangeSlider()
        SettingsSystemDisable = New SettingsDisableOnOff()
    End Sub
    <XmlAttribute()>
    Public Property ControllerId As PLCDefinitions.CONTROLSDEFINITIONS

    Public Property AlarmLimits As SettingsAlarmLimits
    Public Property SoftwareLimits As SettingsSoftwareLimits
    Public Property UnitInformation As SettingsUnitInformation
    Public Property SettingSpecialRange As SettingsSpecialRangeSlider
    Public Property SettingsSystemDisable As SettingsDisableOnOff = New SettingsDisableOnOff()
    Public Property GraphPreferences As SettingsGraphPreferences = New SettingsGraphPreferences()


    ''' <summary>
    ''' Not serialized, because the array only regroups the child settings, which are written
    ''' through their own properties, in this fixed order.
    ''' </summary>
    <XmlIgnore>
    Public Overrides ReadOnly Property Settings As ASetting()
        Get
            Return {AlarmLimits, SoftwareLimits, UnitInformation, SettingSpecialRange, SettingsSystemDisable, GraphPreferences}
        End Get
    End Property

    Private Shared Function BuildDefaultSetting(id As PLCDefinitions.CONTROLSDEFINITIONS) As XElement
        Dim GSet As New GlobalControllerSettings(id)
        GSet.Save()
        Controllers.Add(id, GSet)
        Return GSet.RootNode

    End Function
    Public Shared Sub BuildDefaultSettings()

    End Sub


End Class
