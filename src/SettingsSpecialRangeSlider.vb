Imports System.Xml.Serialization
Public Class SettingsSpecialRangeSlider
    Inherits ASetting

    Private _minValue As Single
    Private _maxValue As Single

    ''' <summary>
    ''' The LOWER Industry-norm value you can assign to the instrument.
    ''' </summary>
    <XmlAttribute>
    Public Property MinValue As Single
        Get
            Return _minValue
        End Get
        Set(value As Single)
            ' Notifies only on change. Because NaN <> NaN is True, assigning NaN raises a
            ' notification every time.
            If _minValue <> value Then
                _minValue = value
                PropertyChange(NameOf(MinValue))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The HIGHER Industry-norm value you can assign to the instrument.
    ''' </summary>
    <XmlAttribute>
    Public Property MaxValue As Single
        Get
            Return _maxValue
        End Get
        Set(value As Single)
            ' Neither setter checks MinValue against MaxValue.
            If _maxValue <> value Then
                _maxValue = value
                PropertyChange(NameOf(MaxValue))
            End If
        End Set
    End Property
End Class
