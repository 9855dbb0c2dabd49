' Holds a source unit and a preferred conversion target as XML attributes. It also holds the list
' of available conversions, which Initialize computes from the source unit through UnitConverter.
' Only PreferedUnitConversion raises a change notice; SourceUnit is stored without one.
Imports System.ComponentModel
Imports System.Xml.Serialization

Public Class SettingsUnitInformation
    Inherits ASetting

    Private _puConvert
    Private _SourceUnit As String
    Private _Conversions() As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The hardware identifier is ignored, so this behaves the same as the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(hardwareIdentifier As HardwareComponentIdentifier)
        'Do nothing
    End Sub

    <XmlAttribute>
    Public Property SourceUnit As String
        Get
            Return _SourceUnit
        End Get
        Set(value As String)
            _SourceUnit = value
        End Set
    End Property

    <XmlAttribute>
    Public Property PreferedUnitConversion As String
        Get
            Return _puConvert
        End Get
        Set(value As String)
            If _puConvert <> value Then
                _puConvert = value
                PropertyChange(NameOf(PreferedUnitConversion))
            End If
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property Conversions As String()
        Get
            Return _Conversions
        End Get
    End Property

    Public Overrides Sub Initialize()
        ' Conversions stays Nothing until this runs. It is recomputed on every call, so it
        ' reflects the SourceUnit current at that time.
        _Conversions = UnitConverter.GetConversionsFromBaseUnit(SourceUnit).ToArray()
        MyBase.Initialize()
    End Sub
End Class
