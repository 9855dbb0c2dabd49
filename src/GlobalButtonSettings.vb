' Keeps per-button settings, one instance per control identifier, in a shared dictionary loaded
' from the "ButtonControls" settings category on the first getter call. Each child element of the
' category root is deserialized, keyed by its ControllerId attribute, linked to its element and
' save document, then initialized. Both lookups index that same dictionary.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic.Logging

Public Class GlobalButtonSettings
    Inherits AConcreteSetting
    Private Shared Buttons As Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, GlobalButtonSettings)

    Private Shared Sub DeserializeButtons()
        If XMLSettingsLibrary.HasSettingsCategory("ButtonControls") Then
            Buttons = New Dictionary(Of PLCDefinitions.CONTROLSDEFINITIONS, GlobalButtonSettings)
            Dim CategoricalSettingsSaveDocument As XMLSettingsLibrary.XDocumentSaveExtension = XMLSettingsLibrary.GetSettingsCategory("ButtonControls")
            ' A repeated ControllerId among the elements makes Dictionary.Add throw.
            For Each _rootNode As XElement In CategoricalSettingsSaveDocument.Document.Root.Elements()
                Dim ser As New XmlSerializer(GetType(GlobalButtonSettings))
                Dim c As GlobalButtonSettings = DirectCast(ser.Deserialize(_rootNode.CreateReader()), GlobalButtonSettings)
                Buttons.Add(c.ControllerId, c)
                ' RootNode and SaveDoc are not in the XML payload, so they are attached after
                ' deserialization and before Initialize.
                c.RootNode = _rootNode
                c.SaveDoc = CategoricalSettingsSaveDocument
                c.Initialize()
            Next
        Else
            BuildDefaultSettings()
        End If
    End Sub
    Public Shared Function GetButtonSettings() As GlobalButtonSettings()
        If Buttons Is Nothing Then 'Deserialize on first access
            DeserializeButtons()
        End If
        Return Buttons.Values.ToArray()
    End Function
    Public Shared Function GetButtonSetting(id As PLCDefinitions.CONTROLSDEFINITIONS) As GlobalButtonSettings
        If Buttons Is Nothing Then 'Deserialize on first access
            DeserializeButtons()
        End If
        ' A missing id throws KeyNotFoundException rather than returning Nothing.
        Return Buttons(id)
    End Function

    Public Shared Function GetButtonSetting(id As HardwareComponentIdentifier) As GlobalButtonSettings
        ' UniqueID is cast directly to a control identifier, so it must follow the
        ' CONTROLSDEFINITIONS numbering.
        Return GetButtonSetting(CType(id.UniqueID, PLCDefinitions.CONTROLSDEFINITIONS))
    End Function

    <XmlAttribute()>
    Public Property ControllerId As PLCDefinitions.CONTROLSDEFINITIONS

    Public Property SettingsSystemDisable As SettingsDisableOnOff = New SettingsDisableOnOff()

    ''' <summary>
    ''' Not serialized, since it only regroups SettingsSystemDisable, which is already written as
    ''' its own element.
    ''' </summary>
    <XmlIgnore>
    Public Overrides ReadOnly Property Settings As ASetting()
        Get
            Return {SettingsSystemDisable}
        End Get
    End Property

    Private Sub New()

    End Sub

    Private Sub New(id As PLCDefinitions.CONTROLSDEFINITIONS)
        ControllerId = id
        SettingsSystemDisable = New SettingsDisableOnOff()
    End Sub

    Private Shared Function BuildDefaultSetting(id As PLCDefinitions.CONTROLSDEFINITIONS) As XElement
        Dim GSet As New GlobalButtonSettings(id)
        GSet.Save()
        Buttons.Add(id, GSet)
        Return GSet.RootNode

    End Function
    Public Shared Sub BuildDefaultSettings()

    End Sub


End Class
