' Describes one measurement unit: its name, its category and that category's base unit, two
' scaling flags, and the list of units it converts to. Instances live in a shared dictionary keyed
' by UnitName, loaded from the "Units" settings category on first use. When that category is
' absent, a default entry is built for every unit UnitConverter reports, and a new category
' document is created from them. Conversions is never stored in XML and is recomputed from
' UnitConverter.
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Public Class GlobalUnitSettings
    Inherits AConcreteSetting

    <XmlAttribute> Public Property CategoryBaseUnit As String
    <XmlAttribute> Public Property UnitInvertsBaseUnit As Boolean
    <XmlAttribute> Public Property UnitCanLogScale As Boolean
    <XmlAttribute> Public Property UnitCategory As UnitCategories
    <XmlAttribute> Public Property UnitName As String
    ''' <summary>
    ''' Not serialized; rebuilt from UnitName on construction and again in Initialize.
    ''' </summary>
    <XmlIgnore> Public Property Conversions As String()
    Public Overrides ReadOnly Property Settings As ASetting()
        Get
            Return {}
        End Get
    End Property


    Public Enum UnitCategories
        PRESSURE
        TEMPERATURE
    End Enum

    Public Overrides Sub Initialize()
        MyBase.Initialize()
        ' Runs after deserialization, so the ignored Conversions list is filled here from the
        ' stored UnitName.
        Conversions = UnitConverter.GetConversionsFromBaseUnit(UnitName).ToArray()
    End Sub
    Public Function GetConverter(targetUnit As String) As UnitConversionExpression
        Return UnitConverter.GetExpression(UnitName, targetUnit)
    End Function

    Private Shared UnitSettings As Dictionary(Of String, GlobalUnitSettings)
    Private Shared Sub DeserializeUnits()
        If XMLSettingsLibrary.HasSettingsCategory("Units") Then
            UnitSettings = New Dictionary(Of String, GlobalUnitSettings)
            Dim CategoricalSettingsSaveDocument As XMLSettingsLibrary.XDocumentSaveExtension = XMLSettingsLibrary.GetSettingsCategory("Units")

            For Each _rootNode As XElement In CategoricalSettingsSaveDocument.Document.Root.Elements()
                Dim ser As New XmlSerializer(GetType(GlobalUnitSettings))
                Dim c As GlobalUnitSettings = DirectCast(ser.Deserialize(_rootNode.CreateReader()), GlobalUnitSettings)
                ' Keyed by UnitName, so two elements with the same name make Add throw.
                UnitSettings.Add(c.UnitName, c)
                c.RootNode = _rootNode
                c.SaveDoc = CategoricalSettingsSaveDocument
                c.Initialize()
            Next
        Else
            BuildDefaultSettings()
        End If
    End Sub
    Public Shared Function GetUnitsSettings() As GlobalUnitSettings()
        If UnitSettings Is Nothing Then 'Deserialize on first access
            DeserializeUnits()
        End If
        Return UnitSettings.Values.ToArray()
    End Function
    Public Shared Function GetUnitSetting(id As String) As GlobalUnitSettings
        If UnitSettings Is Nothing Then 'Deserialize on first access
            DeserializeUnits()
        End If

        Return UnitSettings(id)
    End Function

    Private Shared Function BuildDefaultSetting(id As String) As XElement
        Dim GSet As New GlobalUnitSettings(id)
        GSet.Save()
        UnitSettings.Add(id, GSet)
        Return GSet.RootNode

    End Function
    Public Shared Sub BuildDefaultSettings()
        Dim root As New XElement("Units")
        ' Created before the loop because each BuildDefaultSetting call adds its instance here; a
        ' repeated unit name from GetAllUnits would throw.
        UnitSettings = New Dictionary(Of String, GlobalUnitSettings)
        For Each s In UnitConverter.GetAllUnits()
            root.Add(BuildDefaultSetting(s))

        Next
        ' The save document exists only after every element is collected under the root, so
        ' SaveDoc and Initialize are applied in a second pass.
        Dim saveDoc As XMLSettingsLibrary.XDocumentSaveExtension = XMLSettingsLibrary.CreateSettingsCategory("Units", New XDocument(root))
        For Each s In UnitSettings.Values
            s.SaveDoc = saveDoc
            s.Initialize()
        Next
    End Sub

    Public Sub New()

    End Sub
    Private Sub New(id As String)
        UnitName = id
        Conversions = UnitConverter.GetConversionsFromBaseUnit(id).ToArray()
        ' Pressure is tested first, so a unit whose conversions include both bases becomes
        ' PRESSURE. If neither appears, UnitCategory stays at its zero value PRESSURE and
        ' CategoryBaseUnit stays Nothing.
        If Conversions.Contains("Torr") Then
            UnitCategory = UnitCategories.PRESSURE
            CategoryBaseUnit = "Torr"
        ElseIf Conversions.Contains("°C") Then
            UnitCategory = UnitCategories.TEMPERATURE
            CategoryBaseUnit = "°C"
        End If
        UnitCanLogScale = False
        UnitInvertsBaseUnit = False
    End Sub
End Class
