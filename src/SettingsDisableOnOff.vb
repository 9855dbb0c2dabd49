' Groups four on/off flags serialized as attributes, each raising a change notification named
' after its property only when its value actually changes.
Imports System.Xml.Serialization
Public Class SettingsDisableOnOff
    Inherits ASetting

    ''' <summary>
    ''' Both disable flags start True and both visibility flags start False; XmlSerializer leaves
    ''' missing attributes untouched, so XML lacking an attribute keeps these values.
    ''' </summary>
    Private _systemOffDisable As Boolean = True
    Private _recipeOnDisable As Boolean = True
    Private _canVisibilityDisable As Boolean = False
    Private _isVisibilityDiabled As Boolean = False


    <XmlAttribute> Public Property SystemOffDisable As Boolean
        Get
            Return _systemOffDisable
        End Get
        Set(value As Boolean)
            ' Comparing first means reassigning the same value raises no PropertyChange, and this
            ' holds for all four setters.
            If _systemOffDisable <> value Then
                _systemOffDisable = value
                PropertyChange("SystemOffDisable")
            End If

        End Set
    End Property
    <XmlAttribute> Public Property RecipeOnDisable As Boolean
        Get
            Return _recipeOnDisable
        End Get
        Set(value As Boolean)
            If _recipeOnDisable <> value Then
                _recipeOnDisable = value
                PropertyChange("RecipeOnDisable")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property CanVisibilityDisable As Boolean
        Get
            Return _canVisibilityDisable
        End Get
        Set(value As Boolean)
            If _canVisibilityDisable <> value Then
                _canVisibilityDisable = value
                PropertyChange("CanVisibilityDisable")
            End If
        End Set
    End Property
    <XmlAttribute> Public Property VisibilityDisabled As Boolean
        Get
            Return _isVisibilityDiabled
        End Get
        Set(value As Boolean)
            If _isVisibilityDiabled <> value Then
                _isVisibilityDiabled = value
                PropertyChange("VisibilityDisabled")
            End If
        End Set
    End Property
End Class
