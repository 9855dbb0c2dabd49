' Holds a single visibility flag serialized as an attribute, raising an IsVisible change
' notification only when the value flips.
Imports System.Xml.Serialization

Public Class SettingsAuxVisiblity
    Inherits ASetting
    Private fSetting As Boolean
    <XmlAttribute()>
    Public Property IsVisible As Boolean
        Get
            Return fSetting
        End Get
        Set(value As Boolean)
            If value <> fSetting Then
                fSetting = value
                PropertyChange("IsVisible")
            End If

        End Set
    End Property
End Class
