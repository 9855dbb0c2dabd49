' Stores a series' preferred color, axis range, major axis step, unit and visibility, with every
' setter raising a change notification only on a real change. The color is kept as a WPF Color but
' written to XML through a string attribute named PreferredColor.
Imports System.Windows.Media
Imports System.Xml.Serialization

Public Class SettingsGraphPreferences
    Inherits ASetting
    Private _pColor As Color = Colors.Red
    ''' <summary>
    ''' These defaults apply when the XML omits an attribute: range 1 to 100, major step 10,
    ''' visible, red.
    ''' </summary>
    Private _min As Single = 1
    Private _max As Single = 100
    Private _majorAxis As Single = 10
    Private _pUnit = Nothing
    Private _isVisible As Boolean = True

    ''' <summary>
    ''' Hidden from the XML; ColorFormat carries it as a string under the PreferredColor attribute
    ''' name.
    ''' </summary>
    <XmlIgnore>
    Public Property PreferredColor As Color
        Get
            Return _pColor
        End Get
        Set(value As Color)
            If _pColor = value Then Return
            _pColor = value
            PropertyChange("PreferredColor")

        End Set
    End Property
    <XmlAttribute("PreferredColor")>
    Public Property ColorFormat As String
        Get
            ' Color.ToString gives the #AARRGGBB form, so the default red is written as #FFFF0000.
            Return PreferredColor.ToString()
        End Get
        Set(value As String)
            ' Routed through PreferredColor so that loading a different color also raises its
            ' change notification; an unparseable string makes ColorConverter throw.
            PreferredColor = ColorConverter.ConvertFromString(value)
        End Set
    End Property

    <XmlAttribute> Public Property PreferredMin As Single
        Get
            Return _min
        End Get
        Set(value As Single)
            If _min <> value Then
                _min = value
                PropertyChange("PreferredMin")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property PreferredMax As Single
        Get
            Return _max
        End Get
        Set(value As Single)
            If _max <> value Then
                _max = value
                PropertyChange("PreferredMax")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property PreferredMajorAxis As Single
        Get
            Return _majorAxis
        End Get
        Set(value As Single)
            If _majorAxis <> value Then
                _majorAxis = value
                PropertyChange("PreferredMajorAxis")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property PreferredUnit As String
        Get
            Return _pUnit
        End Get
        Set(value As String)
            If _pUnit <> value Then
                _pUnit = value
                PropertyChange("PreferredUnit")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property IsVisible As Boolean
        Get
            Return _isVisible
        End Get
        Set(value As Boolean)
            If _isVisible <> value Then
                _isVisible = value
                PropertyChange("IsVisible")
            End If

        End Set
    End Property

End Class
