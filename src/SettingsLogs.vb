' Holds the logging options as XML attributes: whether to log, the sampling interval in
' milliseconds and a default log location. Each writable setter raises a change notice through the
' base class's PropertyChange, and only when the stored value actually differs. MinFrequency and
' UsesDefaultLocation are read-only values marked XmlIgnore, so they are never written to or read
' from the settings file.
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.ComponentModel

''' <summary>
''' Class to save the logging settings
''' </summary>
Public Class SettingsLogs
    Inherits ASetting
    Private _logData As Boolean = True
    Private _msFrequency As UInt32 = 1000
    Private _logDefaultLocation As String = Nothing
    ''' <summary>
    ''' Fixed at 200 and exposed only through the read-only MinFrequency property.
    ''' </summary>
    Private _MinFrequency As UInt32 = 200

    <XmlIgnore>
    Public ReadOnly Property MinFrequency As UInteger
        Get
            Return _MinFrequency
        End Get
    End Property

    <XmlIgnore>
    Public ReadOnly Property UsesDefaultLocation As Boolean
        Get
            ' VB string comparison treats Nothing and an empty string alike, so this is False for
            ' either and True only for a non-empty location.
            Return Not LogDefaultLocation = Nothing
        End Get
    End Property

    <XmlAttribute>
    Public Property LogData As Boolean
        Get
            Return _logData
        End Get
        Set(value As Boolean)
            If (_logData <> value) Then
                _logData = value
                PropertyChange(NameOf(LogData))
            End If
        End Set
    End Property

    <XmlAttribute>
    Public Property LogMsFrequency As UInt32
        Get
            Return _msFrequency
        End Get
        Set(value As UInt32)
            ' Returning early means listeners are notified only on a real change, for example 1000
            ' to 500, and not when 1000 is set again.
            If _msFrequency = value Then Exit Property
            _msFrequency = value
            PropertyChange(NameOf(LogMsFrequency))
        End Set
    End Property

    <XmlAttribute>
    Public Property LogDefaultLocation As String
        Get
            Return _logDefaultLocation
        End Get
        Set(value As String)
            ' Because of the same VB string rule, setting an empty string while Nothing is stored
            ' counts as no change, so nothing is stored and no notice is raised.
            If value = _logDefaultLocation Then Exit Property
            _logDefaultLocation = value
            PropertyChange(NameOf(LogDefaultLocation))
        End Set
    End Property

    <XmlAttribute>
    Public Property Description As String
End Class
