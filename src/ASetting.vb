' Base class for one setting owned by an AConcreteSetting container. Initialize marks the setting
' as initialized and raises a shared event. Any instance raises that event, and every subscriber
' sees it. Save forwards to the parent, so the container's Initialize must have assigned the
' parent first.
Imports System.ComponentModel
Imports System.Xml.Serialization
Public MustInherit Class ASetting
    Implements INotifyPropertyChanged

#Region "Properties"
    <XmlIgnore()>
    Public Property parent As AConcreteSetting
    <XmlIgnore()>
    Public ReadOnly Property Intialized As Boolean = False

#End Region

#Region "Events"
    Public Delegate Sub SettingInitializedEventHandler(ByVal obj As ASetting)
    Public Shared Event CompInitialized As SettingInitializedEventHandler
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Methods"
    Public Overridable Sub Initialize()
        _Intialized = True
        RaiseEvent CompInitialized(Me)
    End Sub

    Protected Sub PropertyChange(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub Save()
        parent.Save()
    End Sub

#End Region
End Class
